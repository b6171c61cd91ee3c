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
        [DllImport("user32", EntryPoint = "PeekMessage")]
        private static extern bool WinPeekMessage(out WinMessage msg, IntPtr hwnd, uint filterMin, uint filterMax, uint remove);

        [DllImport("user32", EntryPoint = "TranslateMessage")]
        private static extern bool WinTranslateMessage(ref WinMessage msg);

        [DllImport("user32", EntryPoint = "DispatchMessage")]
        private static extern IntPtr WinDispatchMessage(ref WinMessage msg);

        // Off Windows (Mono) there is no user32 queue: the thread's forms messages are handled, and every poll
        // (one queue interval) passes an empty message to the source, which answers it with its events.
        public static bool PeekMessage(out WinMessage msg, IntPtr hwnd, uint filterMin, uint filterMax, uint remove)
        {
            if (App.Twain.GlobalMemory.IsWindows) return WinPeekMessage(out msg, hwnd, filterMin, filterMax, remove);
            System.Windows.Forms.Application.DoEvents();
            System.Threading.Thread.Sleep(15);
            msg = default;
            return true;
        }

        public static bool TranslateMessage(ref WinMessage msg) => !App.Twain.GlobalMemory.IsWindows || WinTranslateMessage(ref msg);

        public static IntPtr DispatchMessage(ref WinMessage msg) => App.Twain.GlobalMemory.IsWindows ? WinDispatchMessage(ref msg) : IntPtr.Zero;
    }

    /// <summary>Global-memory calls on the DIB handle of a native transfer.</summary>
    internal static class WinNative
    {
        public static IntPtr GlobalLock(IntPtr handle) => App.Twain.GlobalMemory.IsWindows ? NativeMethods.GlobalLock(handle) : handle;
        public static bool GlobalUnlock(IntPtr handle) => !App.Twain.GlobalMemory.IsWindows || NativeMethods.GlobalUnlock(handle);
        public static IntPtr GlobalFree(IntPtr handle) { if (App.Twain.GlobalMemory.IsWindows) return NativeMethods.GlobalFree(handle); Marshal.FreeHGlobal(handle); return IntPtr.Zero; }
    }
}
