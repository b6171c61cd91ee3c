using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Text.Json;
using Functions.Scanning;
using Functions;

namespace ScanWorker
{
    internal static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);

            Application.ThreadException += (_, e) =>
                ScanLog.FatalError("UI_THREAD_EXCEPTION", e.Exception);

            AppDomain.CurrentDomain.UnhandledException += (_, e) =>
                ScanLog.FatalError("UNHANDLED_EXCEPTION", e.ExceptionObject as Exception);

            var (options, validationErrors) = ScanOptions.Parse(args);

            // Ensure output dir first so even arg errors produce scan_result.json.
            try { Directory.CreateDirectory(options.OutputDirectory); }
            catch (Exception ex) { Console.Error.WriteLine("Could not create output dir: " + ex.Message); }

            ScanLog.Start(options);

            if (validationErrors.Count > 0)
            {
                foreach (string ve in validationErrors)
                    ScanLog.AddError("INVALID_ARGUMENT", ve);

                ScanLog.Fail("INVALID_ARGUMENT",
                                 "Argument validation failed: " + string.Join("; ", validationErrors));
                return ScanLog.ExitCode;
            }

            try
            {
                using var form = new ScanForm(options);
                Application.Run(form);
                return ScanLog.ExitCode;
            }
            catch (Exception ex)
            {
                ScanLog.FatalError("MAIN_EXCEPTION", ex);
                return 2;
            }
        }
    }

    internal sealed class ScanForm : Form
    {
        private readonly ScanOptions _options;

        private ckNTwain4Session _session;
        private int _pageNo = 0;
        private bool _closedRaised = false;
        private bool _stopRequested = false;
        private bool _shutdownDone = false;
        private readonly System.Windows.Forms.Timer _timeoutTimer = new();
        private System.Threading.Timer _cancelWatchTimer;
        private int _cancelCheckInFlight = 0;

        public ScanForm(ScanOptions options)
        {
            _options = options;
            ShowInTaskbar = false;
            WindowState = FormWindowState.Minimized;
            Opacity = 0;
            Width = 1;
            Height = 1;

            _timeoutTimer.Interval = 1000;
            _timeoutTimer.Tick += delegate { CheckTimeout(); };
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            BeginInvoke(new Action(StartScanning));
        }

        private void StartScanning()
        {
            try
            {
                ScanLog.AppendLog("STARTING");
                ScanLog.AppendLog($"Cancel file watch path: '{_options.CancelRequestedFile}'");

                _session = new ckNTwain4Session();

                _session.TwainPageScanned += Session_TwainPageScanned;
                _session.TwainScannerClosed += Session_TwainScannerClosed;

                string error = "";

                if (!_session.ScanStart(
                        Handle,
                        _options.SourceNameShowSelect,
                        _options.SourceName,     // string.Empty if not provided
                        _options.ShowUI,
                        _options.UseCustomCap,
                        _options.TransferMode,
                        _options.CompressionMode,
                        _options.PixelType,
                        ref error,
                        null,
                        _options.PagesToScan,
                        SynchronizationContext.Current,
                        _options.UseInternalMessagePump))
                {
                    throw new Exception(error);
                }

                _timeoutTimer.Start();

                _cancelWatchTimer = new System.Threading.Timer(
                    CancelWatchTimer_Tick,
                    null,
                    dueTime: 500,
                    period: 500);

                ScanLog.PublishStatus("SCANNING");
            }
            catch (Exception ex)
            {
                ScanLog.FailWithException("START_SCAN_ERROR", ex);
                SafeShutdownSession();
                Close();
            }
        }

        private void CancelWatchTimer_Tick(object state)
        {
            // Prevent overlapping native file checks.
            if (Interlocked.Exchange(ref _cancelCheckInFlight, 1) == 1)
                return;

            try
            {
                if (_closedRaised || _stopRequested)
                    return;

                if (!CancelRequested())
                    return;

                ScanLog.Warn("Cancel file detected by watch timer: '" + _options.CancelRequestedFile + "'");

                // Marshal back to UI thread before TWAIN.
                try
                {
                    if (!IsDisposed && IsHandleCreated)
                    {
                        BeginInvoke((MethodInvoker)RequestStop);
                    }
                }
                catch (Exception ex)
                {
                    ScanLog.AddError("CANCEL_INVOKE_ERROR", ex.ToString());
                }
            }
            catch (Exception ex)
            {
                ScanLog.AddError("CANCEL_WATCH_ERROR", ex.ToString());
            }
            finally
            {
                Interlocked.Exchange(ref _cancelCheckInFlight, 0);
            }
        }

        private void Session_TwainScannerClosed()
        {
            if (_closedRaised)
                return;

            _closedRaised = true;

            if (ScanLog.HasErrors)
                ScanLog.FinishWithErrors(_pageNo);
            else
                ScanLog.Complete(_pageNo);

            SafeShutdownSession();

            try
            {
                if (!IsDisposed && !Disposing)
                    BeginInvoke((MethodInvoker)Close);
            }
            catch (Exception ex)
            {
                ScanLog.AddError("CLOSE_INVOKE_ERROR", ex.ToString());
            }
        }

        private void Session_TwainPageScanned(System.Drawing.Bitmap scannedImage, bool moreImagesScanned)
        {
            string errorAsString = "";

            try
            {
                if (CancelRequested())
                {
                    ScanLog.Warn("Cancel file detected on page event. Requesting stop.");
                    RequestStop();
                    return;
                }

                if (scannedImage == null)
                {
                    ScanLog.AddError("TRANSFER_EMPTY", "Transferred event had null data.");
                    return;
                }

                int nextPageNo = _pageNo + 1;
                string fileName = $"page_{nextPageNo:00000}.{_options.ImageFormat.ToLowerInvariant()}";
                string fullPath = Path.Combine(_options.OutputDirectory, fileName);

                if (!ckImageProcess.SaveEncodersFromBitmap(ref scannedImage, fullPath, 0, 0, "CompressionBest", 0, ref errorAsString))
                {
                    ScanLog.Fail($"Saving of page {fullPath} failed!", errorAsString);
                    RequestStop();
                    return;
                }

                _pageNo = nextPageNo;
                ScanLog.RecordPage(_pageNo, fullPath, scannedImage.Width, scannedImage.Height);
                ScanLog.AppendLog("PAGE_SAVED: " + fullPath);

                if (_options.PagesToScan > 0 && _pageNo >= _options.PagesToScan)
                {
                    ScanLog.Warn("Requested page limit reached.");
                    RequestStop();
                    return;
                }
            }
            catch (Exception ex)
            {
                ScanLog.AddError("PAGE_SAVE_ERROR", ex.ToString());
            }
            finally
            {
                scannedImage?.Dispose();
            }
        }

        private bool CancelRequested()
        {
            try
            {
                return !string.IsNullOrEmpty(_options.CancelRequestedFile)
                    && File.Exists(_options.CancelRequestedFile);
            }
            catch
            {
                return false;
            }
        }

        private void CheckCancel()
        {
            if (_closedRaised || _stopRequested)
                return;

            if (CancelRequested())
            {
                ScanLog.Warn("Cancel file detected by watch timer. Requesting graceful stop.");
                RequestStop();
            }
        }

        private void RequestStop()
        {
            if (_stopRequested)
                return;

            _stopRequested = true;

            try
            {
                _session?.RequestStopScanning(
                    maxLoops: 3000,
                    stopWaitMs: 10000
                );
                ScanLog.AppendLog("RequestStopScanning: returned");
            }
            catch (Exception ex)
            {
                ScanLog.AddError("REQUEST_STOP_ERROR", ex.ToString());
            }

            // The scan log is finalized when Session_TwainScannerClosed fires.
        }

        private void CheckTimeout()
        {
            if (_options.TimeoutSeconds <= 0)
                return;

            if ((DateTime.UtcNow - ScanLog.StartedUtc).TotalSeconds > _options.TimeoutSeconds)
            {
                ScanLog.Fail(
                    "TIMEOUT",
                    $"Timeout after {_options.TimeoutSeconds} seconds.");
                SafeShutdownSession();
                Close();
            }
        }

        private void SafeShutdownSession()
        {
            try
            {
                _timeoutTimer.Stop();
            }
            catch
            {
            }

            try
            {
                _cancelWatchTimer?.Dispose();
                _cancelWatchTimer = null;
            }
            catch
            {
            }

            try
            {
                if (_session != null)
                {
                    _session.TwainPageScanned -= Session_TwainPageScanned;
                    _session.TwainScannerClosed -= Session_TwainScannerClosed;

                    _session.CloseSessionSafe();
                    _session.Dispose();
                    _session = null;
                }
            }
            catch (Exception ex)
            {
                ScanLog.AddError("SAFE_SHUTDOWN_ERROR", ex.ToString());
            }
        }
    }

    internal sealed class ScanOptions
    {
        public string OutputDirectory { get; set; } =
            Path.Combine(Path.GetTempPath(), "DralanexScan");

        public string SourceName { get; set; } = "";
        public bool SourceNameShowSelect { get; set; } = true;

        public string ImageFormat { get; set; } = "tif";
        public bool ShowUI { get; set; } = true;
        public bool UseInternalMessagePump { get; set; } = true;

        public int PagesToScan { get; set; } = -1; //scan all pages in ADF-FEEDER
        public int TimeoutSeconds { get; set; } = 600;

        public string CancelRequestedFile { get; set; } = "";

        public bool UseCustomCap { get; set; } = false;
        public int TransferMode { get; set; } = 0;
        public int CompressionMode { get; set; } = 0;
        public int PixelType { get; set; } = 0;

        private static readonly int[] ValidTransferModes = { 0, 1, 2 };

        private static readonly int[] ValidCompressionModes = { 0, 1, 2, 3, 4, 5 };

        private static readonly int[] ValidPixelTypes = { 0, 1, 2 };

        public static (ScanOptions Options, List<string> Errors) Parse(string[] args)
        {
            var options = new ScanOptions();
            var errors = new List<string>();

            for (int i = 0; i < args.Length; i++)
            {
                var key = args[i].TrimStart('-', '/').ToLowerInvariant();

                if (i + 1 >= args.Length)
                {
                    errors.Add($"Argument '{args[i]}' is missing its value.");
                    break;
                }

                var value = args[i + 1];

                switch (key)
                {
                    case "out":
                    case "output":
                        options.OutputDirectory = value;
                        i++;
                        break;

                    case "source":
                        options.SourceName = value;
                        i++;
                        break;

                    case "sourceshowselect":
                        if (!bool.TryParse(value, out bool ssse))
                            errors.Add($"--sourceshowselect: invalid bool '{value}'.");
                        else
                            options.SourceNameShowSelect = ssse;
                        i++;
                        break;

                    case "format":
                        options.ImageFormat = string.IsNullOrWhiteSpace(value)
                            ? "tif"
                            : value.Trim().TrimStart('.');
                        i++;
                        break;

                    case "ui":
                        if (!bool.TryParse(value, out bool us))
                            errors.Add($"--ui: invalid bool '{value}'.");
                        else
                            options.ShowUI = us;
                        i++;
                        break;

                    case "pump":
                        if (!bool.TryParse(value, out bool up))
                            errors.Add($"--pump: invalid bool '{value}'.");
                        else
                            options.UseInternalMessagePump = up;
                        i++;
                        break;

                    case "pages":
                        if (!int.TryParse(value, out int pages))
                            errors.Add($"--pages: invalid int '{value}'.");
                        else
                            options.PagesToScan = pages;
                        i++;
                        break;

                    case "timeout":
                        if (!int.TryParse(value, out int sec) || sec < 0)
                            errors.Add($"--timeout: invalid int '{value}'.");
                        else
                            options.TimeoutSeconds = sec;
                        i++;
                        break;

                    case "cancel-file":
                        options.CancelRequestedFile = value;
                        i++;
                        break;

                    case "use-custom-cap":
                        if (!bool.TryParse(value, out bool ucc))
                            errors.Add($"--use-custom-cap: invalid bool '{value}'.");
                        else
                            options.UseCustomCap = ucc;
                        i++;
                        break;

                    case "transfer-mode":
                        if (!int.TryParse(value, out int tm))
                            errors.Add($"--transfer-mode: invalid int '{value}'.");
                        else if (Array.IndexOf(ValidTransferModes, tm) < 0)
                            errors.Add($"--transfer-mode: '{tm}' is not valid. Allowed: {string.Join(",", ValidTransferModes)}.");
                        else
                            options.TransferMode = tm;
                        i++;
                        break;

                    case "compression":
                        if (!int.TryParse(value, out int cm))
                            errors.Add($"--compression: invalid int '{value}'.");
                        else if (Array.IndexOf(ValidCompressionModes, cm) < 0)
                            errors.Add($"--compression: '{cm}' is not valid. Allowed: {string.Join(",", ValidCompressionModes)}.");
                        else
                            options.CompressionMode = cm;
                        i++;
                        break;

                    case "pixel-type":
                        if (!int.TryParse(value, out int pt))
                            errors.Add($"--pixel-type: invalid int '{value}'.");
                        else if (Array.IndexOf(ValidPixelTypes, pt) < 0)
                            errors.Add($"--pixel-type: '{pt}' is not valid. Allowed: {string.Join(",", ValidPixelTypes)}.");
                        else
                            options.PixelType = pt;
                        i++;
                        break;

                    default:
                        errors.Add($"Unknown argument: '{args[i]}'.");
                        i++;
                        break;
                }
            }

            if (string.IsNullOrWhiteSpace(options.OutputDirectory))
                errors.Add("--out is required.");

            if (string.IsNullOrWhiteSpace(options.CancelRequestedFile)
                && !string.IsNullOrWhiteSpace(options.OutputDirectory))
            {
                options.CancelRequestedFile = Path.Combine(options.OutputDirectory, "cancel.req");
            }

            return (options, errors);
        }
    }

    internal static class ScanLog
    {
        private static readonly object Sync = new();
        private static readonly List<object> Pages = new();
        private static readonly List<object> Errors = new();
        private static readonly List<string> Logs = new();

        private const int MaxInMemoryLogs = 500;
        private const int LogTailCount = 200;

        private static ScanOptions Options;

        public static int ExitCode { get; private set; } = 0;
        public static DateTime StartedUtc { get; private set; }

        public static bool HasErrors
        {
            get { lock (Sync) return Errors.Count > 0; }
        }

        public static void Start(ScanOptions options)
        {
            Options = options;
            StartedUtc = DateTime.UtcNow;
            Write("STARTING");
        }

        public static void PublishStatus(string status) => Write(status);

        public static void RecordPage(int pageNo, string path, int width, int height)
        {
            lock (Sync)
            {
                Pages.Add(new
                {
                    number = pageNo,
                    path,
                    width,
                    height,
                    createdUtc = DateTime.UtcNow
                });
            }

            Write("SCANNING");
        }

        public static void Complete(int pages)
        {
            // No error events captured during the session. Finalize.
            ExitCode = 0;
            AppendLog($"COMPLETED pages={pages}");
            Write("COMPLETED");
        }

        public static void FinishWithErrors(int pages)
        {
            // Worker had some errors but still finished the session.
            // Pick exit code 2 to mark "finished with errors".
            if (ExitCode == 0) ExitCode = 2;
            AppendLog($"FINALIZED_WITH_ERRORS pages={pages} exitCode={ExitCode}");
            Write(ExitCode == 3 ? "FATAL" : "FAILED");
        }

        public static void FailWithException(string code, Exception ex)
        {
            Fail(code, ex.ToString());
        }

        public static void Fail(string code, string message)
        {
            if (ExitCode == 0) ExitCode = 2;
            AddError(code, message);
            Write("FAILED");
        }

        public static void FatalError(string code, Exception ex)
        {
            ExitCode = 3;
            AddError(code, ex?.ToString() ?? "Unknown fatal error.");
            Write("FATAL");
        }

        public static void AddError(string code, string message)
        {
            lock (Sync)
            {
                Errors.Add(new
                {
                    code,
                    message,
                    createdUtc = DateTime.UtcNow
                });
            }

            AppendLog("ERROR " + code + ": " + message);
        }

        public static void Warn(string message) => AppendLog("WARN " + message);

        public static void AppendLog(string message)
        {
            string line = DateTime.UtcNow.ToString("O") + " " + message;

            lock (Sync)
            {
                Logs.Add(line);

                if (Logs.Count > MaxInMemoryLogs)
                    Logs.RemoveRange(0, Logs.Count - MaxInMemoryLogs);
            }

            try
            {
                if (Options != null)
                {
                    File.AppendAllText(
                        Path.Combine(Options.OutputDirectory, "worker.log"),
                        line + Environment.NewLine);
                }
            }
            catch
            {
            }
        }

        private static void Write(string status)
        {
            try
            {
                if (Options == null)
                    return;

                object[] pages;
                object[] errors;
                string[] logs;

                lock (Sync)
                {
                    pages = Pages.ToArray();
                    errors = Errors.ToArray();

                    int skip = Math.Max(0, Logs.Count - LogTailCount);
                    logs = Logs.Skip(skip).ToArray();
                }

                var result = new
                {
                    status,
                    startedUtc = StartedUtc,
                    updatedUtc = DateTime.UtcNow,
                    exitCode = ExitCode,
                    outputDirectory = Options.OutputDirectory,
                    pages,
                    errors,
                    logs
                };

                string json = JsonSerializer.Serialize(
                    result,
                    new JsonSerializerOptions
                    {
                        WriteIndented = true
                    });

                string finalPath = Path.Combine(
                    Options.OutputDirectory,
                    "scan_result.json");

                string tempPath = finalPath + ".tmp";

                File.WriteAllText(tempPath, json);

                if (File.Exists(finalPath))
                    File.Move(tempPath, finalPath, overwrite: true);
                else
                    File.Move(tempPath, finalPath);
            }
            catch
            {
            }
        }
    }

    [System.Runtime.CompilerServices.CompilerGenerated]
    [System.CodeDom.Compiler.GeneratedCode(
        "Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator",
        "18.5.0.0")]
    internal sealed partial class AppSettings : global::System.Configuration.ApplicationSettingsBase
    {
        private static AppSettings defaultInstance =
            ((AppSettings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new AppSettings())));

        public static AppSettings Default => defaultInstance;
    }

    internal sealed class Fnv1aHash
    {
        internal static uint ComputeHash(string s)
        {
            uint num = 0u;
            if (s != null)
            {
                num = 2166136261u;
                for (int i = 0; i < s.Length; i++)
                {
                    num = (s[i] ^ num) * 16777619u;
                }
            }
            return num;
        }
    }
}
