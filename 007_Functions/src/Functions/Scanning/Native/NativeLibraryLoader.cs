/*
 * Wraps native library loading: LoadLibrary, GetProcAddress and FreeLibrary on Windows, and
 * dlopen, dlsym and dlclose from libdl.so.2 elsewhere, chosen by the shared GlobalMemory.IsWindows
 * flag. LoadLibrary and GetProcAddress throw when the native call returns zero. LoadOptional turns
 * any load failure into IntPtr.Zero. CanLoadLibrary probes a library by loading it and freeing it
 * at once.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using App.ConcurrencyDemo;

namespace Functions.Scanning.Native
{
	public static class NativeLibraryLoader
	{
		public static IntPtr LoadOptional(string fileName)
		{
			try
			{
				// LoadLibrary throws DllNotFoundException on failure; catching it here gives the
				// caller a zero handle instead, with the reason logged as a warning.
				return LoadLibrary(fileName);
			}
			catch (Exception ex)
			{
				LogBridge.Warn("LoadOptional('" + fileName + "') failed: " + ex.Message);
				return IntPtr.Zero;
			}
		}

		public static bool CanLoadLibrary(string fileName)
		{
			IntPtr h = LoadOptional(fileName);
			if (h == IntPtr.Zero) return false;
			FreeLibrary(h);
			return true;
		}

		public static IntPtr LoadLibrary(string fileName)
		{
			// Off Windows: dlopen, trying the program's folder first as Windows' LoadLibrary does.
			string local = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName);
			IntPtr handle = IsWindows ? NativeMethods.LoadLibrary(fileName) : Dl.dlopen(File.Exists(local) ? local : fileName, 2 /* RTLD_NOW */);
			if (handle == IntPtr.Zero)
			{
				LogBridge.Trace("LoadLibrary failed for '" + fileName + "'.");
				throw new DllNotFoundException("Could not load library '" + fileName + "'.");
			}
			return handle;
		}

		public static void FreeLibrary(IntPtr handle)
		{
			// A zero handle is ignored, so passing the result of a failed LoadOptional is allowed.
			if (handle != IntPtr.Zero)
				if (IsWindows) NativeMethods.FreeLibrary(handle); else Dl.dlclose(handle);
		}

		public static IntPtr GetProcAddress(IntPtr handle, string procName)
		{
			if (handle == IntPtr.Zero) throw new ArgumentNullException(nameof(handle));

			IntPtr proc = IsWindows ? NativeMethods.GetProcAddress(handle, procName) : Dl.dlsym(handle, procName);
			if (proc == IntPtr.Zero)
			{
				LogBridge.Trace("GetProcAddress failed for '" + procName + "'.");
				throw new EntryPointNotFoundException("Procedure '" + procName + "' was not found.");
			}
			return proc;
		}

		internal static bool IsWindows => App.Twain.GlobalMemory.IsWindows;

		private static class Dl
		{
			[DllImport("libdl.so.2")] public static extern IntPtr dlopen(string fileName, int flags);
			[DllImport("libdl.so.2")] public static extern IntPtr dlsym(IntPtr handle, string symbol);
			[DllImport("libdl.so.2")] public static extern int dlclose(IntPtr handle);
		}
	}
}
