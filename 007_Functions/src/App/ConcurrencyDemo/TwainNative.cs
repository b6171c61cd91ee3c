/*
 * Declares the TWAIN codes and structures passed to DSM_Entry, plus kernel32 imports for loading a
 * library, finding an export and handling global memory. The enums name the numeric codes that the
 * manager and sources return or expect. The structs mirror twain.h layouts with two-byte packing,
 * so each field sits at the offset native code reads. BitmapInfoHeader keeps default layout to
 * read the header at the start of a transferred DIB.
 */
using System;
using System.Runtime.InteropServices;

namespace App.ConcurrencyDemo
{
    // TWAIN 2.x data structures and codes (twain.h) as the native provider passes them to DSM_Entry; two-byte packing.

    internal enum DsmResult : ushort { Success = 0, Failure = 1, CheckStatus = 2, Cancel = 3, DSEvent = 4, NotDSEvent = 5, XferDone = 6, EndOfList = 7 }

    /// <summary>
    /// Unsigned 32-bit because DSM_Entry takes the data group as a 32-bit argument.
    /// </summary>
    internal enum DataGroup : uint { Control = 1, Image = 2 }

    internal enum DataArgType : ushort
    {
        Capability = 0x0001, Event = 0x0002, Identity = 0x0003, Parent = 0x0004, PendingXfers = 0x0005,
        Status = 0x0008, UserInterface = 0x0009, ImageNativeXfer = 0x0104
    }

    internal enum MessageId : ushort
    {
        Get = 0x0001, GetDefault = 0x0003, GetFirst = 0x0004, GetNext = 0x0005, Set = 0x0006,
        XFerReady = 0x0101, CloseDSReq = 0x0102, CloseDSOK = 0x0103, DeviceEvent = 0x0104,
        OpenDSM = 0x0301, CloseDSM = 0x0302, OpenDS = 0x0401, CloseDS = 0x0402, UserSelect = 0x0403,
        DisableDS = 0x0501, EnableDS = 0x0502, ProcessEvent = 0x0601, EndXfer = 0x0701, StopFeeder = 0x0702
    }

    /// <summary>
    /// Values read from StatusInfo.ConditionCode; the numbering skips 7 and 8.
    /// </summary>
    internal enum ConditionCode : ushort
    {
        Success = 0, Bummer = 1, LowMemory = 2, NoDS = 3, MaxConnections = 4, OperationError = 5, BadCap = 6,
        BadProtocol = 9, BadValue = 10, SeqError = 11, BadDest = 12, CapUnsupported = 13, CapBadOperation = 14, CapSeqError = 15
    }

    /// <summary>TWTY_* item types of a capability container.</summary>
    internal enum ValueType : ushort { Int8 = 0, Int16 = 1, Int32 = 2, UInt8 = 3, UInt16 = 4, UInt32 = 5, Bool = 6, Fix32 = 7 }

    internal enum TwainLanguage : ushort { TWLG_ENGLISH_USA = 13 }
    internal enum TwainCountry : ushort { TWCY_USA = 1 }
    /// <summary>
    /// Flags so groups combine: DG_CONTROL | DG_IMAGE is 3, the form held in
    /// IdentityStruct.SupportedGroups.
    /// </summary>
    [Flags] internal enum TwainDg : uint { DG_CONTROL = 1, DG_IMAGE = 2 }

    /// <summary>
    /// Pack = 2 aligns no field beyond two bytes; this struct totals 2+2+2+2+34 = 42 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    internal struct TwainVersion
    {
        public ushort MajorNum;
        public ushort MinorNum;
        public TwainLanguage Language;
        public TwainCountry Country;
        /// <summary>
        /// ByValArray embeds the array inline, so it must hold exactly 34 bytes when marshaled.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 34)] public byte[] Info;
    }

    /// <summary>TW_IDENTITY.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    internal struct IdentityStruct
    {
        /// <summary>
        /// With two-byte packing the record adds up to 4 + 42 + 2 + 2 + 4 + 3×34 = 156 bytes, with
        /// no padding anywhere.
        /// </summary>
        public uint Id;
        public TwainVersion Version;
        public ushort ProtocolMajor;
        public ushort ProtocolMinor;
        public uint SupportedGroups;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 34)] public byte[] Manufacturer;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 34)] public byte[] ProductFamily;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 34)] public byte[] ProductName;
    }

    /// <summary>TW_EVENT: the window message handed to the source and the TWAIN message it answers.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    internal struct EventBuffer { public IntPtr pEvent; public ushort TWMessage; }

    /// <summary>TW_PENDINGXFERS.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    internal struct PendingTransfers { public ushort Count; public uint EOJ; }

    /// <summary>TW_STATUS.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    internal struct StatusInfo { public ushort ConditionCode; public ushort Data; }

    /// <summary>TW_USERINTERFACE.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    internal struct UserInterfaceInfo { public short ShowUI; public short ModalUI; public IntPtr hParent; }

    /// <summary>TW_CAPABILITY.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    internal struct CapabilityContainer { public ushort Cap; public ushort ConType; public IntPtr hContainer; }

    /// <summary>TW_ONEVALUE holding a 16-bit item.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    internal struct OneValueInt16 { public ushort ItemType; public short Item; }

    /// <summary>TW_ONEVALUE holding a TW_FIX32 item.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    internal struct OneValueFix32 { public ushort ItemType; public FixedPoint32 Item; }

    /// <summary>BITMAPINFOHEADER at the start of a native-transfer DIB.</summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct BitmapInfoHeader
    {
        /// <summary>
        /// Default sequential layout suffices because every field is naturally aligned, 40 bytes in
        /// all.
        /// </summary>
        public int biSize;
        public int biWidth;
        /// <summary>
        /// A positive height means rows are stored bottom-up, per the Windows DIB format.
        /// </summary>
        public int biHeight;
        public ushort biPlanes;
        public ushort biBitCount;
        public uint biCompression;
        public uint biSizeImage;
        public int biXPelsPerMeter;
        public int biYPelsPerMeter;
        public uint biClrUsed;
        public uint biClrImportant;
    }

    /// <summary>kernel32 module and global-memory calls used by the native TWAIN layer.</summary>
    internal static class NativeMethods
    {
        /// <summary>
        /// CharSet.Unicode binds to LoadLibraryW; a zero return means failure, whose code
        /// Marshal.GetLastWin32Error can read because SetLastError is set.
        /// </summary>
        [DllImport("kernel32", SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern IntPtr LoadLibrary(string fileName);

        [DllImport("kernel32", SetLastError = true)]
        public static extern bool FreeLibrary(IntPtr module);

        /// <summary>
        /// GetProcAddress exists only in an ANSI form, so ExactSpelling with Ansi stops the
        /// marshaler from trying suffixed names and passes the export name as single-byte text.
        /// </summary>
        [DllImport("kernel32", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
        public static extern IntPtr GetProcAddress(IntPtr module, string procName);

        /// <summary>
        /// UIntPtr matches the pointer-sized SIZE_T byte count in both 32- and 64-bit processes.
        /// </summary>
        [DllImport("kernel32", SetLastError = true)]
        public static extern IntPtr GlobalAlloc(uint flags, UIntPtr bytes);

        [DllImport("kernel32", SetLastError = true)]
        public static extern IntPtr GlobalLock(IntPtr handle);

        [DllImport("kernel32", SetLastError = true)]
        public static extern bool GlobalUnlock(IntPtr handle);

        /// <summary>
        /// Returns zero on success and the same handle on failure.
        /// </summary>
        [DllImport("kernel32", SetLastError = true)]
        public static extern IntPtr GlobalFree(IntPtr handle);
    }
}
