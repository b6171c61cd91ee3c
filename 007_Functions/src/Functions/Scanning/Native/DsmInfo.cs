/*
 * Holds one candidate data source manager library's kind, name, path, existence, loadability,
 * process bitness and a descriptive note.
 */
namespace Functions.Scanning.Native
{
	public sealed class DsmInfo
	{
		public DsmKind Kind { get; set; }
		public string DllName { get; set; } = string.Empty;
		public string FullPath { get; set; } = string.Empty;
		public bool Exists { get; set; }
		public bool Is64BitProcess { get; set; }
		public bool Loadable { get; set; }
		public string Diagnostics { get; set; } = string.Empty;
	}
}
