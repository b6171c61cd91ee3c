' Drives a TWAIN scanner from a Windows Forms application: it lists the installed sources, opens
' one by name, by default or by the user's choice, sets capabilities, enables the source, and
' hands each scanned page to listeners as a Bitmap. Control runs from Acquire, which opens and
' enables the source and registers this object as a message filter. PreFilterMessage then passes
' each application message to the source. When the source reports a transfer is ready,
' TransferPictures pulls native DIBs until none are pending, and then the source is closed and the
' filter removed. All calls share the application identity, the source identity, the window
' handle, the unmanaged event buffer and the per-session pixel-depth fields.
Option Compare Text

Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports MelnoRo.Localizations
Imports DraviVo.ThImgOps

Namespace TwainLib
Partial Public Class ThTwain
    Implements IMessageFilter
    ''' <summary>
    ''' True while this object is registered with Application.AddMessageFilter. Acquire checks it to
    ''' avoid registering twice, and PreFilterMessage clears it when it removes the filter.
    ''' </summary>
    Private msgfilter As Boolean
    ''' <summary>
    ''' Acquire sets this to a new Guid after EnableDS succeeds. TransferPictures compares it with
    ''' LastScanningSession to tell the first page of a session from later ones.
    ''' </summary>
    Public ScanningSession As Guid = New Guid
    Public LastScanningSession As Guid
    ''' <summary>
    ''' Bit depth of the first page seen. A later page with a different depth becomes the dual
    ''' stream. Neither counter is reset in this class, so values carry over between sessions unless
    ''' a caller clears these public fields.
    ''' </summary>
    Public PrimaryPixelPerSession As Integer
    Public DualPixelPerSession As Integer
    ''' <summary>
    ''' These three settings are passed to ThGdip.ImgOpsDibToBitmap2 for every transferred page.
    ''' </summary>
    Public PostScan_SetResolutionX As Integer
    Public PostScan_SetResolutionY As Integer
    Public PostScan_SetCompression As String

    ''' <summary>
    ''' Raised once per transferred page. bIsDualStream is decided by the pixel-depth tracking in
    ''' TransferPictures.
    ''' </summary>
    Public Event TwainPageScanned(bitmapPage As Bitmap, bIsDualStream As Boolean)
    Public Event TwainScannerMsg(Msg As TwainCommand)
    Public Event TwainScannerClosed()

    Const CountryUSA As Int16 = 1
    Const LanguageUSA As Int16 = 13

    ''' <summary>
    ''' Parent window for the source's user interface in Acquire, and the fallback handle in
    ''' ScannersGetList. CreateFormHandle replaces it.
    ''' </summary>
    Public oFormHandle As Form = New Form
    ''' <summary>
    ''' Window handle remembered by Init, InitByName and CreateFormHandle. SelectTwain and Acquire
    ''' pass it to Init when the manager has not been opened yet.
    ''' </summary>
    Dim hwnd As IntPtr
    ''' <summary>
    ''' Application identity sent as the origin of every manager call. It is marshalled In/Out, so
    ''' the manager writes its Id back on OpenDSM; a zero Id therefore means the manager is not
    ''' open.
    ''' </summary>
    Dim appid As TwIdentity
    ''' <summary>
    ''' Identity of the current source. Enumeration, GetDefault, UserSelect and OpenDS all write
    ''' into this same object, so listing scanners overwrites whichever source was chosen before.
    ''' </summary>
    Dim srcds As TwIdentity
    Dim evtmsg As TwEvent
    ''' <summary>
    ''' Never written. It is only used for its marshalled size when the event buffer is allocated.
    ''' </summary>
    Dim winmsga As WINMSG

    ''' <summary>
    ''' Every overload binds ordinal 1 of twain_32.dll. They differ only in how the destination and
    ''' the final data argument are marshalled, so one entry point can accept each TWAIN structure.
    ''' Manager-level calls pass IntPtr.Zero as the destination, and source-level calls pass srcds.
    ''' </summary>
    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, ByVal pDest As IntPtr, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, ByRef hwnd As IntPtr) As TwRC
    End Function

    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, ByVal pDest As IntPtr, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, <[In], Out> ByVal AppIdentity As TwIdentity) As TwRC
    End Function

    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, ByVal pDest As IntPtr, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, <[In], Out> ByVal dsmStatus As TwStatus) As TwRC
    End Function

    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, <[In], Out> ByVal pDest As TwIdentity, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, ByVal guif As TwUserInterface) As TwRC
    End Function

    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, <[In], Out> ByVal pDest As TwIdentity, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, ByRef pMessage As TwEvent) As TwRC
    End Function

    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, <[In]> ByVal pDest As TwIdentity, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, <[In], Out> ByVal dsStatus As TwStatus) As TwRC
    End Function

    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, <[In]> ByVal pDest As TwIdentity, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, <[In], Out> ByVal capa As TwCapability) As TwRC
    End Function

    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, <[In]> ByVal pDest As TwIdentity, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, <[In], Out> ByVal imageInfo As TwImageInfo) As TwRC
    End Function

    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, <[In]> ByVal pDest As TwIdentity, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, ByRef phDib As IntPtr) As TwRC
    End Function

    <DllImport("twain_32.dll", EntryPoint:="#1")>
    Private Shared Function DsmEntryApp(<[In], Out> ByVal pOrigin As TwIdentity, <[In]> ByVal pDest As TwIdentity, ByVal DG As TwDG, ByVal DAT As TwDAT, ByVal MSG As TwMSG, <[In], Out> ByVal pPending As TwPendingXfers) As TwRC
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalAlloc", ExactSpelling:=True)>
    Private Shared Function WinGlobalAlloc(ByVal flags As Integer, ByVal size As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalLock", ExactSpelling:=True)>
    Private Shared Function WinGlobalLock(ByVal handle As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalUnlock", ExactSpelling:=True)>
    Private Shared Function WinGlobalUnlock(ByVal handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalFree", ExactSpelling:=True)>
    Private Shared Function WinGlobalFree(ByVal handle As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetMessagePos", ExactSpelling:=True)>
    Private Shared Function WinGetMessagePos() As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetMessageTime", ExactSpelling:=True)>
    Private Shared Function WinGetMessageTime() As Integer
    End Function

    ' Off Windows (Mono on Linux) there is no kernel32/user32: a TWAIN handle is the memory itself (as the Linux
    ' data source manager hands it out), and a message has no cursor position or time.
    Private Shared ReadOnly IsWindows As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT
    ''' <summary>
    ''' Off Windows, flags is ignored and the block is always zero-filled by copying a new zeroed
    ''' array of the same size into it.
    ''' </summary>
    Friend Shared Function GlobalAlloc(ByVal flags As Integer, ByVal size As Integer) As IntPtr
        If IsWindows Then Return WinGlobalAlloc(flags, size)
        Dim h As IntPtr = Marshal.AllocHGlobal(size)
        Marshal.Copy(New Byte(size - 1) {}, 0, h, size)
        Return h
    End Function
    Friend Shared Function GlobalLock(ByVal handle As IntPtr) As IntPtr
        Return If(IsWindows, WinGlobalLock(handle), handle)
    End Function
    Friend Shared Function GlobalUnlock(ByVal handle As IntPtr) As Boolean
        Return If(IsWindows, WinGlobalUnlock(handle), True)
    End Function
    ''' <summary>
    ''' Off Windows, the block from Marshal.AllocHGlobal is released and IntPtr.Zero is returned as
    ''' success.
    ''' </summary>
    Friend Shared Function GlobalFree(ByVal handle As IntPtr) As IntPtr
        If IsWindows Then Return WinGlobalFree(handle)
        Marshal.FreeHGlobal(handle)
        Return IntPtr.Zero
    End Function
    ''' <summary>
    ''' Off Windows both values are 0, so the event record sent to the source carries cursor
    ''' position (0,0) and time 0.
    ''' </summary>
    Private Shared Function GetMessagePos() As Integer
        Return If(IsWindows, WinGetMessagePos(), 0)
    End Function
    Private Shared Function GetMessageTime() As Integer
        Return If(IsWindows, WinGetMessageTime(), 0)
    End Function

    <DllImport("gdi32.dll", EntryPoint:="GetDeviceCaps", ExactSpelling:=True)>
    Private Shared Function GetDeviceCaps(ByVal hDC As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    <DllImport("gdi32.dll", EntryPoint:="CreateDC", CharSet:=CharSet.Auto)>
    Private Shared Function CreateDC(ByVal lpszDriver As String, ByVal lpszDeviceName As String, ByVal lpszOutput As String, ByVal lpdvmInit As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll", EntryPoint:="DeleteDC", ExactSpelling:=True)>
    Private Shared Function DeleteDC(ByVal hDC As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Builds the value by multiplying two capability values queried on a device context for the
    ''' display. The context is deleted before returning, so each read creates a new one.
    ''' </summary>
    Public Shared ReadOnly Property ScreenBitDepth As Integer
        Get
            Dim screenHandle As IntPtr = CreateDC("DISPLAY", Nothing, Nothing, IntPtr.Zero)
            Dim bitsPerPixel As Integer = GetDeviceCaps(screenHandle, 12) * GetDeviceCaps(screenHandle, 14)
            DeleteDC(screenHandle)
            Return bitsPerPixel
        End Get
    End Property

    ''' <summary>
    ''' Mirrors the native window message layout, with the cursor point flattened into x and y.
    ''' PreFilterMessage writes it into evtmsg.EventPtr so the source can inspect the message during
    ''' ProcessEvent.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Friend Structure WINMSG
        Public hwnd As IntPtr
        Public message As Integer
        Public wParam As IntPtr
        Public lParam As IntPtr
        Public time As Integer
        Public x As Integer
        Public y As Integer
    End Structure

    ''' <summary>
    ''' Only fills the application identity, resets the source identity and allocates the unmanaged
    ''' event buffer; the manager is not opened here. Errors are shown to the user instead of being
    ''' thrown.
    ''' </summary>
    Public Sub New()
        Try
            appid = New TwIdentity
            appid.Id = IntPtr.Zero
            appid.Version.MajorNum = 1
            appid.Version.MinorNum = 1
            appid.Version.Language = LanguageUSA
            appid.Version.Country = CountryUSA
            appid.Version.Info = "DralanexTwain"
            appid.ProtocolMajor = 1
            appid.ProtocolMinor = 9
            appid.SupportedGroups = 3
            appid.Manufacturer = "Dralanex"
            appid.ProductFamily = "DralanexTwain"
            appid.ProductName = "DralanexTwain"
            srcds = New TwIdentity
            srcds.Id = IntPtr.Zero
            ' Sized from WINMSG because PreFilterMessage marshals exactly that structure into this
            ' buffer. Finalize releases it.
            evtmsg.EventPtr = Marshal.AllocHGlobal(Marshal.SizeOf(winmsga))
        Catch ex As Exception
            Functions.ckConfig.UiShowMsg("ThTwainInitialize: " + ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reading Handle forces the new form's window to be created, and that handle is stored and
    ''' also returned through hwndp. On an exception the error is logged and the function returns
    ''' False by default.
    ''' </summary>
    Public Function CreateFormHandle(ByRef hwndp As IntPtr) As Boolean
        Try
            Dim oFrm As New Form
            oFormHandle = oFrm
            hwnd = oFrm.Handle
            hwndp = hwnd
            Return True
        Catch ex As Exception
            ThGdip.DralanexTrackLog("DRALANEX", "CkTwain.CreateFormHandle", 1, 1, ex.Message)
        End Try
    End Function

    Protected Overrides Sub Finalize()
        Marshal.FreeHGlobal(evtmsg.EventPtr)
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Opens the manager, walks the sources with GetFirst and then GetNext until a call stops
    ''' returning Success, and collects each ProductName. It closes the manager again whether or not
    ''' it opened. Returns True unless an exception occurs, in which case errMsg is set and the
    ''' result is False.
    ''' </summary>
    Public Function ScannersGetList(ByRef sScannerList As List(Of String), ByVal hwndp As IntPtr, ByRef errMsg As String) As Boolean
        Try
            ' A zero handle falls back to oFormHandle, whose Handle property creates its window if
            ' needed.
            If (hwndp = 0) Then
                hwndp = oFormHandle.Handle
            End If
            Finish()
            sScannerList = New List(Of String)
            Dim rc As TwRC = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Parent, TwMSG.OpenDSM, hwndp)
            If ((rc = TwRC.Success)) Then
                rc = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Identity, TwMSG.GetFirst, srcds)
                While ((rc = TwRC.Success))
                    sScannerList.Add(srcds.ProductName)
                    rc = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Identity, TwMSG.GetNext, srcds)
                End While
            End If
            rc = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Parent, TwMSG.CloseDSM, hwndp)
            Return True
        Catch ex As Exception
            errMsg = "ThTwainScannerGetList: " + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Queries the currently opened source. If the Get call does not succeed, the list stays empty
    ''' and True is still returned.
    ''' </summary>
    Public Function ScannersGetCapabilities(ByRef sCapabilityList As List(Of String)) As Boolean
        Try
            sCapabilityList = New List(Of String)
            ' CAP_SUPPORTEDCAPS: the open source answers with an array (item type, count, ids)
            ' of its capability ids, listed as decimal text, the keys Acquire's Capabilities take.
            Dim cap As New TwCapability(TwCap.SupportedCaps)
            Dim rc As TwRC = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.Capability, TwMSG.Get, cap)
            If ((rc = TwRC.Success)) Then
                Dim pv As IntPtr = GlobalLock(cap.Handle)
                ' The count is a 4-byte value at offset 2, after the 2-byte item type, so ids
                ' start at offset 6. The third id is read at 6 + 2*2 = 10.
                For i As Integer = 0 To Marshal.ReadInt32(pv, 2) - 1
                    ' Ids are read as signed shorts, so an id of &H8001 is listed as "-32767".
                    ' Acquire's CType(kvp.Key, Short) parses that text back to the same value.
                    sCapabilityList.Add(CStr(Marshal.ReadInt16(pv, 6 + 2 * i)))
                Next
                GlobalUnlock(cap.Handle)
            End If
            Return True
        Catch ex As Exception
            Functions.ckConfig.UiShowMsg("ScannersGetCapabilities: " + ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function

    ''' <summary>
    ''' The result of InitByName is not checked, so the capability Set goes to whatever srcds holds.
    ''' There is no Try here: a page count outside the Short range makes CShort throw to the caller.
    ''' </summary>
    Public Function SetTransferX(ByVal TwainName As String,
                                ByRef hwndp As IntPtr,
                                ByVal iPagesToScan As Integer,
                                ByRef ErrMsg As String) As Boolean
        InitByName(TwainName, hwndp)
        Dim cap13 As TwCapability = New TwCapability(TwCap.XferCount, CShort(iPagesToScan))
        Dim rc13 As TwRC = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.Capability, TwMSG.[Set], cap13)
        If rc13 <> TwRC.Success Then
            CloseSrc()
            ErrMsg = ckLocalizations.ThTwain_CapXferCountFailed
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True as soon as a product name matches, whether or not OpenDS succeeded, and hwnd is
    ''' updated only when it did. On a match the manager stays open; it is closed only when no name
    ''' matches, and the result is then the default False.
    ''' </summary>
    Public Function InitByName(ByVal TwainName As String, ByRef hwndp As IntPtr) As Boolean
        Try
            Finish()
            Dim scannerList As New List(Of String)
            Dim rc As TwRC = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Parent, TwMSG.OpenDSM, hwndp)
            If rc = TwRC.Success Then
                rc = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Identity, TwMSG.GetFirst, srcds)
                While rc = TwRC.Success
                    ' Option Compare Text makes this comparison case-insensitive, so "Scanner A"
                    ' matches "scanner a".
                    If TwainName = srcds.ProductName Then
                        rc = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Identity, TwMSG.OpenDS, srcds)
                        If (rc = TwRC.Success) Then
                            hwnd = hwndp
                        End If
                        Return True
                    End If
                    rc = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Identity, TwMSG.GetNext, srcds)
                End While
            End If
            rc = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Parent, TwMSG.CloseDSM, hwndp)
        Catch ex As Exception
            Functions.ckConfig.UiShowMsg("ThTwainInitByName: " + ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function

    ''' <summary>
    ''' Selects the manager's default source into srcds. On success the manager stays open and hwnd
    ''' is remembered; if GetDefault fails the manager is closed again.
    ''' </summary>
    Public Sub Init(ByVal hwndp As IntPtr)
        Try
            Finish()
            Dim rc As TwRC = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Parent, TwMSG.OpenDSM, hwndp)
            If rc = TwRC.Success Then
                rc = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Identity, TwMSG.GetDefault, srcds)
                If (rc = TwRC.Success) Then
                    hwnd = hwndp
                Else
                    rc = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Parent, TwMSG.CloseDSM, hwndp)
                End If
            End If
        Catch ex As Exception
            Functions.ckConfig.UiShowMsg("ThTwainInit: " + ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when UserSelect succeeds, so cancelling the selection dialog gives False.
    ''' If the manager still has no Id after Init, the function exits with False.
    ''' </summary>
    Public Function SelectTwain() As Boolean
        Try
            CloseSrc()
            If (appid.Id = IntPtr.Zero) Then Init(hwnd)
            If (appid.Id = IntPtr.Zero) Then Exit Function
            Dim rc As TwRC = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Identity, TwMSG.UserSelect, srcds)
            If (rc = TwRC.Success) Then
                Return True
            End If
        Catch ex As Exception
            Functions.ckConfig.UiShowMsg("ThTwainSelect: " + ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function

    Public Function AcquireWin10()

    End Function

    ''' <summary>
    ''' Applies settings in a fixed order after OpenDS: page count, transfer mechanism, pixel type,
    ''' compression, then the caller's extra capabilities. Every failure closes the source, sets a
    ''' localized ErrMsg and returns False. An exception, such as a value outside the Short range,
    ''' sets ErrMsg with the exception text and also returns False.
    ''' </summary>
    Public Function Acquire(ByVal ShowGUI As Int16,
                                ByVal bUseCustomCapabilities As Boolean,
                                ByVal iTransferMode As Integer,
                                ByVal iCompression As Integer,
                                ByVal iPixelType As Integer,
                                Optional ByRef Capabilities As Dictionary(Of String, String) = Nothing,
                                Optional ByVal iPagesToScan As Long = -1,
                                Optional ByRef ErrMsg As String = "") As Boolean

        Try
            CloseSrc()
            If (appid.Id = IntPtr.Zero) Then Init(hwnd)
            If (appid.Id = IntPtr.Zero) Then
                ErrMsg = ckLocalizations.ThTwain_Acquire_InitFailed
                Return False
            End If

            Dim rc As TwRC = DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Identity, TwMSG.OpenDS, srcds)
            If Not rc = TwRC.Success Then
                ErrMsg = ckLocalizations.ThTwain_Acquire_FailedOpenDS
                Return False
            End If

            ' With the default iPagesToScan of -1, CShort gives -1, which is sent unchanged as the
            ' transfer count.
            Dim cap13 As TwCapability = New TwCapability(TwCap.XferCount, CShort(iPagesToScan))
            Dim rc13 As TwRC = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.Capability, TwMSG.[Set], cap13)
            If rc13 <> TwRC.Success Then
                CloseSrc()
                ErrMsg = ckLocalizations.ThTwain_CapXferCountFailed
                Return False
            End If

            ' An iTransferMode of 999 leaves capability 4610 as the source has it. Any other value
            ' is sent as a short, and a failure is reported with ThTwain_CapXferMechFailed.
            If (iTransferMode <> 999) Then
                Dim cap2 As TwCapability = New TwCapability(CType(CType(4610, Short), TwCap), CShort(iTransferMode))
                Dim rc2 As TwRC = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.Capability, TwMSG.[Set], cap2)
                If rc2 <> TwRC.Success Then
                    CloseSrc()
                    ErrMsg = ckLocalizations.ThTwain_CapXferMechFailed
                    Return False
                End If
            End If
            If (bUseCustomCapabilities) Then
                Dim cap As TwCapability = New TwCapability(TwCap.ICapPixelType, CShort(iPixelType))
                Dim rc1 As TwRC = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.Capability, TwMSG.[Set], cap)
                If rc1 <> TwRC.Success Then
                    CloseSrc()
                    ErrMsg = ckLocalizations.ThTwain_CapPixelType
                    Return False
                End If

                cap = New TwCapability(TwCap.ICapCompression, CShort(iCompression))
                rc1 = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.Capability, TwMSG.[Set], cap)
                If Not rc1 = TwRC.Success Then
                    CloseSrc()
                    ErrMsg = ckLocalizations.ThTwain_CapCompression
                    Return False
                End If

                ' Keys and values must be decimal text that fits a Short, matching the ids listed
                ' by ScannersGetCapabilities. A non-numeric entry throws and ends up in the Catch.
                If (Not Capabilities Is Nothing) Then
                    For Each kvp In Capabilities
                        Dim ocap As TwCapability = New TwCapability(CType(CType(kvp.Key, Short), TwCap), CShort(kvp.Value))
                        rc1 = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.Capability, TwMSG.[Set], ocap)
                        If Not rc1 = TwRC.Success Then
                            CloseSrc()
                            ErrMsg = ckLocalizations.ThTwain_CapSetFailed & " " & kvp.Key & "=" & kvp.Value
                            Return False
                        End If
                    Next
                End If
            End If

            ' The filter must be in place before EnableDS, because the source reports
            ' transfer-ready and close requests only through window messages that PreFilterMessage
            ' forwards.
            If Not msgfilter Then
                msgfilter = True
                Application.AddMessageFilter(Me)
            End If
            Dim guif As TwUserInterface = New TwUserInterface
            guif.ShowUI = ShowGUI
            guif.ModalUI = 1
            guif.ParentHand = oFormHandle.Handle
            rc = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.UserInterface, TwMSG.EnableDS, guif)
            If Not rc = TwRC.Success Then
                CloseSrc()
                ErrMsg = ckLocalizations.ThTwain_Acquire_ShowGUID
                Return False
            End If
            ' A new session starts only after the source is enabled, so a failed Acquire leaves
            ' the previous session id in place.
            ScanningSession = System.Guid.NewGuid()
            Return True
        Catch ex As Exception
            ErrMsg = "ThTwainAcquire: " + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs from PreFilterMessage when the source signals transfer-ready. Each loop reads the image
    ''' info, takes one native DIB and ends that transfer. EndXfer writes the number of pages still
    ''' pending into xfer.Count, so the loop goes on while that number is non-zero, including
    ''' TWAIN's -1 for an unknown count. Any runtime error jumps to errhand and shows a generic
    ''' transfer message.
    ''' </summary>
    Public Function TransferPictures()
        On Error GoTo errhand
        If srcds.Id = IntPtr.Zero Then
            Functions.ckConfig.UiShowMsg(ckLocalizations.ThTwainText1, MessageBoxButtons.OK, "Dralanex Software", 0)
            Exit Function
        End If
        Dim hDIB As New IntPtr
        Dim xfer As New TwPendingXfers
        Do
            ' Cleared before every page so the count seen by the loop condition comes only from
            ' this iteration's EndXfer.
            xfer.Count = 0

            hDIB = IntPtr.Zero
            Dim infohead As New TwImageInfo
            Dim rc As TwRC = DsmEntryApp(appid, srcds, TwDG.Image, TwDAT.ImageInfo, TwMSG.Get, infohead)
            If rc <> TwRC.Success Then
                CloseSrc()
                Functions.ckConfig.UiShowMsg(ckLocalizations.ThTwainText2, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Function
            End If
            rc = DsmEntryApp(appid, srcds, TwDG.Image, TwDAT.ImageNativeXfer, TwMSG.Get, hDIB)
            ' Any result other than XferDone, such as a cancelled transfer, closes the source
            ' without a message.
            If Not rc = TwRC.XferDone Then
                CloseSrc()
                Exit Function
            End If
            rc = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.PendingXfers, TwMSG.EndXfer, xfer)
            If Not rc = TwRC.Success Then
                CloseSrc()
                Functions.ckConfig.UiShowMsg(ckLocalizations.ThTwainText3, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Function
            End If

            Dim bitmap0 As Bitmap = ThGdip.ImgOpsDibToBitmap2(hDIB, PostScan_SetResolutionX, PostScan_SetResolutionY, PostScan_SetCompression)
            Dim bIsDualStream As Boolean = False
            ' Example trace with pages of 24, 8, 24 and 8 bits in one session. The first page sets
            ' Primary to 24 in the Else branch. The second sets Dual to 8 and is marked dual. The
            ' third, 24 bits, differs from Dual and is not marked. The fourth equals Dual and is
            ' marked.
            If (ScanningSession = LastScanningSession) Then
                If (PrimaryPixelPerSession = 0) Then
                    PrimaryPixelPerSession = infohead.BitsPerPixel
                Else
                    If (DualPixelPerSession = 0) Then
                        DualPixelPerSession = infohead.BitsPerPixel
                        bIsDualStream = True
                    Else
                        If (DualPixelPerSession = infohead.BitsPerPixel) Then
                            bIsDualStream = True
                        End If
                    End If
                End If
            Else
                If (PrimaryPixelPerSession = 0) Then
                    PrimaryPixelPerSession = infohead.BitsPerPixel
                End If
            End If

            LastScanningSession = ScanningSession
            RaiseEvent TwainPageScanned(bitmap0, bIsDualStream)
        Loop While Not xfer.Count = 0
        ' Once no transfers are pending, Reset clears any remaining transfer state on the source.
        DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.PendingXfers, TwMSG.Reset, xfer)
        Exit Function
errhand:
        Functions.ckConfig.UiShowMsg("ThTwainTransferPicture: " + ckLocalizations.ThTwainImgTransfer, MessageBoxButtons.OK, "Dralanex Software", 0)
        Exit Function
    End Function

    ''' <summary>
    ''' Paths that reach the end of the Try return the default False, which leaves the message to be
    ''' dispatched as usual. With no source identity, True is returned.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Try
            If srcds.Id = IntPtr.Zero Then Return True
            Dim mpos As Integer = GetMessagePos()
            ' x receives the low 16 bits of the packed cursor position and y its upper 16 bits.
            ' For 0x00C80064, x is 100 and y is 200.
            Marshal.StructureToPtr(New WINMSG With {.hwnd = m.HWnd, .message = m.Msg, .wParam = m.WParam, .lParam = m.LParam, .time = GetMessageTime(), .x = mpos And &HFFFF, .y = mpos >> 16}, evtmsg.EventPtr, False)
            ' Cleared first so a message left from an earlier event cannot be mistaken for this
            ' one's result.
            evtmsg.Message = 0
            Dim rc As TwRC = DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.Event, TwMSG.ProcessEvent, evtmsg)
            Dim cmd As TwainCommand = TwainCommand.Null
            ' NotDSEvent means the message was not for the source. Failure and the listed TWAIN
            ' messages map to a command. Any other source message is only logged, and cmd stays
            ' Null.
            If Not rc = TwRC.NotDSEvent Then
                If (rc = TwRC.Failure) Then
                    cmd = TwainCommand.Failure
                ElseIf (evtmsg.Message = TwMSG.XFerReady) Then
                    ' The pages are transferred here, before the command is set, so
                    ' TwainPageScanned fires for every page before TwainScannerMsg reports
                    ' TransferReady.
                    TransferPictures()
                    cmd = TwainCommand.TransferReady
                Else
                    If (evtmsg.Message = TwMSG.CloseDSReq) Then
                        cmd = TwainCommand.CloseRequest
                    Else
                        If (evtmsg.Message = TwMSG.CloseDSOK) Then
                            cmd = TwainCommand.CloseRequest
                        Else
                            If (evtmsg.Message = TwMSG.DeviceEvent) Then
                                cmd = TwainCommand.CloseRequest
                            Else
                                Try
                                    ThGdip.DralanexTrackLog("DralanexTwain", "ScannerEvent", 1, 1, "RC: " & rc.ToString & " TwMSG: " & evtmsg.Message.ToString)
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End If
            End If
            ' Any command other than 0 ends the session, including TransferReady: the source is
            ' closed, the filter is removed once with TwainScannerClosed, and TwainScannerMsg is
            ' raised last.
            If Not cmd = 0 Then
                CloseSrc()
                If msgfilter Then
                    Application.RemoveMessageFilter(Me)
                    msgfilter = False
                    RaiseEvent TwainScannerClosed()
                End If
                RaiseEvent TwainScannerMsg(cmd)
            End If
        Catch ex As Exception
            Functions.ckConfig.UiShowMsg("ThTwainPassMessage: " + ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
            RaiseEvent TwainScannerClosed()
        End Try
    End Function

End Class
End Namespace
