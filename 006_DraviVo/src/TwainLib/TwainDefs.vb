Option Strict Off
Imports System.Runtime.InteropServices

Namespace TwainLib
    ' TWAIN 1.x definitions (twain.h) used by ThTwain to talk to the data source manager twain_32.dll.

    Public Class TwProtocol
        ''' <summary>
        ''' The TWAIN protocol version these definitions follow, which an identity states in
        ''' ProtocolMajor and ProtocolMinor.
        ''' </summary>
        Public Const Major As Short = 1
        Public Const Minor As Short = 9
    End Class

    ''' <summary>
    ''' Data groups are bit flags, so they can be combined. For example, Control Or Image gives 3 in
    ''' a TwIdentity.SupportedGroups.
    ''' </summary>
    <Flags()>
    Public Enum TwDG As Short
        Control = &H1
        Image = &H2
        Audio = &H4
    End Enum

    ''' <summary>
    ''' These values go unchanged into DSM_Entry calls as the data-argument type, so each one must
    ''' equal its twain.h constant. Renumbering any of them would send the source a different
    ''' request.
    ''' </summary>
    Public Enum TwDAT As Short
        Null = &H0
        Capability = &H1
        [Event] = &H2
        Identity = &H3
        Parent = &H4
        PendingXfers = &H5
        SetupMemXfer = &H6
        SetupFileXfer = &H7
        Status = &H8
        UserInterface = &H9
        XferGroup = &HA
        ImageInfo = &H101
        ImageLayout = &H102
        ImageMemXfer = &H103
        ImageNativeXfer = &H104
        ImageFileXfer = &H105
    End Enum

    Public Enum TwMSG As Short
        Null = &H0
        [Get] = &H1
        GetCurrent = &H2
        GetDefault = &H3
        GetFirst = &H4
        GetNext = &H5
        [Set] = &H6
        Reset = &H7
        QuerySupport = &H8
        ''' <summary>
        ''' Codes from &amp;H101 up are the messages a source sends back through a TwEvent while the
        ''' application passes window messages to it.
        ''' </summary>
        XFerReady = &H101
        CloseDSReq = &H102
        CloseDSOK = &H103
        DeviceEvent = &H104
        CheckStatus = &H201
        OpenDSM = &H301
        CloseDSM = &H302
        OpenDS = &H401
        CloseDS = &H402
        UserSelect = &H403
        DisableDS = &H501
        EnableDS = &H502
        EnableDSUIOnly = &H503
        ProcessEvent = &H601
        EndXfer = &H701
        StopFeeder = &H702
    End Enum

    ''' <summary>
    ''' The return code of each DSM_Entry call. After Failure, the condition code is read through a
    ''' TwStatus.
    ''' </summary>
    Public Enum TwRC As Short
        Success = &H0
        Failure = &H1
        CheckStatus = &H2
        Cancel = &H3
        DSEvent = &H4
        NotDSEvent = &H5
        XferDone = &H6
        EndOfList = &H7
        InfoNotSupported = &H8
        DataNotAvailable = &H9
    End Enum

    Public Enum TwOn As Short
        Array = &H3
        [Enum] = &H4
        One = &H5
        Range = &H6
        ''' <summary>
        ''' -1 is the 16-bit all-ones value that tells the source to pick the container type itself.
        ''' TwCapability's Get constructor uses it.
        ''' </summary>
        DontCare = -1
    End Enum

    Public Enum TwType As Short
        Int8 = &H0
        Int16 = &H1
        Int32 = &H2
        UInt8 = &H3
        UInt16 = &H4
        UInt32 = &H5
        Bool = &H6
        Fix32 = &H7
    End Enum

    Public Enum TwCap As Short
        XferCount = &H1
        ICapCompression = &H100
        ICapPixelType = &H101
        ICapUnits = &H102
        ICapXferMech = &H103
        SupportedCaps = &H1005
    End Enum

    ''' <summary>What a window message meant for the TWAIN session (ThTwain.PreFilterMessage).</summary>
    Public Enum TwainCommand
        [Not] = -1
        Null = 0
        TransferReady = 1
        CloseRequest = 2
        CloseOk = 3
        DeviceEvent = 4
        Failure = 5
    End Enum

    ''' <summary>
    ''' Pack:=2 reproduces the 2-byte packing of twain.h. Without it the fields after Country would
    ''' be placed at other offsets and the source would read garbage.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=2, CharSet:=CharSet.Ansi)>
    Public Structure TwVersion
        Public MajorNum As Short
        Public MinorNum As Short
        Public Language As Short
        Public Country As Short
        ''' <summary>
        ''' ByValTStr with SizeConst 34 is the fixed 34-byte inline string of the standard. Longer
        ''' text is cut off when marshalled.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=34)> Public Info As String
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=2, CharSet:=CharSet.Ansi)>
    Public Class TwIdentity
        ''' <summary>
        ''' TW_UINT32 is held as a 32-bit Integer. A zero Id means no identity has been assigned by
        ''' the manager yet.
        ''' </summary>
        Public Id As Integer   ' TW_UINT32
        Public Version As TwVersion
        Public ProtocolMajor As Short
        Public ProtocolMinor As Short
        Public SupportedGroups As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=34)> Public Manufacturer As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=34)> Public ProductFamily As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=34)> Public ProductName As String
    End Class

    ''' <summary>
    ''' ShowUI and ModalUI are 16-bit TWAIN booleans, 0 or 1. CloseSrc passes a new, all-zero
    ''' instance when it disables the source.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Class TwUserInterface
        Public ShowUI As Short
        Public ModalUI As Short
        Public ParentHand As IntPtr
    End Class

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Class TwStatus
        Public ConditionCode As Short
        Public Reserved As Short
    End Class

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Structure TwEvent
        ''' <summary>
        ''' EventPtr points at the Windows message being offered to the source. Message returns the
        ''' TWAIN message, or Null when there is none.
        ''' </summary>
        Public EventPtr As IntPtr
        Public Message As Short
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Structure TwFix32
        Public Whole As Short
        Public Frac As UShort
        ''' <summary>
        ''' Frac is 65536ths of one. For example, Whole 300 and Frac 32768 give 300 + 0.5 = 300.5
        ''' dpi.
        ''' </summary>
        Public Function ToFloat() As Single
            Return Whole + CSng(Frac) / 65536.0F
        End Function
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Class TwImageInfo
        Public XResolution As TwFix32
        Public YResolution As TwFix32
        Public ImageWidth As Integer
        Public ImageLength As Integer
        Public SamplesPerPixel As Short
        ''' <summary>
        ''' A fixed array of 8 shorts is laid out inline. An instance marshalled to native code
        ''' needs exactly 8 elements.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public BitsPerSample As Short()
        Public BitsPerPixel As Short
        Public Planar As Short
        Public PixelType As Short
        Public Compression As Short
    End Class

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Class TwPendingXfers
        ''' <summary>
        ''' The source reports how many transfers are still pending. A count of 0 ends the transfer
        ''' loop.
        ''' </summary>
        Public Count As Short
        Public EOJ As Integer
    End Class

    ''' <summary>A capability with a one-value container (TWON_ONEVALUE, TWTY_INT16) in global memory.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Class TwCapability
        Public Cap As Short
        Public ConType As Short
        Public Handle As IntPtr

        ''' <summary>
        ''' This constructor is for a Get: it has no container, so Handle stays zero and the source
        ''' allocates and fills one.
        ''' </summary>
        Public Sub New(cap As TwCap)
            Me.Cap = cap
            ConType = -1
        End Sub

        Public Sub New(cap As TwCap, sval As Short)
            Me.Cap = cap
            ConType = TwOn.One
            ' 6 bytes hold the one-value container: a 2-byte item type at offset 0 and a 4-byte
            ' item at offset 2, packed to 2.
            Handle = ThTwain.GlobalAlloc(&H42, 6)
            Dim pv As IntPtr = ThTwain.GlobalLock(Handle)
            Marshal.WriteInt16(pv, 0, TwType.Int16)
            ' The short is widened with CInt, so -1 is written as a 32-bit -1.
            Marshal.WriteInt32(pv, 2, CInt(sval))
            ' The block is unlocked before DSM_Entry gets the handle, because the source locks it
            ' again itself.
            ThTwain.GlobalUnlock(Handle)
        End Sub

        Protected Overrides Sub Finalize()
            ' The object owns whichever handle it holds, including one a source returned from a
            ' Get, and frees it only when collected. A copy of Handle kept elsewhere is invalid
            ' after that.
            If Handle <> IntPtr.Zero Then ThTwain.GlobalFree(Handle)
            MyBase.Finalize()
        End Sub
    End Class

    ''' <summary>TWAIN constants for callers (country, language, pixel types, transfer modes).</summary>
    Public Module TwainConstants
        Public Const TWCY_USA As Short = 1
        Public Const TWLG_USA As Short = 13
        Public Const TWPT_BW As Short = 0
        Public Const TWPT_GRAY As Short = 1
        Public Const TWPT_RGB As Short = 2
        Public Const TWSX_NATIVE As Short = 0
        Public Const TWSX_FILE As Short = 1
        Public Const TWSX_MEMORY As Short = 2
        ''' <summary>
        ''' Same values as the TwCap members, kept as Short so callers can pass them where a Short
        ''' is expected.
        ''' </summary>
        Public Const ICAP_COMPRESSION As Short = &H100
        Public Const ICAP_PIXELTYPE As Short = &H101
        Public Const ICAP_XFERMECH As Short = &H103
    End Module
End Namespace
