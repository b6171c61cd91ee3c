using MelnoRo.Localizations;
using DraviVo;
using Functions.Security;
using HtmlAgilityPack;
using Microsoft.Win32;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Claims;
using System.Security.Principal;
using System.Net;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;


namespace Functions
{
public static class ckConfig
    {
        public static DraviVo.ThDralanexConfig oDralanexConfig;

        public static DinkPdfService ckDinkPdfServ = new DinkPdfService();
        public static object lockPdfium = new object();

        #region AppLifeCycle

        /// <summary>  Metodos de logueo que se mandan a llamar solo 1 vez  al inicio del programa.
        /// 
        /// </summary>
        public static bool AppStartup(string errMsg)
        {
            string javaExePath = "";

            // Load map rules box at application startup so they can be used throughout the lifetime of the application.
            if (!alreTra.boxOfRules.FillBox()) return false;

            // Before any process, check security files configuration to ensure that all dependencies are correctly set up
            DralanexCheckSecFiles();

            JavaHomeCheck(ref javaExePath, true, ref errMsg);


            return true;
        }

        /// <summary> Hooks process-wide handlers that log any Unhandled Exception or Assembly resolution
        /// 
        /// </summary>
        public static bool AppCrashLogCapture()
        {
            try
            {
                // Below info level no crash handlers are hooked.
                if (GetLogLevel() < ckConfig.LogInfo) return true;

                // Level 5+ covers app-level handlers.
                if (GetLogLevel() >= ckConfig.LogInfo)
                    AppDomain.CurrentDomain.UnhandledException         += (s, e) =>
                    {
                        var exObj = e.ExceptionObject as Exception;
                        try { TrackLog("UnhandledEx",  ckConfig.LogError, $"IsTerminating={e.IsTerminating} Type={exObj?.GetType().FullName} " + $"Msg={exObj?.Message} Exception={exObj}"); } catch { }
                    };
                if (GetLogLevel() >= ckConfig.LogInfo)
                    TaskScheduler.UnobservedTaskException              += delegate (object s, UnobservedTaskExceptionEventArgs e) { try { TrackLog("TaskEx",          ckConfig.LogError, $"Type={e.Exception?.GetType().FullName} " + $"Msg={e.Exception?.Message} Exception={e.Exception}"); e.SetObserved(); } catch { } };

                // Level 6+ covers events that fire only on DLL load/dynamic code; rare in normal ops.
                if (GetLogLevel() >= ckConfig.LogInfo+1)
                    AppDomain.CurrentDomain.AssemblyResolve            += delegate (object _, ResolveEventArgs name) { try { TrackLog("Assemblies",      ckConfig.LogInfo, "Resolving Assembly: " + name?.Name); } catch { } return null; }; // net48: no AssemblyLoadContext

                // Level 7+ only: fires on every caught exception across the whole process (very noisy, deep diagnostics).
                if (GetLogLevel() >= ckConfig.LogInfo+2)
                    AppDomain.CurrentDomain.FirstChanceException       += (s, e) => { try { TrackLog("1stChanceEx",     ckConfig.LogInfo, $"Exception={e.Exception}"); } catch { } };

                return true;
            }
            catch (Exception ex)
            {
                try { TrackLog("ckConfig", ckConfig.LogError, $"AppCrashLogCapture.Init: {ex}"); } catch { /* swallow secondary failure */ }
                return false;
            }
        }

        public static void LogMemoryStatus(string context)
        {
            try
            {
                Process proc = Process.GetCurrentProcess();
                long privateMB   = proc.PrivateMemorySize64 / 1024 / 1024;
                long workingSetMB= proc.WorkingSet64 / 1024 / 1024;
                int  handles     = proc.HandleCount;
                // Managed heap size
                long managedMB   = GC.GetTotalMemory(false) / 1024 / 1024;

                TrackLog(context, ckConfig.LogInfo,
                    $"MemStatus[{context}]: " +
                    $"Private={privateMB}MB " +
                    $"WorkingSet={workingSetMB}MB " +
                    $"Managed={managedMB}MB " +
                    $"Handles={handles}");
            }
            catch { /* never let logging break the pipeline */ }
        }

        /// <summary>
        /// Estimates the raw memory footprint of a bitmap in bytes.
        /// This is what GDI+ allocates natively (unmanaged heap).
        /// </summary>
        public static long GetEstimatedMemoryBytes(Bitmap bmp)
        {
            if (bmp == null) return 0;

            // Bits per pixel from the pixel format
            int bpp = Image.GetPixelFormatSize(bmp.PixelFormat);
            if (bpp == 0) return 0; // unknown format

            // Each row is padded to a 4-byte boundary by Windows
            long stride = ((long)bmp.Width * bpp + 31) / 32 * 4;

            long pixelData = stride * bmp.Height;

            // Palette (for indexed formats: 1/4/8bpp have a color table)
            long paletteBytes = 0;
            if ((bmp.PixelFormat & PixelFormat.Indexed) == PixelFormat.Indexed)
            {
                // Indexed formats get a 2^bpp palette, so an 8bpp image adds 256 * 4 = 1024 bytes.
                int colorEntries = 1 << bpp; // 2^bpp colors
                paletteBytes = colorEntries * 4; // 4 bytes per RGBA color
            }

            // GDI+ adds a small internal overhead (~1KB for the bitmap header struct)
            long gdiOverhead = 1024;

            return pixelData + paletteBytes + gdiOverhead;
        }

        public static string GetMemoryReadable(Bitmap bmp)
        {
            long bytes = GetEstimatedMemoryBytes(bmp);

            if (bytes < 1024L)                    return $"{bytes} B";
            if (bytes < 1024L * 1024)             return $"{bytes / 1024.0:F1} KB";
            return                                        $"{bytes / (1024.0 * 1024):F2} MB";
        }


        public static string DralanexGetVersion()
        {
            // The part after '+' in the product version is dropped, so "2.3.1+abc" becomes
            // "2.3.1".
            return Application.ProductVersion.Split('+')[0];
        }

        public static string DralanexPathExeGet()
        {
            return Path.GetDirectoryName(Application.ExecutablePath);
        }
        
        /// <summary>
        /// This is a static initializer, so the folder probing and the ProgramData folder creation
        /// happen on first use of ckConfig.
        /// </summary>
        public static string configFilePath = Path.Combine(DralanexPathConfigGet(), "Dralanex.cfg");

        /// <summary>  Returns the directory where Dralanex.cfg / Dralanex.key must be located.
        /// XCopy / portable deployments: files are next to the exe.
        /// ClickOnce / Program Files installs: exe dir is read-only, so use C:\ProgramData\Dralanex Software.
        /// </summary>
        public static string DralanexPathConfigGet()
        {
            // Portable case: if both Dralanex.cfg and Dralanex.key sit next to the exe, that
            // folder wins even when it is under Program Files.
            var exeDir = DralanexPathExeGet();

            // If both canonical files are already here, done (portable / manual deploy).
            if (File.Exists(Path.Combine(exeDir, "Dralanex.cfg")) &&
                File.Exists(Path.Combine(exeDir, "Dralanex.key")))
                return exeDir;

            // ClickOnce / Program Files: folder is ACL-locked; use ProgramData instead.
            if (IsInProgramFilesDir(exeDir))
            {
                var appData = Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                    "Dralanex Software");
                Directory.CreateDirectory(appData);
                return appData;
            }

            return exeDir;
        }

        /// <summary> Return true when 'path' lives under any of the standard Program Files roots. </summary>
        private static bool IsInProgramFilesDir(string path)
        {
            string[] roots = { "ProgramFiles", "ProgramFiles(x86)", "ProgramW6432" };
            // A trailing separator is added to both sides, so "C:\Program Files" does not match
            // "C:\Program FilesX\app".
            var normalized = Path.GetFullPath(path).TrimEnd(Path.DirectorySeparatorChar)
                                 + Path.DirectorySeparatorChar;

            foreach (var env in roots)
            {
                var root = Environment.GetEnvironmentVariable(env);
                if (string.IsNullOrEmpty(root)) continue;
                root = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar)
                     + Path.DirectorySeparatorChar;
                if (normalized.StartsWith(root, StringComparison.OrdinalIgnoreCase))
                    return true;
            }
            return false;
        }

        /// <summary> Copy Dralanex.cfg and Dralanex.key next to the exe to the data folder (first-run only). </summary>
        private static void BootstrapConfig(string exeDir, string dataDir)
        {
            try
            {
                foreach (var name in new[] { "Dralanex.key", "Dralanex.cfg" })
                {
                    var src = Path.Combine(exeDir, name);
                    var dst = Path.Combine(dataDir, name);
                    if (File.Exists(src) && !File.Exists(dst))
                        File.Copy(src, dst, false);
                }
            }
            catch { /* ignore: user can place files manually */ }
        }

        private static string DralanexRootPath = "";

        public static string RootPathGet()
        {
            var strRootPath     = "";
            var strDefaultRoot  = "C:\\DralanexBatches\\";
            try
            {
				// Path in config file is lost, use default path
				if (string.IsNullOrEmpty(DralanexRootPath))
                {
                    // First get  cfg  from file
                    if (oDralanexConfig == null)
                    {
                        if (string.IsNullOrEmpty(configFilePath))
                        {
                            configFilePath = Path.Combine(DralanexPathConfigGet(), "Dralanex.cfg");
                        }
                        DraviVo.ThImgOps.ThGdip.DralanexConfigGet(ref oDralanexConfig, ref configFilePath, ref strRootPath);
                    }
                    // If the config read leaves oDralanexConfig null, this line throws and the
                    // catch returns the default root without caching it.
                    if (string.IsNullOrEmpty(oDralanexConfig.GeneralWorkingPath))
                    {
                        oDralanexConfig.GeneralWorkingPath = strDefaultRoot;
                    }

                    strRootPath = oDralanexConfig.GeneralWorkingPath;
                    DralanexRootPath = strRootPath;    // Save it for future conversions         
                }
                else
                {
                    strRootPath = DralanexRootPath;
                } 
                // Adding the last "\" at the end  to confirm that directory existence  is met
                if  ( !strRootPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                {
                    strRootPath += Path.DirectorySeparatorChar;
                }
                return (strRootPath);
            }
            catch (Exception)
            {
                return (strDefaultRoot);
            }
        }
            
        public static bool RootPathSet(string newRootPath, ref string errMsg)
        {
            try
            {
                // Fine the last "\" at the end  to confirm that directory existence  is met
				if (!newRootPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
				{
					newRootPath += Path.DirectorySeparatorChar;
				}
				// A root that does not exist is ignored silently and still returns true; the
				// in-memory config is changed but not written back to the file.
				if (Directory.Exists(newRootPath))
				{
					// Saving it (inmemory only)
					DralanexRootPath = newRootPath;

					// modifying dir in the cfg internal structure and saving to file
					if (oDralanexConfig == null)
					{
						if (string.IsNullOrEmpty(configFilePath))
						{
							configFilePath = Path.Combine(DralanexPathConfigGet(), "Dralanex.cfg");
						}
						DraviVo.ThImgOps.ThGdip.DralanexConfigGet(ref oDralanexConfig, ref configFilePath, ref errMsg);
					}
					oDralanexConfig.GeneralWorkingPath = newRootPath;
                    if (!DraviVo.ThImgOps.ThGdip.DralanexRootCreateSubdirs(newRootPath, ref errMsg))
                        return false;
                }
            
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                ckConfig.TrackLog("ckConfig.RootPathSet", ckConfig.LogError, errMsg);
                return false;
            }
        }

        public static string RootPathTempCreateDir(string subName)
        {
            // If temp directory already exists, just return it
            string rootTempDir          = Path.Combine(RootPathGet(), "Temp",subName + "-" + Guid.NewGuid().ToString());
            if (!Directory.Exists(rootTempDir))
            {
                Directory.CreateDirectory(rootTempDir);
            }
            return rootTempDir;
        }

        public static string RootPathTempFilePathGen(string prefixName, string extension)
        {
            // Make sure the temp directory exists
            string rootPath         = RootPathGet();
            string rootTempDir      = rootPath + "Temp";
            if (!Directory.Exists(rootTempDir))
            {
                Directory.CreateDirectory(rootTempDir);
            }
            // prefixName is not used; the file name is only a GUID plus the extension, which must
            // include its leading dot.
            return Path.Combine(rootTempDir, Guid.NewGuid().ToString() + extension).ToString();
        }

        public static string DralanexConfigGetFromFile(string ConfigKey)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                using (Stream s = File.OpenRead(configFilePath)) { xmlDoc.Load(s); }

                XmlNodeList keyNode = xmlDoc.GetElementsByTagName(ConfigKey);
                if (keyNode.Count == 0 || keyNode[0].ChildNodes.Count == 0)
                {
                    ckConfig.TrackLog("DralanexConfigGetRootPath", ckConfig.LogError,
                        "Configuration: " + ConfigKey + " not found in cfg file");
                    // The string "false" is returned as a sentinel both for a missing key and for
                    // a read error, so callers cannot tell it apart from a stored value of
                    // "false".
                    return "false";
                }
                return keyNode[0].ChildNodes.Item(0).InnerText.Trim();
            }
            catch (Exception ex)
            {
                ckConfig.TrackLog("DralanexConfigGet.Value", ckConfig.LogError,
                    ex.Message);
                return "false";
            }
        }

        /// <summary> Checks that config, key file and database are reachable.</summary>
        public static bool DralanexGetState(ref string errMsg)
        {
            try
            {
                if (oDralanexConfig.GeneralWorkingPath.Length < 1)
                {
                    errMsg = "Dralanex config file not found or inaccesible";
                    return false;
                }
                if (!File.Exists(configFilePath))
                {
                    errMsg = "Dralanex key file not found or inaccesible";
                    return false;
                }
                DataSet stateResultSet = new DataSet();
                if (!ckDatabase.dbGetDataSet("SELECT 'HOLA'", ref stateResultSet, ref errMsg, true))
                {
                    errMsg = "Database error: " + errMsg;
                    return false;
                }
                errMsg = "Dralanex service up and running";
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                ckConfig.TrackLog("ckConfig.GetState", ckConfig.LogError, errMsg);
                return false;
            }
        }

        #endregion

        #region Log

        public const int LogError     = 1;
        public const int LogWarn      = 3;
        public const int LogInfo      = 5;


        private const int ALWAYS_LOG_LEVEL = 10;   // 10 = always log, regardless of configured level
        public const int DEBUG_LevelError = LogError;
        public const int DEBUG_LevelActionForced = ALWAYS_LOG_LEVEL;
        private const int DEFAULT_LOG_LEVEL = 3;   // used when no log level is configured

        // Target prefix routed to ThubanSpLogSink; the rest of the target is the SecFile name.
        private const string TARGET_DRALANEXDB_THUBAN = "DralanexDBThuban";

        // File-based rolling log:
        //   <Dralanex>/Logs/<app>.log                             <- active file
        //   <Dralanex>/Logs/<app>_yyyy.MM.dd HH.mm.ss.log         <- archived after rotation
        private const long LOG_ROTATE_BYTES = 10 * 1024 * 1000L;   // 10.24 MB threshold
        private const int THUBAN_COOLDOWN_MINUTES = 60;             // pause remote sending after a sink failure
        private const int FILE_WRITE_RETRIES = 3;
        private static readonly object _fileLogLock = new object(); // serializes rotate+append

        public delegate bool LogSinkDelegate(string target, string dralanexApp, string sModule, int sLogLvl, int sLogState, string sLogDescription, ref string errMsg);

        /// <summary>Registered by the host to send queued log entries to the remote log store.</summary>
        public static LogSinkDelegate ThubanLogSink;

        /// <summary>Registered by the host to send log entries to a stored procedure addressed by SecFile name.</summary>
        public static LogSinkDelegate ThubanSpLogSink;

        /// <summary>Installed by the host so log entries can record the logged-in user.</summary>
        public static Func<string> UserNameProvider;

        #region Bounded async log queues (Thuban + remote Dralanex)

        private const int DEFAULT_REMOTE_DEDUP_MINUTES = 10;
        private const int DEFAULT_REMOTE_QUEUE_MAX = 200;
        private const int REMOTE_SIG_MAX = 500;

        private static long _thubanLastErrTicks;
        private static BlockingCollection<RemoteLogEntry> _remoteQueue;
        private static bool _remoteStarted;
        private static bool _remoteSinkWarned;
        private static int _remoteDropped;
        private static bool _remoteOff;
        private static bool _remoteCfgRead;
        private static readonly Dictionary<string, DateTime> _remoteLastSent = new Dictionary<string, DateTime>();
        private static readonly object _remoteInitLock = new object();
        private static int _remoteDedupMin = DEFAULT_REMOTE_DEDUP_MINUTES;
        private static readonly Regex _remoteDigits = new Regex(@"\d+", RegexOptions.Compiled);

        private sealed class RemoteLogEntry
        {
            public string Target;
            public string App;
            public string Module;
            public string Description;
            public int    Level;
            public int    State;
        }

        /// <summary>Reads the remote log settings once (dedup window and off switch).</summary>
        private static void LoadRemoteConfig()
        {
            // The settings are read once per process and only after the config is loaded; a log
            // call made before the config exists keeps the defaults of a 10-minute window with
            // remote logging on.
            if (_remoteCfgRead || oDralanexConfig == null) return;

            ConfigGeneralSettingsGet("LogRemoteDedupMin", out int dedupMin, DEFAULT_REMOTE_DEDUP_MINUTES);
            // The dedup window is clamped to 1..1440 minutes, so a configured 0 still suppresses
            // repeats for one minute.
            if (dedupMin < 1) dedupMin = 1;
            if (dedupMin > 1440) dedupMin = 1440;
            _remoteDedupMin = dedupMin;
            _remoteOff      = ConfigGeneralSettingsExists("|LogRemoteOff|");
            _remoteCfgRead  = true;
        }

        /// <summary>Signature used to drop repeated remote entries: numbers are folded so only the message shape counts.</summary>
        private static string RemoteSignature(string sModule, int sLogLvl, string sLogDescription)
        {
            string shape = _remoteDigits.Replace(sLogDescription ?? "", "#");
            if (shape.Length > 200) shape = shape.Substring(0, 200);
            return sModule + "|" + sLogLvl.ToString() + "|" + shape;
        }

        /// <summary>Creates the bounded queue and starts the background sender once.</summary>
        private static void EnsureRemoteWorker()
        {
            if (_remoteStarted) return;
            lock (_remoteInitLock)
            {
                if (_remoteStarted) return;

                // The queue bound is clamped to 50..5000 and fixed when the worker starts; later
                // changes to LogRemoteQueueMax have no effect until restart.
                ConfigGeneralSettingsGet("LogRemoteQueueMax", out int queueMax, DEFAULT_REMOTE_QUEUE_MAX);
                if (queueMax < 50) queueMax = 50;
                if (queueMax > 5000) queueMax = 5000;
                _remoteQueue = new BlockingCollection<RemoteLogEntry>(queueMax);
                new Thread(RemoteLogWorker) { IsBackground = true, Name = "DralanexRemoteLog" }.Start();
                _remoteStarted = true;
            }
        }

        /// <summary>Queues one entry for the remote log; repeated entries within the dedup window are dropped.</summary>
        private static string SendToThubanAuxLog(string target, string dralanexApp, string sModule, int sLogLvl, int sLogState, string sLogDescription)
        {
            LoadRemoteConfig();
            if (_remoteOff) return "";

            // A missing sink is reported once as an error string; after that the entry is dropped
            // silently.
            if (ThubanLogSink == null)
            {
                if (_remoteSinkWarned) return "";
                _remoteSinkWarned = true;
                return "DatabaseLog " + target + " Err: ThubanLogSink not registered";
            }

            // Digits are folded to '#', so "page 12 failed" and "page 13 failed" share one
            // signature and only the first is queued within the dedup window.
            string signature = RemoteSignature(sModule, sLogLvl, sLogDescription);
            lock (_remoteLastSent)
            {
                if (_remoteLastSent.TryGetValue(signature, out DateTime lastSent)
                    && (DateTime.Now - lastSent).TotalMinutes < _remoteDedupMin)
                    return "";
                // The signature table is cleared wholesale at 500 entries rather than trimmed, so
                // right after a clear every message is sent again once.
                if (_remoteLastSent.Count >= REMOTE_SIG_MAX) _remoteLastSent.Clear();
                _remoteLastSent[signature] = DateTime.Now;
            }

            EnsureRemoteWorker();
            var entry = new RemoteLogEntry
            {
                Target      = target,
                App         = dralanexApp,
                Module      = sModule,
                Description = sLogDescription,
                Level       = sLogLvl,
                State       = sLogState
            };
            // TryAdd does not block: when the bounded queue is full the entry is dropped and
            // counted, and the worker reports the drop count with the next entry it takes.
            if (!_remoteQueue.TryAdd(entry))
                Interlocked.Increment(ref _remoteDropped);
            return "";
        }

        /// <summary>Background sender: drains the queue into ThubanLogSink, pausing after a failure.</summary>
        private static void RemoteLogWorker()
        {
            // The flag is thread-static, so setting it once here marks every log call made on this
            // worker thread as reentrant; its own failure reports then reach only the file and are
            // never queued again.
            _inTrackLog = true;   // entries logged from this thread are never queued again
            foreach (var entry in _remoteQueue.GetConsumingEnumerable())
            {
                try
                {
                    int dropped = Interlocked.Exchange(ref _remoteDropped, 0);
                    if (dropped > 0)
                        DralanexTrackLog("DRALANEX", "ckConfig.RemoteLog", 3, 1, "Cola de log remoto llena: " + dropped.ToString() + " registros descartados");

                    // During the 60-minute cooldown after a sink failure, queued entries are
                    // consumed and discarded rather than held for a retry.
                    long lastErrTicks = Interlocked.Read(ref _thubanLastErrTicks);
                    if (lastErrTicks != 0 && (DateTime.Now - new DateTime(lastErrTicks)).TotalMinutes <= THUBAN_COOLDOWN_MINUTES)
                        continue;

                    var sink = ThubanLogSink;
                    if (sink == null) continue;

                    string sinkErr = "";
                    if (!sink(entry.Target, entry.App, entry.Module, entry.Level, entry.State, entry.Description, ref sinkErr))
                    {
                        Interlocked.Exchange(ref _thubanLastErrTicks, DateTime.Now.Ticks);
                        DralanexTrackLog("DRALANEX", "ckConfig.RemoteLog", 1, 1, "DatabaseLog " + entry.Target + " Err: " + sinkErr);
                    }
                }
                catch (Exception ex)
                {
                    Interlocked.Exchange(ref _thubanLastErrTicks, DateTime.Now.Ticks);
                    DralanexTrackLog("DRALANEX", "ckConfig.RemoteLog", 1, 1, "RemoteLog worker: " + ex.GetType().Name + " " + ex.Message);
                }
            }
        }

        #endregion

        /// <summary>Logs the throwing file name, invoking method (C# compiler) and exception — infers all three metadata values so log callers never repeat a module name.</summary>
        public static bool TrackEx(Exception ex, int level = LogError, string logAdditionalDescription = "",
                                   [System.Runtime.CompilerServices.CallerMemberName] string caller = "",
                                   [System.Runtime.CompilerServices.CallerFilePath] string callerFile = "")
        {
            try
            {
                var sModule = FileModule(callerFile);
                if (ex == null)
                    return TrackLog(sModule, level, caller + ". TrackEx recibió una excepción nula. Msg: " + logAdditionalDescription);

                var sb = new System.Text.StringBuilder(256);
                sb.Append(caller).Append(". Err: ").Append(FormatExceptionChain(ex, level));
                if (!string.IsNullOrEmpty(logAdditionalDescription))
                    sb.Append(" Msg: ").Append(logAdditionalDescription);
                return TrackLog(sModule, level, sb.ToString());
            }
            catch (Exception logEx)
            {
                // Never swallow silently: if building/writing the entry itself fails, record that fact.
                try { TrackLog("TrackEx", ckConfig.LogError, "RootErr: " + (ex?.Message ?? "(excepción nula)") + " TrackLogErr: " + logEx.Message); }
                catch { TraceFallback("TrackEx falló dos veces: " + logEx.Message); }
                return false;
            }
        }

        /// <summary>Folds the InnerException chain into one string; the StackTrace is kept only at error level.</summary>
        private static string FormatExceptionChain(Exception ex, int level)
        {
            var sb = new System.Text.StringBuilder(256);
            sb.Append(ex.GetType().Name).Append(": ").Append(ex.Message);
            int depth = 0;
            for (Exception inner = ex.InnerException; inner != null && depth < 5; inner = inner.InnerException, depth++)
                sb.Append(" <- ").Append(inner.GetType().Name).Append(": ").Append(inner.Message);
            // Only level 1 (LogError) or lower keeps the stack trace; at most 5 inner exceptions
            // are appended after the outer one.
            if (level <= ckConfig.LogError && !string.IsNullOrEmpty(ex.StackTrace))
                sb.Append(Environment.NewLine).Append(ex.StackTrace);
            return sb.ToString();
        }

        /// <summary>Converts the C# compiler CallerFilePath into a log module name ("ThXXX.cs" -> "ThXXX").</summary>
        private static string FileModule(string callerFile)
        {
            try { return string.IsNullOrEmpty(callerFile) ? "Unknown" : Path.GetFileNameWithoutExtension(callerFile); }
            catch { return "Unknown"; }
        }

        #region Secret masking for log messages

        // Words that make a line worth running through the masking regexes.
        private static readonly string[] SecretWords = { "assword", "pwd", "passwd", "key", "secret", "token" };

        internal static string MaskSecrets(string s)
        {
            if (string.IsNullOrEmpty(s)) return s;
            try
            {
                // Values carrying an |Enc...| tag are replaced by their length, for example
                // "|EncAes|" followed by 44 base64 characters becomes "|EncAes|<44 chars
                // omitidos>".
                if (s.IndexOf("|Enc", StringComparison.Ordinal) >= 0) s = RxProtected.Replace(s, m => $"{m.Groups["tag"].Value}<{m.Groups["body"].Value.Length} chars omitidos>");
                // The keyword pre-check is only a filter; the regexes below decide what is
                // actually masked, and key=value pairs are cut at ';', '&', ',', whitespace or
                // quotes.
                if (ContainsSecretWord(s))
                {
                    s = RxKeyValueSecret.Replace(s, m => m.Groups["key"].Value + "***");
                    s = RxJsonSecret.Replace(s, m => m.Groups["key"].Value + "\"***\"");
                }
                return s;
            }
            catch { return "(línea omitida: falló el saneo de secretos)"; } // one bad pattern must never block logging
        }

        /// <summary>Fast pre-check: skip the regexes entirely for the overwhelming majority of lines that carry no secret-looking word.</summary>
        private static bool ContainsSecretWord(string s)
        {
            foreach (var w in SecretWords)
                if (s.IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0) return true;
            return false;
        }

        // `|Enc…|` + payload (encrypted config values); key=value and "key": "value" secrets. Redact value, keep key.
        private static readonly Regex RxProtected     = new(@"(?<tag>\|Enc[A-Za-z0-9]*\|)(?<body>[A-Za-z0-9+/=]{8,})", RegexOptions.Compiled | RegexOptions.CultureInvariant);
        private static readonly Regex RxKeyValueSecret = new(@"(?<key>\b(?:password|pwd|passwd|api[-_]?key|apikey|key|secret|client[-_]?secret|access[-_]?token|refresh[-_]?token|token)\s*=\s*)(?<val>[^;&,\s""']+)", RegexOptions.Compiled | RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
        private static readonly Regex RxJsonSecret     = new(@"(?<key>""(?:password|pwd|api[-_]?key|apikey|secret|client[-_]?secret|access[-_]?token|refresh[-_]?token|token)""\s*:\s*)""(?<val>[^""]*)""", RegexOptions.Compiled | RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
        #endregion

        /// <summary>Returns the user name supplied by the host, or empty.</summary>
        private static string GetCurrentUserName()
        {
            try
            {
                var provider = UserNameProvider;
                return provider != null ? provider() ?? "" : "";
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>Resolves the running process name once (PROCESSOR, SERVICE, ORCHESTRATOR, UPDATER...) so each process writes its own log file.</summary>
        private static string _processLogName;
        private static string ProcessLogName()
        {
            if (_processLogName != null) return _processLogName;
            string name = "DRALANEX";
            try
            {
                using Process p = Process.GetCurrentProcess();
                // The name is computed once per process, so each executable writes its own log
                // file, for example PROCESSOR.log.
                name = p.MainModule.ModuleName.ToUpperInvariant().Replace(".EXE", ""); // PROCESSOR, SERVICE, ORCHESTRATOR, UPDATER...
            }
            catch { /* keep the DRALANEX fallback */ }
            _processLogName = name;
            return _processLogName;
        }

        // Message fields are single-line text: CRLF/LF/CR and TAB become spaces.
        private static string SanitizeTxt8_HTML(string txt)
        {
            if (string.IsNullOrEmpty(txt)) return "";
            return txt.Replace("\r\n", " ")
                        .Replace("\n", " ")
                        .Replace("\r", " ")
                        .Replace("\t", " ");
        }

        private static string SanitizeLogAppName(string dralanexApp)
        {
            if (string.IsNullOrEmpty(dralanexApp)) return "DRALANEX";
            foreach (var bad in Path.GetInvalidFileNameChars())
                dralanexApp = dralanexApp.Replace(bad, '_');
            // ".." is collapsed so an app name cannot climb out of the Logs folder.
            dralanexApp = dralanexApp.Replace("..", "_");
            return dralanexApp.Length > 0 ? dralanexApp : "DRALANEX";
        }

        // Writes a failure line straight to the log file; falls back to the trace listener when no file is known or the write fails.
        private static void SafeLogFileFallback(string logFileName, string msg)
        {
            try
            {
                if (string.IsNullOrEmpty(logFileName))
                {
                    TraceFallback(msg);
                    return;
                }
                File.AppendAllText(logFileName,
                                   DateTime.Now.ToString("yyyy.MM.dd HH.mm.ss") + "\t" + "DralanexLogs" + "\t"
                                   + Thread.CurrentThread.ManagedThreadId + "\t" + 1 + "\t"
                                   + SanitizeTxt8_HTML(msg) + Environment.NewLine,
                                   new UTF8Encoding(true));
            }
            catch (Exception)
            {
                TraceFallback(msg);
            }
        }

        // Last-resort diagnostic when even the log file is unavailable. Never throws.
        private static void TraceFallback(string msg)
        {
            try
            {
                System.Diagnostics.Trace.WriteLine("[ckConfig] " + msg);
            }
            catch { /* trace listeners may also be unavailable; nothing else we can do */ }
        }

        public static int GetLogLevel()
        {
            try
            {
                // This reparses the config string on every call; it is not cached, so a config
                // change takes effect at once.
                int minLvl = DEFAULT_LOG_LEVEL;
                ParseLogConfig(out minLvl, out _);
                return minLvl;
            }
            catch { return DEFAULT_LOG_LEVEL; }
        }

        private static string GetLogTarget()
        {
            try
            {
                ParseLogConfig(out _, out string logTarget);
                return logTarget;
            }
            catch { return "File"; }
        }

        /// <summary>True when a message of the given level would be written (level 10 is always written).</summary>
        public static bool IsLogEnabled(int level)
        {
            try { return level == ALWAYS_LOG_LEVEL || level <= GetLogLevel(); }
            catch { return true; }   // never block on a config read failure
        }

        [ThreadStatic]
        private static bool _inTrackLog;   // per-thread reentrancy flag

        public static bool DralanexTrackLog(string dralanexApp, string sModule, int sLogLvl, int sLogState, string sLogDescription)
        {
            bool inLogCall = _inTrackLog;
            string logFileName = "";
            string logRawLine  = "";
            try
            {
                if (!inLogCall) _inTrackLog = true;

                // First check filter to avoid storing messges that are over the preset level
                ParseLogConfig(out int minLogLvl, out string logStackingLvl);
                // Lower numbers are more severe: with a configured level of 3, levels 1 and 3 are
                // written and 5 is dropped, while 10 is always written.
                if (sLogLvl > minLogLvl && sLogLvl != ALWAYS_LOG_LEVEL) return true;

                if (dralanexApp == "DRALANEX")
                {
                    dralanexApp = ProcessLogName();
                }

                dralanexApp       = SanitizeLogAppName(dralanexApp);
                sModule          = SanitizeTxt8_HTML(sModule);
                sLogDescription  = SanitizeTxt8_HTML(sLogDescription);
                // Mask secrets before the message reaches any sink or the local file.
                sLogDescription  = MaskSecrets(sLogDescription);

                // Reentrancy guard: log calls made while logging never go to the sinks again.
                if (!inLogCall)
                {
                    logRawLine = ApplyLogSinks(logStackingLvl, dralanexApp, sModule, sLogLvl, sLogState, sLogDescription);
                    // Sink error text can echo parameters or connection data, so it is masked a
                    // second time before it is written as the extra line.
                    logRawLine = MaskSecrets(logRawLine);
                }

                string logFolder = RootPathGet() + "Logs";
                if (!Directory.Exists(logFolder)) Directory.CreateDirectory(logFolder);

                logFileName = logFolder + Path.DirectorySeparatorChar + dralanexApp + ".log";

                return WriteLogEntry(logFileName, logFolder, dralanexApp, sModule, sLogLvl, sLogDescription, logRawLine);
            }
            catch (Exception ex)
            {
                // Last-resort: write to disk only, no sinks, no recursion.
                SafeLogFileFallback(logFileName, "DralanexTrackLog failed: " + ex.GetType().Name + " " + ex.Message);
                return false;
            }
            finally
            {
                if (!inLogCall) _inTrackLog = false;
            }
        }

        /// <summary>Dispatches the entry to the configured sinks (remote queue, local database, stored procedure) and returns the joined sink errors.</summary>
        private static string ApplyLogSinks(string target, string dralanexApp,
                                            string sModule, int sLogLvl, int sLogState, string sLogDescription)
        {
            var errors = new System.Collections.Generic.List<string>();
            try
            {
                // Level 10 entries are never sent to the Thuban or Cloud queue, but they still go
                // to DralanexDB and to DralanexDBThuban targets.
                if (sLogLvl != ALWAYS_LOG_LEVEL)
                {
                    // Target is an exact match, so "Thuban" is queued but "DralanexDBThuban:x" is
                    // handled only by the stored procedure branch below.
                    if (target == "Thuban" || target == "Cloud")
                    {
                        var tErr = SendToThubanAuxLog(target, dralanexApp, sModule, sLogLvl, sLogState, sLogDescription);
                        if (tErr.Length > 0) errors.Add(tErr);
                    }
                }

                if (target == "DralanexDB")
                {
                    // Local SQL Server log insert.
                    string retDralanexStr = "";
                    var parmsDralanexLog = new Dictionary<string, object>
                    {
                        ["@app"] = dralanexApp ?? "",
                        ["@node"] = Dns.GetHostName(),
                        ["@user"] = GetCurrentUserName(),
                        ["@lvl"] = sLogLvl,
                        ["@state"] = sLogState,
                        ["@module"] = sModule ?? "",
                        ["@desc"] = sLogDescription ?? ""
                    };
                    DataSet logResultSet = null;   // The store is an insert, no resultset expected.
                    if (!ckDatabase.dbGetDataSet("EXEC CK_LOG_TRACK @app, @node, @user, @lvl, @state, @module, @desc", parmsDralanexLog, ref logResultSet, ref retDralanexStr, false))
                        errors.Add("DatabaseLog " + target + " Err: " + retDralanexStr);
                }
                // DralanexDBThuban:<SecFileName> — stored procedure addressed by SecFile name.
                if (target.StartsWith(TARGET_DRALANEXDB_THUBAN, StringComparison.Ordinal))
                {
                    // Separators are trimmed, so "DralanexDBThuban:Logs", "DralanexDBThuban-Logs"
                    // and "DralanexDBThuban Logs" all name the SecFile "Logs".
                    string rest = target.Substring(TARGET_DRALANEXDB_THUBAN.Length).TrimStart(':', '-', ' ');
                    if (rest.Length == 0)
                    {
                        errors.Add("DatabaseLog " + target + " Err: no SecFile name after 'DralanexDBThuban'");
                    }
                    else
                    {
                        var sink = ThubanSpLogSink;
                        if (sink == null)
                        {
                            errors.Add("DatabaseLog " + target + " Err: ThubanSpLogSink not registered");
                        }
                        else
                        {
                            string retThuban = "";
                            if (!sink(rest, dralanexApp, sModule,
                                      sLogLvl, sLogState, sLogDescription,
                                      ref retThuban))
                                errors.Add("DatabaseLog " + target + " Err: " + retThuban);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                errors.Add("DatabaseLog " + target + " Err: " + ex.Message);
            }
            return string.Join(" | ", errors);
        }

        /// <summary>Writes one log line to disk, with retry. Rotation runs once, before the retry loop.
        /// Sink errors, when present, are written as an extra "DralanexLogs" line.</summary>
        private static bool WriteLogEntry(string logFileName, string logFolder, string dralanexApp,
                                          string sModule, int sLogLvl, string sLogDescription,
                                          string logRawLine)
        {
            var enc = new UTF8Encoding(true);     // BOM only when the file is created
            int managedThreadId = Thread.CurrentThread.ManagedThreadId;

            // Rotation runs under the same lock as the append, so two writers cannot both see an
            // oversized file and both move it; a rotation failure is folded into logRawLine and
            // written as an extra line.
            lock (_fileLogLock) { RotateLogFile(logFileName, logFolder, dralanexApp, ref logRawLine); }   // rotate once, outside the file-IO retry loop

            for (int attempt = 0; attempt < FILE_WRITE_RETRIES; attempt++)
            {
                try
                {
                    lock (_fileLogLock)   // serialize against concurrent rotators and writers
                    {
                        string timeStamp = DateTime.Now.ToString("yyyy.MM.dd HH.mm.ss");
                        var logLineLocal = timeStamp + "\t"
                                         + sModule + "\t"
                                         + managedThreadId + "\t"
                                         + sLogLvl + "\t"
                                         + sLogDescription + Environment.NewLine;
						File.AppendAllText(logFileName, logLineLocal, enc);
                        if (logRawLine.Length != 0)
                            File.AppendAllText(logFileName, timeStamp + "\t" + "DralanexLogs" + "\t" + managedThreadId + "\t" + 1 + "\t" + SanitizeTxt8_HTML(logRawLine) + Environment.NewLine, enc);
                    }
                    return true;   // success, exit retry loop
                }
                catch (Exception)   // file locked by another writer – brief pause then retry
                {
                    if (attempt == FILE_WRITE_RETRIES - 1)   // last attempt failed
                    {
                        return false;   // give up
                    }
                    System.Threading.Thread.Sleep(100);
                }
            }
            return false;
        }

        private static void RotateLogFile(string logFileName, string logFolder, string dralanexApp, ref string logRawLine)
        {
            try
            {
                if (!File.Exists(logFileName)) return;

                var fileInfo = new FileInfo(logFileName);
                // The file is archived only once it exceeds 10 * 1024 * 1000 = 10,240,000 bytes;
                // the line that pushes it over is still appended to the old file and rotation
                // happens on the next call.
                if (fileInfo.Length <= LOG_ROTATE_BYTES) return;

                // The archive name has second resolution, so two rotations of the same app within
                // one second collide; the move then throws and the error is appended to
                // logRawLine.
                string archiveName = logFolder
                                   + Path.DirectorySeparatorChar
                                   + dralanexApp + "_"
                                   + DateTime.Now.ToString("yyyy.MM.dd HH.mm.ss")
                                   + ".log";

                File.Move(logFileName, archiveName);
            }
            catch (Exception ex)
            {
				logRawLine = (logRawLine.Length == 0 ? "" : logRawLine + " | ")
                           + "LogRotate Err: " + ex.Message;
            }
        }

        #region Parse config log file

        // Reads "<level>[-| ]<target>" from GeneralLog2Elvenix (e.g. "5-DralanexDB"); level 3 and target "File" when absent.
        private static void ParseLogConfig(out int logLevel, out string logStackingLvl)
        {
            logStackingLvl = "File";
            logLevel       = DEFAULT_LOG_LEVEL;

            var logConfig = oDralanexConfig?.GeneralLog2Elvenix ?? "";
            if (logConfig.Length == 0) return;

            // Leading digits are the log level.
            int i = 0;
            while (i < logConfig.Length && char.IsDigit(logConfig[i])) i++;
            if (i > 0 && int.TryParse(logConfig.Substring(0, i), out var lvl))
                logLevel = lvl;
            // Skip the separator dash or space if present.
            if (i < logConfig.Length && (logConfig[i] == '-' || logConfig[i] == ' ')) i++;
            // Everything after the level and separator is the log target
            // (File, DralanexDB, Thuban, Cloud, DralanexDBThuban:<SecFile>...).
            if (i < logConfig.Length)
            {
                var rest = logConfig.Substring(i).Trim();
                if (rest.Length > 0) logStackingLvl = rest;
            }
        }
        #endregion


        /// <summary>Legacy entry point remains the supported caller surface — delegates to DralanexTrackLog with defaults.</summary>
        public static bool TrackLog(string sModule, int sLogLvl, string sLogDescription)
        {
            try
            {
                return DralanexTrackLog("DRALANEX", sModule, sLogLvl, 1, sLogDescription);
            }
            catch (Exception ex)
            {
                TraceFallback($"[{sModule}/{sLogLvl}] TrackLog falló: {ex.Message}");
                return false;
            }
        }
        // Variant with explicit dralanexApp (log file name) + state.
        public static bool TrackLog(string dralanexApp, string sModule, int sLogLvl, int sLogState, string sLogDescription)
        {
            try
            {
                return DralanexTrackLog(dralanexApp, sModule, sLogLvl, sLogState, sLogDescription);
            }
            catch (Exception ex)
            {
                TraceFallback($"[{sModule}/{sLogLvl}] TrackLog(5) falló: {ex.Message}");
                return false;
            }
        }

        #endregion

        /// <summary> Checks that DralanexSecFileXX are encrypted, used at startup only
        /// 
        /// </summary>
        public static bool DralanexCheckSecFiles()
        {
            //SecFileAmazon
            try
            {
                SecFileAmazon secFileAmazon     = new();
                secFileAmazon.checkEncriptAll();
            }
            catch (Exception)
            {
            };

            //SecFileThuban
            try
            {
                SecFileThuban secFileThuban = new();
                secFileThuban.checkEncriptAll();
            }
            catch (Exception)
            {
            }
            ;

            //SecFile
            try
            {
                SecFileDralanex SecFile       = new();
                SecFile.checkEncriptAll();
            }
            catch (Exception)
            {
            }
            ;

            // SecFile_Database
            try
            {
                SecFileDatabase SecFile_Dtabase = new();
                SecFile_Dtabase.checkEncriptAll();
            }
            catch (Exception)
            {
            }
            ;

            //SecFile_Sharepoint
            try
            {
                SecFileSharepoint SecFile_Sharepoint   = new();
                SecFile_Sharepoint.checkEncriptAll();
            }
            catch (Exception)
            {
            }
            ;

            //SecFileOpenAI
            try
            {
                SecFileOpenAi SecFile_OpenAI           = new();
                SecFile_OpenAI.checkEncriptAll();
            }
            catch (Exception)
            {
            }
            ;

            //SecFile_API
            try
            {
                SecFileAPI SecFile_API                 = new();
                SecFile_API.checkEncriptAll();
            }
            catch (Exception)
            {
            }
            ;

            return true;
        }

        #region files, folders managment

        public static void CopyStream(Stream inputStream, Stream outputStream)
        {
            long bufferSize = 4096;
            // An empty input stream gives a zero-length buffer, so the loop reads nothing and
            // exits at once.
            long buffer = inputStream.Length < bufferSize ? inputStream.Length : bufferSize;

            byte[] array = new byte[buffer];
            int read = 0;
            long totalBytesRead = 0;

            while ((read = inputStream.Read(array, 0, array.Length)) != 0)
            {
                outputStream.Write(array, 0, read);
                totalBytesRead += buffer;
            }
        }

        public static bool DirectoryCopy(string source, string destination)
        {
            return DirectoryCopy(new DirectoryInfo(source), new DirectoryInfo(destination));
        }

        public static bool DirectoryCopy(DirectoryInfo source, DirectoryInfo destination)
        {
            if (!destination.Exists)
            {
                destination.Create();
            }

            FileInfo[] files = source.GetFiles();
            foreach (FileInfo obj in files)
            {
                obj.CopyTo(Path.Combine(destination.FullName, obj.Name), overwrite: true);
            }

            DirectoryInfo[] directories = source.GetDirectories();
            foreach (DirectoryInfo obj2 in directories)
            {
                string destDirName = Path.Combine(destination.FullName, obj2.Name);
                DirectoryCopy(obj2, new DirectoryInfo(destDirName));
            }

            return true;
        }

        /// <summary> Best-effort file removal with reason logging.</summary>
        public static void TryDeleteFile(string path)
        {
            if (string.IsNullOrEmpty(path)) return;
            try
            {
                if (File.Exists(path)) File.Delete(path);
            }
            catch (Exception ex)
            {
                try { TrackLog("ckBatch", 2, $"CleanupOrphanedFiles: could not delete {path}: {ex.GetType().Name}: {ex.Message}"); }
                catch { /* logging not available yet */ }
            }
        }
        

        public static bool DirectoryDeleteAsync(string directory)
        {
            try
            {
                if (System.IO.Directory.Exists(directory))
                {
            TaskFactory taskFactory =   new TaskFactory();
                // The delete runs fire-and-forget, so true means only that the delete was started;
                // errors inside the task are never seen here.
                taskFactory.StartNew(() => System.IO.Directory.Delete(directory,true));
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            } 
        }

        #endregion

        #region process control

        public static bool TimeOutFileCheckAvailability(string fileOutputPDF, bool checkAccess, int minFileSize,
            int minFileAging, string waitFileFlagPath,
                                            int iTimeOutSec,
                                            string logProcessName,
                                            ref string errMsg)
        {
            // Fast path — file ready immediately, no wait
            if (DraviVo.ThImgOps.ThGdip.FileCheckAvailability(fileOutputPDF, checkAccess, minFileSize, minFileAging, waitFileFlagPath))
                return true;

            var timeout = DateTime.UtcNow;
            // Between checks the loop sleeps 400 ms, so the real wait can exceed iTimeOutSec by up
            // to one interval.
            while ((int)(DateTime.UtcNow - timeout).TotalSeconds < iTimeOutSec)
            {
                System.Threading.Thread.Sleep(400);   // 400 ms between checks to reduce unnecessary CPU load
                if (DraviVo.ThImgOps.ThGdip.FileCheckAvailability(fileOutputPDF, checkAccess, minFileSize, minFileAging, waitFileFlagPath))
                    return true;
            }

            errMsg = $"Timeout ({iTimeOutSec}s)  expecting file {fileOutputPDF}";
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", logProcessName + ".FileChk", 3, 3, errMsg);
            return false;
        }

        /// <summary>  Wait for process while the directory keeps getting new files; returns false if no update is detected within timeOutSeconds
        /// </summary>
        public static bool TimeOutDirectoryUpdate(Process p, string directoryName, int timeOutSeconds, ref string errMsg)
        {
            DateTime ProcessTimeOut = DateTime.UtcNow;
            int lastDir             = 0;
            int currentDir          = 0;
            while (!p.HasExited)
            {
                System.Threading.Thread.Sleep(300);
                // The timeout restarts each time the file count in the folder changes; the call
                // returns false only after a full window with no new files while the process still
                // runs.
                if (ProcessTimeOut.AddSeconds(timeOutSeconds) < DateTime.UtcNow)
                {
                    // GetDirectoryName is applied, so directoryName is expected to be a file path
                    // inside the watched folder.
                    currentDir = Directory.GetFiles(Path.GetDirectoryName(directoryName)).Length;

                    if(currentDir != lastDir)
                    {
                        lastDir = currentDir;
                        ProcessTimeOut = DateTime.UtcNow;
                    }
                    else
                    {
                    System.Threading.Thread.Sleep(150);
                        if (!p.HasExited)
                        {
                            return false;
                        }
                    }
                }
            }
            return true;
        }   
        #endregion



        public static bool JavaHomeCheck(ref string javaExePath, bool logSucces, ref string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                // Dralanex.cfg takes priority if the field is populated and the path is valid.
                if (!string.IsNullOrEmpty(oDralanexConfig.GeneralJavaPath))
                {
                    if (File.Exists(oDralanexConfig.GeneralJavaPath))
                    {
                        javaExePath = oDralanexConfig.GeneralJavaPath;
                        // Success is logged at error level, so it appears even with the default
                        // log level of 3.
                        if (logSucces) TrackLog("ckConfig", ckConfig.LogError, ckLocalizations.JavaPathGet.Replace("{javaExePath}", javaExePath));
                        return true;
                    }
                    // Configured path is set but file is missing — report explicitly.
                    errMsg = ckLocalizations.JavaConfigPathNotFound + " " + oDralanexConfig.GeneralJavaPath;
                    TrackLog("ckConfig", ckConfig.LogError, errMsg);
                    return false;
                }

                // Fall back to JAVA_HOME environment variable.
                var envJavaHome = Environment.GetEnvironmentVariable("JAVA_HOME", EnvironmentVariableTarget.Machine)
                               ?? Environment.GetEnvironmentVariable("JAVA_HOME", EnvironmentVariableTarget.User);

                if (!string.IsNullOrEmpty(envJavaHome))
                {
                    var candidate = Path.Combine(envJavaHome, "bin", "java.exe");
                    if (File.Exists(candidate))
                    {
                        javaExePath = candidate;
                        // Writing the found path back means later calls take the config branch and
                        // skip the environment lookup.
                        oDralanexConfig.GeneralJavaPath = candidate; // cache so next call skips env lookup
                        if (logSucces) TrackLog("ckConfig", ckConfig.LogError, ckLocalizations.JavaPathSet.Replace("{javaExePath}", javaExePath));
                        return true;
                    }
                    errMsg = ckLocalizations.JavaPathNotFound;
                    TrackLog("ckConfig", ckConfig.LogError, errMsg.Replace("{candidate}", candidate));
                }
                else
                {
                    errMsg = ckLocalizations.JavaPathNotConfigured;
                    TrackLog("ckConfig", ckConfig.LogError, errMsg);
                }

                return false;
            }
            catch (Exception ex)
            {
                errMsg = "JavaHomeCheck: " + ex.Message;
                TrackLog("ckConfig", ckConfig.LogError, errMsg);
                return false;
            }
        }

        /// <summary>Loads a workset's xml config into a dictionary.</summary>
        public static bool ConfigWorksetGet(string worksetName, ref Dictionary<string, string> configDictionary)
        {
            try
            {
                var fullPath = RootPathGet() + "Batches" + Path.DirectorySeparatorChar + worksetName + ".xml";
                return ConfigXMLGet(fullPath, out configDictionary, out _);
            }
            catch (Exception ex)
            {
                TrackLog("DralanexConfigGet.Dict", ckConfig.LogError, ex.Message);
                return false;
            }
        }

        #region Config XML serialization

        /// <summary> Fast XML reader</summary>
        /// 
        public static bool ConfigXMLGet(string xmlPath, out Dictionary<string, string> configDictionary, out string errMsg)
        {
            try
            {
                errMsg = "";
                XmlDocument xmlDoc = new XmlDocument();
                using (Stream s = File.OpenRead(xmlPath)) { xmlDoc.Load(s); }

                configDictionary = new Dictionary<string, string>();
                foreach (XmlNode childNode in xmlDoc.DocumentElement.ChildNodes)
                    ConfigNodeGet(childNode, ref configDictionary);
                return true;
            }
            catch (Exception ex)
            {
                configDictionary = null;
                errMsg = ex.Message;
                TrackLog("XMLConfigGet.Dict", ckConfig.LogError, ex.Message);
                return false;
            }
        }

        public static bool ConfigXMLGet(string xmlPath,
                                        out Dictionary<string, string> configDictionary,
                                        out Dictionary<string, string> fieldsDictionary, out string errMsg)
        {
            try
            {
                errMsg = "";
                string[] arrFieldNodes = ["WorkSetFields"];
                XmlDocument xmlDoc = new XmlDocument();
                using (Stream s = File.OpenRead(xmlPath)) { xmlDoc.Load(s); }
                configDictionary = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                fieldsDictionary = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

                // Todos los nodos hijos de root
                foreach (XmlNode node in xmlDoc.DocumentElement.ChildNodes)
                {
                    // ⚠️ Solo elementos reales

                    if (node.NodeType != System.Xml.XmlNodeType.Element)
                        continue;

                    if (Array.Exists(arrFieldNodes,
                            name => string.Equals(name, node.Name, StringComparison.OrdinalIgnoreCase)))
                    {
                        WorksetFieldNodeGet(node, fieldsDictionary);
                    }
                    else
                    {
                        ConfigNodeGet(node, ref configDictionary);
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                configDictionary = null;
                fieldsDictionary = null;
                errMsg = ex.Message;
                TrackLog("XMLConfigGet.Dict", ckConfig.LogError, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Converts each field node (e.g. &lt;field txt_FieldName="x" c6_FlHasValid="0"/&gt;) into a json object keyed by field name
        /// </summary>
        private static void WorksetFieldNodeGet(XmlNode node,
                                                  Dictionary<string, string> fieldsDictionary)
        {
            var jsonOptions = new System.Text.Json.JsonSerializerOptions
            {
                WriteIndented = false,
                Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping
            };
            foreach (XmlNode childNode in node.ChildNodes)
            {
                if (childNode.NodeType != XmlNodeType.Element ||
                    childNode.Attributes == null ||
                    childNode.Attributes.Count == 0)
                    continue;

                var jsonObject = new System.Text.Json.Nodes.JsonObject();

                foreach (XmlAttribute attribute in childNode.Attributes)
                    jsonObject[attribute.Name] = System.Text.Json.Nodes.JsonValue.Create(attribute.Value ?? string.Empty);

                // Fields are keyed by txt_FieldName, or by the element name when that attribute is
                // missing.
                string key = childNode.Attributes["txt_FieldName"]?.Value;
                if (string.IsNullOrWhiteSpace(key))
                    key = childNode.Name;
                key = key.Trim();

                // Evitar claves duplicadas
                if (fieldsDictionary.ContainsKey(key))
                {
                    int i = 2;
                    while (fieldsDictionary.ContainsKey($"{key}#{i}"))
                        i++;

                    key = $"{key}#{i}";
                }

                fieldsDictionary[key] = jsonObject.ToJsonString(jsonOptions);
            }
        }

        /// <summary>
        /// Updates configDictionary with all childNodes (recursive): each leaf node adds its name and text value
        /// </summary>
        /// <param name="node"></param>
        /// <param name="configDictionary"></param>
        private static bool ConfigNodeGet(XmlNode node, ref Dictionary<string, string> configDictionary)
        {
            // A node with exactly one child is a leaf and stores that child's text; the first
            // occurrence of a name wins and later ones are ignored.
            if (node.ChildNodes.Count == 1)
            {
                var key   = node.ChildNodes.Item(0).InnerText.Trim();
                if (!configDictionary.ContainsKey(node.LocalName))
                {
                    configDictionary.Add(node.LocalName, key);
                }
            }
            else  if (node.ChildNodes.Count > 1)
            {
                foreach (XmlNode childNode in node.ChildNodes)
                {
                    ConfigNodeGet(childNode, ref configDictionary);
                }
            }
            return true;
        }

        public static bool ConfigXMLGetFromString(string txtStream, ref Dictionary<string, string> configDictionary)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(txtStream);

                configDictionary = new Dictionary<string, string>();
                foreach (XmlNode childNode in xmlDoc.DocumentElement.ChildNodes)
                {
                    ConfigNodeGet(childNode, ref configDictionary);
                }
                return true;
            }
            catch (Exception ex)
            {
                TrackLog("XMLConfigGet.Dict", ckConfig.LogError, ex.Message);
                return false;
            }
        }
        #endregion

        #region Config File Serialization 

        /// <summary> 
        /// Cache para Archivos XML/Json Configuration de workset
        /// </summary>
        private static readonly ConcurrentDictionary<string, CacheEntry> _cacheConfig = new();
        // Valor de Cache y control para su mantenimiento
        private sealed class CacheEntry
        {
            public object   Value            { get; init; }
            public DateTime LastWriteUtc     { get; init; }
			public DateTime LastAccessUtc    { get; set; }
            public Type     Type             { get; init; }
        }
        private static DateTime _cacheLastMaintenanceUtc = DateTime.MinValue;
        public static bool runningAsService = false;
        /// <summary>
        /// Eliminar un archivo de cache XML o JSON
        /// </summary>
        public static void ConfigFileSerializationInvalidate(string path)
        {
            if (string.IsNullOrEmpty(path))
                return;

            try
            {
                string normalized = path.ToUpperInvariant();
                _cacheConfig.TryRemove(normalized, out _);
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, ckConfig.LogWarn);
            }
            return;
        }

        public static bool ConfigFileSerializationGet(string pathFileName, string serializerMode, ref object oObject, ref string errMsg, bool useCache = true)
        {
            try
            {
                if (!File.Exists(pathFileName))
                {
                    errMsg = "Config file not found: " + pathFileName;
                    oObject = null;
                    return false;
                }
                // The cache key is the upper-cased path, so it ignores case; the file itself is
                // opened by its own path (case matters on Linux).
                string cacheKey = pathFileName.ToUpper();

				// Config cache maintenance (only for non-service runtime)
				// Evict entries past the idle TTL without waiting for an app restart
				ConfigGeneralSettingsGet("ConfigFileSerializationCacheTimeMin", out int maxIdleTimeMinutes, 30);
				// A TTL of 0 turns the cache off for this call, since entries would expire at once
				// anyway.
				if (maxIdleTimeMinutes == 0)
                {
                    useCache = false;
                }

				if ( (useCache) && (!runningAsService) && (_cacheLastMaintenanceUtc.AddMinutes(maxIdleTimeMinutes) < DateTime.UtcNow) )
                {
                    lock (_cacheConfig)
                    {
                        // Checked again under the lock so that concurrent callers run maintenance
                        // only once per window.
                        if (_cacheLastMaintenanceUtc.AddMinutes(maxIdleTimeMinutes) < DateTime.UtcNow)
                        {
                            ConfigFileSerializationMaintenance();
                        }
                    }
                }


                DateTime lastWrite = File.GetLastWriteTimeUtc(pathFileName);
                // The type of the incoming object picks the deserializer type; a null oObject
                // deserializes as object, which gives a raw JObject for JSON.
                Type expectedType  = oObject?.GetType() ?? typeof(object);

				// 🔁 Cache hit check
				if (useCache &&
                    _cacheConfig.TryGetValue(cacheKey, out var cached) &&
                    cached.LastWriteUtc == lastWrite &&
                    expectedType.IsAssignableFrom(cached.Type))
                {
                    oObject = cached.Value;
					cached.LastAccessUtc = DateTime.UtcNow;
					return true;
                }

                // 📄 Read + deserialize
                using (var fs = new FileStream(pathFileName, FileMode.Open, FileAccess.Read, FileShare.Read))
                using (var sr = new StreamReader(fs))
                {
                    object result = null;

                    if (serializerMode == "XML")
                    {
                        XmlSerializer serializer = new XmlSerializer(expectedType);
                        result = serializer.Deserialize(sr);
                    }
                    else 
                    {
                        Newtonsoft.Json.JsonSerializer serializer = new Newtonsoft.Json.JsonSerializer();
                        result = serializer.Deserialize(sr, expectedType);
                    }

                    oObject = result;

                    // Cache best effort
                    if (useCache)
                    {
                        _cacheConfig[cacheKey] = new CacheEntry
                        {
                            Value = result,
                            LastWriteUtc = lastWrite,
							LastAccessUtc = DateTime.UtcNow,
							Type = result?.GetType() ?? expectedType
                        };
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ckLocalizations.ImgOps_CreateXML
                       + "FilePath: " + pathFileName
                       + "  Err: " + ex.Message;
                TrackEx(ex, ckConfig.LogError, errMsg);
                return false;
            }
        }

        /// <summary>
        /// Mantenimiento de Cache: después de el tiempo indicado en cache o archivo se elimina
        /// </summary>
        public static bool ConfigFileSerializationMaintenance(
                                            bool removeIfMissing       = true,
											bool removeIfModified      = true,
											int? maxIdleTimeMinutes    = null)
        {
            int removedMissing = 0;
            int removedModified = 0;
            int removedStale = 0;
            try
            {
                // use user configured timeout value if no parameter is passed for maxIdleTimeMinutes
                int idleTtl;
                if (!maxIdleTimeMinutes.HasValue)
                    ConfigGeneralSettingsGet("ConfigFileSerializationCacheTimeMin", out idleTtl, 30);
                else
                    idleTtl = maxIdleTimeMinutes.Value;
                // Enumerating a ConcurrentDictionary while removing from it is allowed; entries
                // added during the loop may or may not be visited.
                foreach (var kvp in _cacheConfig)
                {
                    string filePath = kvp.Key;
                    var info = kvp.Value;

                    try
                    {
                        if (removeIfMissing &&
                            !File.Exists(filePath))
                        {
                            if (_cacheConfig.TryRemove(filePath, out _))
                                removedMissing++;
                            continue;
                        }
                        if (removeIfModified &&
                            File.GetLastWriteTimeUtc(filePath) != info.LastWriteUtc)
                        {
                            if (_cacheConfig.TryRemove(filePath, out _))
                                removedModified++;
                            continue;
                        }

						// 🔹 TTL by idle time
						if (idleTtl > 0)
						{
							TimeSpan idleMax = TimeSpan.FromMinutes(idleTtl);
							if ((DateTime.UtcNow - info.LastAccessUtc) > idleMax)
							{
								if (_cacheConfig.TryRemove(filePath, out _))
									removedStale++;
							}
						}

					}
                    catch
                    {
                        // archivo inválido / acceso fallido
                        if (_cacheConfig.TryRemove(filePath, out _))
                            removedMissing++;
                    }
                }
                int keptConfig = _cacheConfig.Count;
                _cacheLastMaintenanceUtc         = DateTime.UtcNow;
                TrackLog("ckConfig.SerializMngr", 4, $"Cleaning config cache. KeptConfig: {keptConfig} " +
                                                     $"RemovedMissing={removedMissing}, " +
                                                     $"RemovedModified={removedModified}, " +
                                                     $"RemovedStale={removedStale}");
                return true;
            }
            catch (Exception ex)
            {
                int keptConfig = _cacheConfig.Count;
                TrackEx(ex, ckConfig.LogError, $"Error cleaning config cache. Error: {ex.Message}. " +
                    $"KeptConfig: {keptConfig} RemovedMissing={removedMissing}, " +
                    $"RemovedModified={removedModified}, " +
                    $"RemovedStale={removedStale}");
                return false;
            }
        }

        #endregion
        #region Config Samples

        /// <summary> Reads a key from the GeneralStartupConfigs settings string (format: "key1=val1|key2=val2|...").
        /// Falls back to defaultIfNotFound if the key is absent or on any parse error.</summary>
        public static bool ConfigGeneralSettingsGet(string configName, out string configValue, string defaultIfNotFound)
        {
            configValue = defaultIfNotFound;
            try
            {
                if (oDralanexConfig == null || string.IsNullOrEmpty(oDralanexConfig.GeneralStartupConfigs) ||
                    string.IsNullOrWhiteSpace(configName))
                {
                    return false;  // defaultIfNotFound already assigned
                }
                // Wrap with leading/trailing "|" to find 1st and last entries
				string startupConfigStr = "|" + oDralanexConfig.GeneralStartupConfigs + "|";
                // The value is wrapped in pipes, so for "a=1|b=2" the key "b" matches "|b=2|" and
                // the first and last entries are found the same way as middle ones.
                string pattern = @"\|" + Regex.Escape(configName) + @"=([^|]*)" + @"\|";
                /* Caption:   \|                      : literal leading pipe   |
                              Regex.Escape(configName) : ExactKey, escaping any regex-special characters in the search value (dots, slashes, parentheses…) so they are always matched literally — never treated as regex syntax
                              =                        : the marker separating key from value
                              ([^|]*)                  : capture group — value is everything up to the next | delimiter
                              \|                       : closing pipe
                */
                // Execute regex
                Match m = Regex.Match(startupConfigStr, pattern, RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500));
                if (m.Success)
                {
                    configValue = m.Groups[1].Value;
                    return true; // value found — used or not downstream
                }
                return false;
            }
            catch (Exception ex)
            {
                TrackEx(ex, ckConfig.LogError);
                configValue = defaultIfNotFound;
                return false;
            }
        }

        /// <summary>Retrieves a config value from the config in Dralanex.cfg (format: "key1=val1|key2=val2|...").
        /// All exceptions are handled internally and logged, ensuring the method never throws.
        /// Sample: if(ckConfigs.ConfigGeneralSettingsGet("ExtractHtmlImageSizeKb", out int maxImgBytes, defaultIfNotFound: 128) /* base64 images of logos are 15 - 700Kb */ ... </summary>
        public static bool ConfigGeneralSettingsGet(string configName, out int configValue, int defaultIfNotFound)
        {
            try
            {

                // A value that is present but not numeric, such as "abc", falls back to the
                // default and returns false.
                if (ConfigGeneralSettingsGet(configName, out string value, defaultIfNotFound.ToString())
                    && int.TryParse(value, out configValue))
                {
                    return true;
                }
                configValue = defaultIfNotFound;
                return false;
            }
            catch (Exception ex)
            {
                TrackEx(ex, ckConfig.LogError);
                configValue = defaultIfNotFound;
                return false;
            }
        }
        /// <summary>
        /// Retrieves a config value from the config in Dralanex.cfg (format: "key1=val1|key2=val2|...").
        /// Accepts:
        /// true/false, True/False, TRUE/FALSE
        /// si/no, SI/NO, Si/No, sí
        /// on/off, ON/OFF, On/Off
        /// yes, 1/0, S/T/Y, F/N
        /// </summary>
        /// <param name="configName">The configuration key name.</param>
        /// <param name="configValue">The boolean value read from the configuration.</param>
        /// <param name="defaultIfNotFound">Value returned when the key is missing or invalid.</param>
        /// <returns>
        /// true if the configuration key exists and contains a recognized boolean-like value;
        /// false if the key does not exist or the value cannot be interpreted as a boolean.
        /// </returns>
        public static bool ConfigGeneralSettingsGet(
                            string configName,
                            out bool configValue,
                            bool defaultIfNotFound)
        {
            configValue = defaultIfNotFound;
            try
            {
                if (!ConfigGeneralSettingsGet(configName, out string strVal, defaultIfNotFound.ToString()))
                    return false;    // setting key not found

                if (string.IsNullOrWhiteSpace(strVal)) return false;   // key found, value empty → same fallback
                string norm = strVal.Trim();

                // Standard bool parse
                if (bool.TryParse(norm, out bool parsed))
                {
                    configValue = parsed;
                    return true;
                }

                // Text aliases
                switch (norm.ToUpperInvariant())
                {
                    case "SI":
                    case "SÍ":
                    case "ON":
                    case "TRUE":
                    case "YES":
                    case "1":
                    case "S":
                    case "T":
                    case "Y":
                        configValue = true;
                        return true;

                    case "NO":
                    case "OFF":
                    case "FALSE":
                    case "0":
                    case "F":
                    case "N":
                        configValue = false;
                        return true;

                    default:
                        TrackLog("ckConfig", ckConfig.LogError, $"ConfigGeneralSettingsGet: '{configName}' = '{strVal}' is not a boolean, using {defaultIfNotFound}");
                        configValue = defaultIfNotFound;
                        return false;
                }
            }
            catch (Exception ex)
            {
                TrackEx(ex, ckConfig.LogError);
                configValue = defaultIfNotFound;
                return false;
            }
        }

        /// <summary>Returns true when the settings key is present in Dralanex.cfg (for example an exclusion marker with no value).</summary>
        public static bool ConfigGeneralSettingsExists(string key)
        {
            if (string.IsNullOrWhiteSpace(key))
                return false;

            if (oDralanexConfig == null)
                return false;

            string settings = oDralanexConfig.GeneralStartupConfigs ?? "";
            if (!settings.StartsWith("|")) settings = "|" + settings;
            if (!settings.EndsWith("|")) settings += "|";
            settings = settings.ToLowerInvariant();

            string token = key;
            if (!token.StartsWith("|")) token = "|" + token;
            if (!token.EndsWith("|")) token += "|";
            token = token.ToLowerInvariant();

            // The match is case-insensitive and needs the whole key between pipes, so
            // "|LogRemoteOff|" does not match "LogRemoteOff=1".
            return settings.Contains(token);
        }


        #endregion
        #region API Pricing functions

        /// <summary> Guardian check methods to avoid usage above control levels
        /// 
        /// </summary>
        public static bool GuardianAPICheckState(string controlList, ref string errMsg)
    {
        // Convert delimiter to uniform standar, could be comma or pipe, as long as recognized cost name is pased in the control list
        controlList = "|" + controlList.Replace(",", "|") + "|";
        if (controlList.Contains("|OpenAICredentialCost|"))
        {
            // in theory it does not check for token, because everything is using num of pages processor (as no tokens are passed now)
            if (!GuardianCheck("OpenAICredential")) return false;     
        }
		if (controlList.Contains("|AWSCredentialCost|"))
		{
			// in theory it does not check for token, because everything is using num of pages processor (as no tokens are passed now)
			if (!GuardianCheck("AWSCredential")) return false;
		}
		if (controlList.Contains("|GoogleAiCredentialCost|"))
		{        
            // GoogleAi costs are checked against the OpenAICredential counter, and AzureVision
            // against the AWSCredential counter.
            if (!GuardianCheck("OpenAICredential")) return false;
		}
		if (controlList.Contains("|AzureVisionCredentialCost|"))
		{
			if (!GuardianCheck("AWSCredential")) return false;      
		}
		// Check for Credit limit left
		List<string> modelNames = [];
		string secFile = "";
        if (controlList.Contains("|OpenAIOnline|"))
        {
            // if getting a list of Models is ok, then the credit has been validated 
            if (!ckOpenAI.GetModels(secFile, ref modelNames, ref errMsg))
            {
                ckConfig.TrackLog("ckConfig.GuardianAPICheckState", ckConfig.LogError,
                    "OpenAI is not responding: " + errMsg);
                return false;
            }    
        }

        return true;
    }

        public class GuardianRules()
        {
            public int Count;
            public int Limit;
        }
        /// <summary> Usage per day and cost (key yyyyMMdd_cost), lost on restart
        /// </summary>
        private static readonly Dictionary<string, GuardianRules> GuardianCost = new();

        /// <summary>
        /// Validar según especifica Dralanex.cfg
        /// </summary>
        /// <param name="costName"></param>
        /// <returns></returns>
        public static int GuardianCheckLimit(string costName)
        {
            // Keep for reverse compatibility
            if (costName == "AWSCredential")
                return oDralanexConfig.AmazonLimit;
            if (costName == "OpenAICredential")
                return oDralanexConfig.OpenAiLimit;

            // Rest of the credit call should be specified at config level
            if (ConfigGeneralSettingsGet($"{costName}_UseLimit", out int limit, defaultIfNotFound: 0))
                return limit;

            // Limit not configured → unlimited by default
            return 0;
        }

        /// <summary>
        /// Validate limit for the cost
        /// </summary>
        /// <param name="costname"></param>
        /// <returns></returns>
        public static bool GuardianCheck(string costname)
        {
            // This overload reads the dictionary without the lock used by the counting overload.
            var index = DateTime.Now.ToString("yyyyMMdd_") + costname;
            if (GuardianCost.ContainsKey(index) && GuardianCost[index].Limit > 0 && GuardianCost[index].Count >= GuardianCost[index].Limit)
            {
                ckConfig.TrackLog("ckConfig.GuardianAPICheckState", ckConfig.LogError, "Limit reached for " + costname + "\\" + GuardianCost[index].Count.ToString());
                return false;
            }
            return true;
        }

        /// <summary>
        /// Verify limit and add usage to number of uses
        /// </summary>
        /// <param name="costName"></param>
        /// <param name="costUnit"></param>
        /// <returns></returns>
        public static bool GuardianCheck(string costName, int costUnit)
        {
            try
            {
                lock (GuardianCost)
                {
                    // The key includes the local date, so counts restart at midnight; for example
                    // 20240105_AWSCredential and 20240106_AWSCredential are separate entries.
                    var index = DateTime.Now.ToString("yyyyMMdd_") + costName;
                    if (GuardianCost.ContainsKey(index))
                    {
                        // The limit is read again on every call, so a config change applies within
                        // the same day.
                        GuardianCost[index].Limit = GuardianCheckLimit(costName);
                        if (GuardianCost[index].Limit > 0 && GuardianCost[index].Count >= GuardianCost[index].Limit)
                        {
                            ckConfig.TrackLog("ckConfig.GuardianCheck", 3, "Limit reached for " + costName + " " + GuardianCost[index].Count.ToString());
                            return false;
                        }
                        // The unit that reaches the limit is still counted; only the next call is
                        // refused, so the count can end above the limit.
                        GuardianCost[index].Count = GuardianCost[index].Count + costUnit;
                    }

                    // First use today: read the limit from config
                    else if (oDralanexConfig != null)
                    {
                        GuardianCost.TryAdd(index, new GuardianRules()
                        {
                            Count = costUnit,
                            Limit = GuardianCheckLimit(costName)
                        });
                    }
                    return true;
                }
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, ckConfig.LogError);
                return false;
            }
        }

        /// <summary>
        /// Flush usage for guardian, to call under a transaction (Service or Orchestrator)
        /// </summary>
        /// <returns></returns>
        public static bool GuardianPurge()
        {
            try
            {
                lock (GuardianCost)
                {
                    var removeUsage = new List<string>();
                    foreach (var Dictionary in GuardianCost)
                    {
                        // Only entries from earlier days are logged and removed; today's counters
                        // are kept.
                        if (!Dictionary.Key.StartsWith(DateTime.Now.ToString("yyyyMMdd_")))
                        {
                            ckConfig.TrackLog("ckConfig.GuardianChk", 3, "Daily Consumption of " + Dictionary.Key + " " + Convert.ToString(Dictionary.Value.Count) + " " + Convert.ToString(Dictionary.Value.Limit));
                            removeUsage.Add(Dictionary.Key);
                        }
                    }
                    foreach (var Dictionary in removeUsage)
                        GuardianCost.Remove(Dictionary);


                    return true;
                }
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, ckConfig.LogError);
                return false;
            }
        }

        public static string GuardCheckGetUsage()
        {
            string strReport = "";
            foreach (var Dictionary in GuardianCost)
            {
                if (Dictionary.Value.Limit>0)
                    strReport += Dictionary.Key + ": " + Dictionary.Value.Count.ToString() + "/" + Dictionary.Value.Limit.ToString() + Environment.NewLine;
            }
            return strReport.Trim();
        }

        #endregion

        #region Cache Control


        public static bool ExtractionCacheSet(string cacheType,   
                                              string text, 
                                              List<alreTra.ExtractionResult> oResultList)
        {
            try
            {
                if (!CheckCacheEnabled(cacheType, out int cacheMaxAgeHrs, out string tempCacheFolder))
                {
                    return false;
                }
                // The response is stored under a hash of the text, and the request text is stored
                // beside it so the reader can confirm the hash did not collide.
                var id = Security.StringMurmur.GenerateHash(text);
                File.WriteAllText(Path.Combine(tempCacheFolder, id + ".response"), JsonConvert.SerializeObject(oResultList), Encoding.UTF8);
                File.WriteAllText(Path.Combine(tempCacheFolder, id + ".request"), text, Encoding.UTF8);
                return true;
            }
            catch (Exception ex)
            {
                TrackEx(ex, ckConfig.LogError);
                return false;
            }

            }
        public static bool ExtractionCacheGet(string cacheType, 
                                string text,ref List<alreTra.ExtractionResult> oResultList)
        {
            string errMsg = "";
            string tempCacheFolder = "";
            try
            {
                int cacheMaxAgeHrs = 0;
                if (!CheckCacheEnabled(cacheType, out cacheMaxAgeHrs, out tempCacheFolder))
                {
                    return false;
                }
                var id = Security.StringMurmur.GenerateHash(text);
                if (File.Exists(Path.Combine(tempCacheFolder, id + ".response"))
                    && File.ReadAllText(Path.Combine(tempCacheFolder, id + ".request")) == text)
                {
                    oResultList = [];
                    object oObject = oResultList;
                    // The file cache is bypassed so a just-written response is never served stale
                    // from memory; the age in hours is not checked here.
                    if  ( ConfigFileSerializationGet (Path.Combine(tempCacheFolder, id + ".response"),
                                                                "JSON", ref oObject,ref errMsg
                                                                ,false /*useCache*/) )
                    {
                        oResultList = (List<alreTra.ExtractionResult>)oObject;
                        return true;
                    }
                    return false;
                }
                return false;
            }
            catch (Exception ex)
            {
                TrackEx(ex, ckConfig.LogError);
                return false;
            }
        }



        public static bool CheckCacheEnabled(string cacheType, out int HoursCache, out string tempCacheFolder)
        {
            HoursCache = 0;
            tempCacheFolder = "";

            switch (cacheType.ToUpper())
            {
                // OpenAI and Amazon read their dedicated fields; any other type reads
                // "<type>_CacheHrs" from the settings string.
                case "OPENAI":   // Backward compatibility
                    if (oDralanexConfig.OpenAiCache <= 0) break;
                    HoursCache =  oDralanexConfig.OpenAiCache;
                    break;

                case "AMAZON":
                    if (oDralanexConfig.AmazonCache <= 0) break;
                    HoursCache = oDralanexConfig.AmazonCache;
                    break;

                default:    // upgrading to general config params
                    ConfigGeneralSettingsGet(cacheType + "_CacheHrs", out HoursCache, 0);
                    break;
            }
            // If the configuration has specified a cache property and its value is larger than 0 then ...
            if (HoursCache > 0)
            {
                tempCacheFolder = RootPathGet() + "TempCache";
                if (!Directory.Exists(tempCacheFolder))
                {
                    Directory.CreateDirectory(tempCacheFolder);
                }
                // If cache directory does not exists, create it
                tempCacheFolder = Path.Combine( tempCacheFolder, cacheType);
                if (!Directory.Exists(tempCacheFolder))
                {
                    Directory.CreateDirectory(tempCacheFolder);
                }
                return true;
            }
            return false;
        }

		#endregion

		#region Console and Shell Execution

		public static bool ShellShowExternalURL(string sURL)
        {
            try
            {
                System.Diagnostics.Process proc = new System.Diagnostics.Process();
                proc.StartInfo.UseShellExecute = true;
                proc.StartInfo.FileName = sURL;
                proc.Start();
                return true;
            }
            catch (Exception ex)
            {
                TrackEx(ex, ckConfig.LogError);
            return false;
            }
        }
        
        /// <summary>
        /// Executes a process with redirected STDOUT/STDERR, timeout, safe kill, and retry support.
        /// </summary>
        public static bool ShellSafeExecute(int noRetries, string exePath,
                                            string arguments, int timeOutSeconds,
                                            string directoryTimeOut, out string errMsg)
        {
            errMsg = string.Empty;

            // An empty exe path means java, located via JavaHomeCheck.
            if (string.IsNullOrWhiteSpace(exePath) &&
                    !JavaHomeCheck(ref exePath, false, ref errMsg))
            {
                return false;
            }

            // The wait is at least 1 second, and at least one attempt is made even when noRetries
            // is 0.
            int timeoutMs   = Math.Max(1000, timeOutSeconds * 1000);
            int attempt     = 0;
            int maxAttempts = Math.Max(1, noRetries);

            while (attempt < maxAttempts)
            {
                attempt++;

                var startInfo = new ProcessStartInfo
                {
                    FileName = exePath,
                    Arguments = arguments ?? string.Empty,
                    UseShellExecute = false,
                    CreateNoWindow = true,
                    WindowStyle = ProcessWindowStyle.Hidden,
                    WorkingDirectory = RootPathGet(),
                    RedirectStandardError = true,
                    RedirectStandardOutput = true,
                    // Force UTF-8 to preserve Unicode characters from the PDF (é, ñ, Ω, módulo, etc.)
                    StandardErrorEncoding = System.Text.Encoding.UTF8,
                    StandardOutputEncoding = System.Text.Encoding.UTF8
                };

                using var process = new Process { StartInfo = startInfo };

                try
                {
                    if (!process.Start())
                    {
                        errMsg = "Failed to start java process. Arguments: " + arguments;
                        TrackLog("ShellExec", ckConfig.LogError, errMsg);

                        if (attempt == maxAttempts)
                            return false;

                        // The back-off grows linearly: 200 ms after the first attempt, 400 ms
                        // after the second, and so on.
                        System.Threading.Thread.Sleep(200 * attempt);
                        continue;
                    }

                    // Drain both redirected streams while waiting so the child never blocks on a full pipe
                    Task<string> stdOutTask = process.StandardOutput.ReadToEndAsync();
                    Task<string> stdErrTask = process.StandardError.ReadToEndAsync();

                    bool exited;

                    // ---- Primary wait mechanism
                    if (string.IsNullOrEmpty(directoryTimeOut))
                    {
                        // This is the MOST stable wait method
                        exited = process.WaitForExit(timeoutMs);
                    }
                    else
                    {
                        // Extended timeout logic based on directory activity
                        exited = TimeOutDirectoryUpdate(process, directoryTimeOut, timeOutSeconds, ref errMsg);
                    }

                    // Si nos pasamos del tiempo limite aqui se mata el proceso 
                    if (!exited)
                    {
                        try
                        {
                            if (!process.HasExited)
                                process.Kill();
                        }
                        catch
                        {
                            /* ignore kill issues */
                        }

                        //Add out put and error to msg

                        string strStandardOutput = ReadTaskNoThrow(stdErrTask, timeoutMs);
                        string strStandardError = ReadTaskNoThrow(stdOutTask, timeoutMs);

                        errMsg = $"TextLayerGet timeout ({timeOutSeconds}s) on attempt {attempt}. {arguments}" +
                                    AppendStreamDiagnostics(" StandardError: ", strStandardOutput) +
                                    AppendStreamDiagnostics(" StandardOutput: ", strStandardError);
                        TrackLog("ShellExec", ckConfig.LogWarn, errMsg);

                        if (attempt == maxAttempts)
                            return false;

                        System.Threading.Thread.Sleep(200 * attempt);
                        continue;
                    }
                    if (process.ExitCode == 0)
                        return true;

                    // If nonzero exit code, log the output
                    string standardError = ReadTaskNoThrow(stdErrTask, timeoutMs);
                    string standardOutput = ReadTaskNoThrow(stdOutTask, timeoutMs);

                    errMsg = $"Process exited with code {process.ExitCode}. Args: {arguments}" +
                             AppendStreamDiagnostics(" STDERR: ", standardError) +
                             AppendStreamDiagnostics(" STDOUT: ", standardOutput);

                    TrackLog("ShellExec", ckConfig.LogWarn, errMsg);

                    if (attempt == maxAttempts)
                        return false;

                    System.Threading.Thread.Sleep(200 * attempt);
                }
                catch (Exception ex)
                {
                    errMsg = $"ShellSafeExecute exception on attempt {attempt}: {ex.Message}";
                    TrackEx(ex, ckConfig.LogError, errMsg);

                    if (attempt == maxAttempts)
                        return false;

                    System.Threading.Thread.Sleep(200 * attempt);
                }
            }

            return false;
        }

        #endregion

        // Collects the result of an asynchronous stream read without throwing or waiting forever
        private static string ReadTaskNoThrow(Task<string> readTask, int waitMs)
        {
            try
            {
                return readTask.Wait(waitMs) ? readTask.Result : string.Empty;
            }
            catch
            {
                return string.Empty; // Never break the pipeline due to a read failure
            }
        }

        private static string AppendStreamDiagnostics(string label, string value)
        {
            if (string.IsNullOrWhiteSpace(value)) return string.Empty;
            return  $"{label}{value}";
        }

            
    #region string, float conversions


    /// <summary> Paramaters sparated by comma could be enclosed on prefix by"++"
    /// 
    /// </summary>
    public static List<string> ExtractParms(string input, 
                                            string separator = ",", 
                                            string plainStartMarker = "",       
                                            string plainEndMarker = "")
    {
        List<string> parms = [];
            if (string.IsNullOrEmpty(input))
                return parms;

            var current = new StringBuilder();

            // If only start is set, then start and end are the same (symmetric)
            if (!string.IsNullOrEmpty(plainStartMarker) && string.IsNullOrEmpty(plainEndMarker))
            {
                plainEndMarker = plainStartMarker;
            }

            for (int i = 0; i < input.Length; i++)
            {
                // Detecta un bloque "plano"
                if (!string.IsNullOrEmpty(plainStartMarker)
                    && !string.IsNullOrEmpty(plainEndMarker)
                    && input.AsSpan(i).StartsWith(plainStartMarker, StringComparison.Ordinal))
                {
                    int contentStart = i + plainStartMarker.Length;
                    int end = input.IndexOf(plainEndMarker, contentStart, StringComparison.Ordinal);

                    if (end == -1)
                    {
                        // Si no se cierra, se toma hasta el final
                        parms.Add(current.ToString() + input[contentStart..]);
                        return parms;
                    }

                    // Extrae contenido como parámetro puro
                    string content = input[contentStart..end];
                    current.Append(content);

                    // Salta hasta después del cierre
                    i = end + plainEndMarker.Length - 1;
                    continue;
                }

                // Comportamiento tradicional con coma
                char c = input[i];

                // Only the first character of the separator is used.
                if (c == separator[0])
                {
                    parms.Add(current.ToString());
                    current.Clear();
                    continue;
                }

                current.Append(c);
            }

            parms.Add(current.ToString());
            return parms;
        }

        public static string EscapeRegexSpecialCharacters(string pattern)
        {
            string[] specialChars = { "\\", ".", "*", "+", "?", "|", "(", ")", "[", "]", "{", "}", "^", "$" };
            foreach (string specialChar in specialChars)
            {
                // The backslash is escaped first; if it came later it would double the backslashes
                // added for the other characters.
                pattern = pattern.Replace(specialChar, "\\" + specialChar);
            }            
            return pattern;
        }

        /// <summary>Keep only characters 0-255 so stored / exported strings stay free of Unicode-collapse artifacts.</summary>
        public static string EscapeNoAsciiCharcters(string text)
        {
            // Every character above U+00FF is removed, not replaced, so "a→b" becomes "ab".
            return Regex.Replace(
                text,
                @"[^\u0000-\u00FF]+",   // remove characters above U+00FF
                string.Empty,
                RegexOptions.None,
                TimeSpan.FromSeconds(5)   // TIMEOUT aquí
            );
        }   

        public static string DecimalForceConversion(string text2Convert)
        {

            string sep = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;

            // Both '.' and ',' become the culture's separator, so "1,234.5" turns into two
            // separators and will not parse.
            text2Convert = text2Convert.Replace(".", sep)
                                       .Replace(",", sep);
            return text2Convert;       
        }

        /// <summary> Sums the size of all files in MB; fails if any file is missing.</summary>
        public static bool FileListSize(List<string> filePath, out int totalSizeMB, ref string errMsg)
        {
            totalSizeMB = 0;
            try
            {
                long totalBytes = 0;
                foreach (string file in filePath)
                {
                    if (!File.Exists(file))
                    {
                        errMsg = "File not found: " + file;
                        return false;
                    }
                    totalBytes += new FileInfo(file).Length;
                }
                // Sizes are truncated to whole megabytes, so files totalling 1.9 MB report 1.
                totalSizeMB = (int)(totalBytes / 1048576);
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                TrackEx(ex, ckConfig.LogError);
                return false;
            }
        }

        /// <summary> Converts a file size to int, clamping negatives to 0 and oversize values to int.MaxValue.</summary>
        public static int ClampFileSizeToInt(long bytes, string pathForLog)
        {
            if (bytes < 0) return 0;
            if (bytes > int.MaxValue)
            {
                try
                {
                    // Logged at level 2, so it is written only when the configured level is 2 or
                    // higher; the default of 3 includes it.
                    TrackLog("ckBatch", 2, $"PageSize overflow: file {pathForLog} is {bytes} bytes, " +
                                           $"clamped to int.MaxValue ({int.MaxValue}). " +
                                           $"Consider widening ThDocumentPage.PageSize to long.");
                }
                catch { /* logging not available */ }
                return int.MaxValue;
            }
            return (int)bytes;
        }

        #endregion

        #region User Interface

        /// <summary> Prompt dialog box, similar to Javascript prompt() method
        /// </summary>
        public static string UiShowPrompt(string prompt, string title, out bool canceled)
        {
            canceled = false;
            try
            {
            if (runningAsService)
            {
                TrackLog("ckConfig", ckConfig.LogError, "UiShowPrompt blocked runningAsService "+ prompt );
                canceled = true;     
                return "";
            }
                using (Form form = new Form())
                {
                    Label label     = new Label();
                    TextBox textBox = new TextBox();
                    Button buttonOk = new Button();
                    Button buttonCancel = new Button();

                    form.Text = title;
                    label.Text = prompt;
                    textBox.Text = string.Empty;
                    buttonOk.Text = "OK";
                    buttonCancel.Text = "Cancel";
                    buttonOk.DialogResult = DialogResult.OK;
                    buttonCancel.DialogResult = DialogResult.Cancel;

                    label.SetBounds(9, 20, 372, 13);
                    textBox.SetBounds(12, 36, 372, 20);
                    buttonOk.SetBounds(228, 72, 75, 23);
                    buttonCancel.SetBounds(309, 72, 75, 23);

                    label.AutoSize = true;
                    textBox.Anchor = textBox.Anchor | AnchorStyles.Right;
                    buttonOk.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
                    buttonCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;

                    form.ClientSize = new System.Drawing.Size(396, 107);
                    form.Controls.AddRange(new Control[] { label, textBox, buttonOk, buttonCancel });
                    // The width grows with a long prompt label, but never below 300 pixels.
                    form.ClientSize = new System.Drawing.Size(Math.Max(300, label.Right + 10), form.ClientSize.Height);
                    form.FormBorderStyle = FormBorderStyle.FixedDialog;
                    form.StartPosition = FormStartPosition.CenterScreen;
                    form.MinimizeBox = false;
                    form.MaximizeBox = false;
                    form.AcceptButton = buttonOk;
                    form.CancelButton = buttonCancel;

                    DialogResult dialogResult = form.ShowDialog();
                    canceled = dialogResult == DialogResult.Cancel;
                    return textBox.Text;
                }
            }

            catch (Exception ex) 
            { 
                TrackEx(ex, ckConfig.LogError);
                canceled = true;
                return "";
            }
        }


        /// <summary>  Show Message box if we are not in service mode.
        /// 
        /// </summary>
        public static DialogResult UiShowMsg(string msg,
                                            MessageBoxButtons button = MessageBoxButtons.OK,
                                            string title = "Dralanex Software",
                                            int logLvl = 0)
        {
            return UiShowMsg((Form)null, "ckUiShowMsg", msg, button, title, logLvl);
        }

        /// <summary>  Show Message box if we are not in service mode.
        /// 
        /// </summary>
        public static DialogResult UiShowMsg(Form ownerForm,
                                            string component,
                                            string msg,
                                            MessageBoxButtons button = MessageBoxButtons.OK,
                                            string title = "Dralanex Software",
                                            int logLvl = 0)
        {
            try
            {
                if (runningAsService) 
                { 
                    TrackLog(component, logLvl, "MessageUi blocked runningAsService " + msg);
                    // In service mode no dialog is shown and OK is returned, so callers that
                    // branch on Yes/No take the OK path.
                    return DialogResult.OK; // Not hanging the service
                }
                // With the default logLvl of 0 the message is not logged when the box is shown.
                if (logLvl > 0) TrackLog(component, logLvl, msg);
                return MessageBox.Show(ownerForm, msg,
                                        title,
                                        button,
                                        MessageBoxIcon.Warning);
            }
            catch (Exception ex) 
            { 
                TrackEx(ex, ckConfig.LogError);
                // If showing the box failed once, it is tried again with only an OK button.
                if (!runningAsService) 
                {
                    return MessageBox.Show(ownerForm, msg, title, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                else
                {
                    return DialogResult.OK; // Not hanging the service
                }
            }
        }

        #endregion
    }//ckConfigs
}
