// Stand-in for the few Windows Forms types that Functions and DraviVo (net48) name on the web API's paths
// (Form in a DraviVo signature, Application.ExecutablePath/StartupPath/ProductVersion), which .NET 10 on Linux
// does not have. Built only for net10 (003_PrilaBex/WinFormsStandIn) under the assembly name they reference;
// the net48 Stubs.dll gets nothing from this file (Mono has the real library).
#if NET
using System.Reflection;

namespace System.Windows.Forms
{
    /// <summary>Only named in signatures (an optional owner form, passed as null by the service).</summary>
    public class Form { }

    /// <summary>Only a base class: the script engine's globals name DraviVo's ThDocumentViewer (a UserControl).</summary>
    public class UserControl { }

    public static class Application
    {
        /// <summary>As in .NET's Windows Forms: the entry assembly's file, else the process file.</summary>
        public static string ExecutablePath => Assembly.GetEntryAssembly()?.Location is { Length: > 0 } p ? p : Environment.ProcessPath ?? "";

        public static string StartupPath => IO.Path.GetDirectoryName(ExecutablePath) ?? AppContext.BaseDirectory;

        public static string ProductVersion =>
            Assembly.GetEntryAssembly()?.GetCustomAttribute<AssemblyInformationalVersionAttribute>()?.InformationalVersion
            ?? Assembly.GetEntryAssembly()?.GetName().Version?.ToString() ?? "1.0.0.0";
    }
}
#endif
