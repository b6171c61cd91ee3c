using System;
using System.Runtime.InteropServices;
using App.ConcurrencyDemo;

namespace Functions.Scanning.Models
{
    /// <summary>TWAIN session states 1-5 that the native provider moves through.</summary>
    internal enum TwainState { PreSession = 1, DsmLoaded = 2, DsmOpen = 3, SourceOpen = 4, SourceEnabled = 5 }

    /// <summary>CAP_/ICAP_ identifiers the native provider negotiates.</summary>
    internal enum CapabilityId2 : ushort
    {
        XferCount = 0x0001, PixelType = 0x0101, XferMech = 0x0103,
        FeederEnabled = 0x1002, DuplexEnabled = 0x1013, XResolution = 0x1118, YResolution = 0x1119
    }
}

namespace Functions.Scanning.Pipeline
{
    // DSM_Entry, one delegate per type of its last argument (origin, destination, group, argument type, message, data).
    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    internal delegate DsmResult DsmPtrEntry(ref IdentityStruct origin, ref IdentityStruct destination, DataGroup group,
        DataArgType argType, MessageId message, ref IntPtr data);

    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    internal delegate DsmResult DsmIdentityEntry(ref IdentityStruct origin, ref IdentityStruct destination, DataGroup group,
        DataArgType argType, MessageId message, ref IdentityStruct data);

    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    internal delegate DsmResult DsmCapabilityEntry(ref IdentityStruct origin, ref IdentityStruct destination, DataGroup group,
        DataArgType argType, MessageId message, ref CapabilityContainer data);

    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    internal delegate DsmResult DsmUserInterfaceEntry(ref IdentityStruct origin, ref IdentityStruct destination, DataGroup group,
        DataArgType argType, MessageId message, ref UserInterfaceInfo data);

    /// <summary>Win32 MSG.</summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct WinMessage
    {
        public IntPtr hwnd;
        public uint message;
        public IntPtr wParam;
        public IntPtr lParam;
        public uint time;
        public int x;
        public int y;
    }

    /// <summary>user32 message loop calls of the acquisition loop.</summary>
    internal static class MessagePump
    {
        [DllImport("user32")]
        public static extern bool PeekMessage(out WinMessage msg, IntPtr hwnd, uint filterMin, uint filterMax, uint remove);

        [DllImport("user32")]
        public static extern bool TranslateMessage(ref WinMessage msg);

        [DllImport("user32")]
        public static extern IntPtr DispatchMessage(ref WinMessage msg);
    }

    /// <summary>Global-memory calls on the DIB handle of a native transfer.</summary>
    internal static class WinNative
    {
        public static IntPtr GlobalLock(IntPtr handle) => NativeMethods.GlobalLock(handle);
        public static bool GlobalUnlock(IntPtr handle) => NativeMethods.GlobalUnlock(handle);
        public static IntPtr GlobalFree(IntPtr handle) => NativeMethods.GlobalFree(handle);
    }
}
