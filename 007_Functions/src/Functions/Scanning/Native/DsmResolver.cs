/*
 * Picks the TWAIN data source manager library to use. GetCandidates builds a fixed list of two
 * entries, twaindsm first and twain_32 second, with file names and folder chosen per platform.
 * ResolvePreferred walks that list in order and returns the first entry that exists on disk and
 * also loads, marking it Loadable.
 */
using System;
using System.Collections.Generic;
using System.IO;
using App.ConcurrencyDemo;

namespace Functions.Scanning.Native
{
	public static class DsmResolver
	{
		public static DsmInfo ResolvePreferred()
		{
			IReadOnlyList<DsmInfo> candidates = GetCandidates();
			foreach (DsmInfo candidate in candidates)
			{
				// Existence is checked against FullPath, but the load test passes only DllName and
				// lets the loader search for it; a successful probe load is freed again
				// immediately.
				if (candidate.Exists && NativeLibraryLoader.CanLoadLibrary(candidate.DllName))
				{
					candidate.Loadable = true;
					LogBridge.Verbose($"DSM resolved: {candidate.DllName} ({candidate.Kind})");
					return candidate;
				}
			}
			
			LogBridge.Warn("DsmResolver: no loadable DSM found — returning best-effort candidate.");
			// Return the preferred candidate even if not loadable so the caller
			// can surface a useful error message to the user.
			return candidates[0];
		}

		public static IReadOnlyList<DsmInfo> GetCandidates()
		{
			// Off Windows the manager is a shared library (libtwaindsm.so) in the program's folder.
			bool win = NativeLibraryLoader.IsWindows;
			string system32 = win ? Environment.SystemDirectory : AppDomain.CurrentDomain.BaseDirectory;
			bool is64 = Environment.Is64BitProcess;
			// Off Windows, "twaindsm.dll" becomes "libtwaindsm.so" and "twain_32.dll" becomes
			// "libtwain_32.so"; on Windows the names pass through unchanged.
			Func<string, string> name = dll => win ? dll : "lib" + Path.GetFileNameWithoutExtension(dll) + ".so";

			var candidates = new List<DsmInfo>
			{
				new DsmInfo
				{
					Kind = DsmKind.TwainWorkingGroup,
					DllName = name("twaindsm.dll"),
					FullPath = Path.Combine(system32, name("twaindsm.dll")),
					Exists = File.Exists(Path.Combine(system32, name("twaindsm.dll"))),
					Is64BitProcess = is64,
					Diagnostics = "Preferred modern DSM from TWAIN Working Group."
				},
				new DsmInfo
				{
					Kind = DsmKind.LegacyWindows,
					DllName = name("twain_32.dll"),
					FullPath = Path.Combine(system32, name("twain_32.dll")),
					Exists = File.Exists(Path.Combine(system32, name("twain_32.dll"))),
					Is64BitProcess = is64,
					Diagnostics = "Legacy Windows DSM fallback."
				}
			};

			return candidates;
		}
	}
}
