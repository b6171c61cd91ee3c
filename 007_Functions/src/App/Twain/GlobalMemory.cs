using System;
using System.Runtime.InteropServices;
using App.ConcurrencyDemo;

namespace App.Twain
{
	internal static class GlobalMemory
	{
		/// <summary>
		/// Movable, zero-filled memory; the handle must be locked to get a usable pointer.
		/// </summary>
		private const uint GmemMoveable = 0x0002;
		private const uint GmemZeroinit = 0x0040;

		internal static readonly bool IsWindows = Environment.OSVersion.Platform == PlatformID.Win32NT;

		public static IntPtr Allocate(int cb)
		{
			// A negative size would convert to a huge unsigned value, making the allocation fail.
			// Off Windows a TWAIN handle is the memory itself (as the Linux data source manager hands it out).
			IntPtr h = IsWindows ? NativeMethods.GlobalAlloc(GmemMoveable | GmemZeroinit, (UIntPtr)cb) : Marshal.AllocHGlobal(cb);
			if (!IsWindows) Marshal.Copy(new byte[cb], 0, h, cb);
			if (h == IntPtr.Zero)
			{
				LogBridge.Trace($"GlobalAlloc failed for {cb} bytes.");
				throw new OutOfMemoryException("GlobalAlloc failed.");
			}
			return h;
		}

		/// <summary>
		/// Each successful Lock must be paired with Unlock on the same handle.
		/// </summary>
		public static IntPtr Lock(IntPtr h)
		{
			IntPtr p = IsWindows ? NativeMethods.GlobalLock(h) : h;
			if (p == IntPtr.Zero)
			{
				LogBridge.Trace("GlobalLock returned NULL.");
				throw new InvalidOperationException("GlobalLock failed.");
			}
			return p;
		}

		public static void Unlock(IntPtr h)
		{
			if (h == IntPtr.Zero) return;
			if (IsWindows) NativeMethods.GlobalUnlock(h);
		}

		/// <summary>
		/// Zero handles are ignored, so freeing an unallocated slot is harmless.
		/// </summary>
		public static void Free(IntPtr h)
		{
			if (h == IntPtr.Zero) return;
			if (IsWindows) NativeMethods.GlobalFree(h); else Marshal.FreeHGlobal(h);
		}
	}
}
