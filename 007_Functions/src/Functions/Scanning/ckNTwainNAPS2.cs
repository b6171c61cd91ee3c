/*
 * Runs TWAIN scanning through NAPS2 on a background task and hands each scanned page to
 * subscribers as a GDI Bitmap. ScanStart builds a fresh scanning context and controller under a
 * lock, then starts ScanWorkerAsync, which finds TWAIN devices, picks one by name, and streams
 * pages to TwainPageScanned. When the worker returns or throws, its finally block sets the
 * completion event and raises TwainScannerClosed. RequestStopScanning cancels the shared token and
 * waits on that event, while CloseSessionSafe and Dispose tear down the session only when no scan
 * task is running. ScannersGetList lists device names separately, on its own STA thread with its
 * own short-lived context.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Runtime.ExceptionServices;

using NAPS2.Scan;
using NAPS2.Scan.Exceptions;
using NAPS2.Images.Gdi;

namespace Functions.Scanning
{
    public class ckNTwainNAPS2 : IDisposable
    {
        /// <summary>
        /// Set once under _disposeLock, so a second Dispose call returns before repeating any
        /// cleanup.
        /// </summary>
        private bool _disposed;

        private readonly object _disposeLock = new object();
        /// <summary>
        /// Serializes ScanStart and CloseSessionSafe, so a session is never rebuilt while another
        /// call is tearing it down.
        /// </summary>
        private readonly object _sessionLock = new object();
        /// <summary>
        /// Reset by ScanStart and set in the worker's finally block; RequestStopScanning waits on
        /// it. It starts unset, so a stop request made before any scan has run waits out its whole
        /// timeout and returns false.
        /// </summary>
        private readonly ManualResetEventSlim _scanCompleted = new ManualResetEventSlim(false);

        /// <summary>
        /// These three fields, with _scanTask, make up the current session: ScanStart creates them
        /// together and CloseSessionInternal drops them together.
        /// </summary>
        private ScanningContext _scanContext;
        private ScanController _controller;
        private CancellationTokenSource _cancelSource;

        /// <summary>
        /// Read at the moment each page is handed out and passed along unchanged, so changing it
        /// mid-scan affects only later pages.
        /// </summary>
        public bool bIsDualStream;

        private volatile int _lastPageReceivedTick;

        private Task _scanTask;

        /// <summary>
        /// A handler that returns normally takes ownership of the bitmap and must dispose it; if
        /// the handler throws, the worker disposes the bitmap itself.
        /// </summary>
        public delegate void TwainPageScannedHandler(Bitmap bitmapPage, bool bIsDualStream);
        public event TwainPageScannedHandler TwainPageScanned;

        /// <summary>
        /// Raised on the worker thread after every worker run, including runs that found no device
        /// or were cancelled.
        /// </summary>
        public delegate void TwainScannerClosedHandler();
        public event TwainScannerClosedHandler TwainScannerClosed;

        /// <summary>
        /// Applied only when both values are above zero, so X=300 with Y=0 leaves the scanner's own
        /// resolution in place; only the DPI metadata changes, not the pixel size.
        /// </summary>
        public int PostScan_SetResolutionX { get; set; }
        public int PostScan_SetResolutionY { get; set; }

        /// <summary>
        /// The task from Task.Run over an async lambda completes only when ScanWorkerAsync
        /// finishes, so this stays true until the worker's finally block has run.
        /// </summary>
        private bool IsScanning
        {
            get
            {
                return _scanTask != null && !_scanTask.IsCompleted;
            }
        }

        /// <summary>
        /// Returns true once the worker task is launched, not when scanning succeeds; device and
        /// page errors inside the worker only surface through TwainScannerClosed.
        /// </summary>
        public bool ScanStart(
            IntPtr windowHandle,
            bool showSourceSelector,
            string sourceName,
            bool showGUI,
            bool bUseCustomCapabilities,
            int iTransferMode,
            int iCompression,
            int iPixelType,
            ref string errMsg,
            Dictionary<string, string> capabilities = null,
            int iPagesToScan = -1
        )
        {
            try
            {
                ckDebugLog_Debug(
                    $"NAPS2.ScanStart.Config: " +
                    $"Source={sourceName} | " +
                    $"ShowSelector={showSourceSelector} | " +
                    $"ShowGUI={showGUI} | " +
                    $"Pages={iPagesToScan}",
                    5
                );

                lock (_sessionLock)
                {
                    // Only one scan may run at a time; a second call during a scan is refused
                    // without touching the running session.
                    if (IsScanning)
                    {
                        errMsg = "NAPS2.ScanStart: scan already active";
                        ckDebugLog_Debug(errMsg, 1);
                        return false;
                    }

                    // Reset before the new task starts, so a stop request for this run cannot be
                    // released by the previous run's signal.
                    _scanCompleted.Reset();
                    _lastPageReceivedTick = Environment.TickCount;

                    // Disposes the previous session's token source and context; this does its work
                    // here because IsScanning was just found false.
                    CloseSessionInternal();

                    _cancelSource = new CancellationTokenSource();

                    _scanContext = new ScanningContext(
                        new NAPS2.Images.Gdi.GdiImageContext()
                    );

                    _scanContext.SetUpWin32Worker();

                    _controller = new ScanController(_scanContext);

                    _scanTask = Task.Run(async () =>
                    {
                        try
                        {
                            await ScanWorkerAsync(
                                windowHandle,
                                showSourceSelector,
                                sourceName,
                                showGUI,
                                iTransferMode,
                                iPixelType,
                                iPagesToScan,
                                _cancelSource.Token
                            );
                        }
                        catch (Exception ex)
                        {
                            ckDebugLog_Debug($"NAPS2.ScanTask.Fatal: {ex}", 1);
                        }
                    });
                }

                return true;
            }
            catch (Exception ex)
            {
                errMsg = "NAPS2.ScanStart: " + ex.Message;
                ckDebugLog_Debug(errMsg, 1);

                CloseSessionSafe();

                return false;
            }
        }

        private async Task ScanWorkerAsync(
            IntPtr windowHandle,
            bool showSourceSelector,
            string sourceName,
            bool showGUI,
            int iTransferMode,
            int iPixelType,
            int iPagesToScan,
            CancellationToken cancelToken
        )
        {
            try
            {
                // ---------------------------------------------------------
                // DEVICE DISCOVERY
                // NO WIA FALLBACK ANYWHERE
                // ---------------------------------------------------------

                var probeOptions = new ScanOptions
                {
                    Driver = Driver.Twain,

                    TwainOptions =
                    {
                        TransferMode = TwainTransferMode.Memory
                    }
                };

                // The probe options serve only to enumerate devices; the real scan uses a second
                // option set built around the chosen device.
                var devices =
                    await _controller.GetDeviceList(probeOptions);

                // Returning here still passes through the finally block, so callers get
                // TwainScannerClosed even when nothing was found.
                if (devices == null || devices.Count == 0)
                {
                    ckDebugLog_Debug(
                        "NAPS2.ScanWorker: no TWAIN scanners found",
                        1
                    );

                    return;
                }

                // ---------------------------------------------------------
                // DEVICE SELECTION
                // ---------------------------------------------------------

                ScanDevice selectedDevice;

                // Case-insensitive substring match, first hit in list order wins: "scan" would
                // match a device named "Office Scanner A". A device with a null name is treated as
                // empty and so never matches a non-blank sourceName.
                if (!string.IsNullOrWhiteSpace(sourceName))
                {
                    selectedDevice =
                        devices.FirstOrDefault(x =>
                            (x.Name ?? "")
                                .IndexOf(
                                    sourceName,
                                    StringComparison.OrdinalIgnoreCase
                                ) >= 0
                        );
                }
                else
                {
                    // With no name given, the first enumerated TWAIN device is used.
                    selectedDevice =
                        devices.FirstOrDefault();
                }

                if (selectedDevice == null)
                {
                    ckDebugLog_Debug(
                        $"NAPS2.ScanWorker: source not found: {sourceName}",
                        1
                    );

                    // TwainScannerClosed is raised once, by the finally block.
                    return;
                }

                ckDebugLog_Debug(
                    $"NAPS2.ScanWorker: selected source=" +
                    $"{selectedDevice.Name}",
                    5
                );

                // ---------------------------------------------------------
                // TWAIN OPTIONS
                // MEMORY TRANSFER
                // NO FILE TRANSFER
                // ---------------------------------------------------------

                var options = new ScanOptions
                {
                    Device =
                        selectedDevice,

                    Driver =
                        Driver.Twain,

                    UseNativeUI =
                        showGUI,

                    DialogParent =
                        windowHandle,

                    MaxQuality =
                        false,

                    TwainOptions =
                    {
                        TransferMode =
                            TwainTransferMode.Memory,

                        ShowProgress =
                            false
                    }
                };

                // ---------------------------------------------------------
                // EXECUTE SCAN
                // ---------------------------------------------------------

                int iPageCount = 0;

                // Pages arrive as an async stream; cancelling the token ends it with
                // OperationCanceledException, which the outer catch logs as a cancel rather than
                // an error.
                await foreach (var image in
                    _controller.Scan(
                        options,
                        cancelToken
                    )
                )
                {
                    iPageCount++;

                    _lastPageReceivedTick =
                        Environment.TickCount;

                    Bitmap bitmapPage = null;

                    // Becomes true only after the handler returns, which tells the finally block
                    // whether the bitmap still belongs to this loop.
                    bool bOwned = false;

                    try
                    {
                        // -------------------------------------------------
                        // RENDER GDI IMAGE
                        // -------------------------------------------------

                        using (var renderedBitmap =
                            ((GdiImageContext)_scanContext.ImageContext)
                                .RenderToBitmap(image)
                        )
                        {
                            bitmapPage =
                                ckImageProcess.CloneBitmapSafe(
                                    renderedBitmap
                                );
                        }

                        // -------------------------------------------------
                        // RESOLUTION OVERRIDE
                        // -------------------------------------------------

                        if (
                            PostScan_SetResolutionX > 0 &&
                            PostScan_SetResolutionY > 0
                        )
                        {
                            bitmapPage.SetResolution(
                                PostScan_SetResolutionX,
                                PostScan_SetResolutionY
                            );
                        }

                        // -------------------------------------------------
                        // DEBUG
                        // -------------------------------------------------

                        ckDebugLog_Debug(
                            $"NAPS2.PageScanned: " +
                            $"#{iPageCount} " +
                            $"Size=" +
                            $"{bitmapPage.Width}x" +
                            $"{bitmapPage.Height} " +
                            $"PixelFormat=" +
                            $"{bitmapPage.PixelFormat}",
                            5
                        );

                        // -------------------------------------------------
                        // CALLBACK
                        // -------------------------------------------------

                        TwainPageScanned?.Invoke(
                            bitmapPage,
                            bIsDualStream
                        );

                        bOwned = true;
                    }
                    catch (Exception ex)
                    {
                        // A failure on one page is logged and the loop moves on to the next page
                        // instead of ending the scan.
                        ckDebugLog_Debug(
                            "NAPS2.Page.Err: " + ex.Message,
                            1
                        );
                    }
                    finally
                    {
                        if (!bOwned)
                        {
                            bitmapPage?.Dispose();
                        }

                        // The NAPS2 image is disposed after every page, whatever happened to the
                        // bitmap.
                        image.Dispose();
                    }
                }

                ckDebugLog_Debug(
                    $"NAPS2.ScanWorker: " +
                    $"finished pages={iPageCount}",
                    5
                );
            }
            catch (OperationCanceledException)
            {
                ckDebugLog_Debug(
                    "NAPS2.ScanWorker: cancelled",
                    5
                );
            }
            catch (Exception ex)
            {
                ckDebugLog_Debug(
                    "NAPS2.ScanWorker.Err: " + ex.Message,
                    1
                );
            }
            finally
            {
                // The event is set before the closed handler runs, so a waiting
                // RequestStopScanning may return first. IsScanning stays true while that handler
                // runs, so a ScanStart called from inside it is refused.
                _scanCompleted.Set();

                RaiseTwainScannerClosed();
            }
        }

        /// <summary>
        /// Blocks the caller for up to 30 seconds; the default scanner is just the first name in
        /// the list, or "" when none are found.
        /// </summary>
        public bool ScannersGetList(
            ref List<string> oScannerList,
            ref string sDefaultScanner,
            ref string errMsg
        )
        {
            oScannerList = new List<string>();
            sDefaultScanner = "";
            errMsg = "";

            try
            {
                (List<string> list, string defaultScanner) resultValue =
                    (null, "");

                Exception threadError = null;

                ManualResetEventSlim done =
                    new ManualResetEventSlim(false);

                // TWAIN enumeration must run on STA.
                // Do not use Task.Run.
                Thread thread = new Thread(() =>
                {
                    try
                    {
                        Task<(List<string>, string)> task =
                            InternalScannersGetListAsync();

                        task.Wait();

                        resultValue = task.Result;
                    }
                    catch (Exception ex)
                    {
                        threadError = ex;
                    }
                    finally
                    {
                        done.Set();
                    }
                });

                // A background thread cannot keep the process alive if enumeration hangs past the
                // timeout.
                thread.IsBackground = true;
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();

                // On timeout the thread keeps running and any result it produces later is ignored.
                if (!done.Wait(TimeSpan.FromSeconds(30)))
                {
                    errMsg =
                        "NAPS2.ScannersGetList timeout";

                    return false;
                }

                if (threadError != null)
                {
                    // GetBaseException strips the AggregateException that task.Wait wraps around
                    // the real error.
                    errMsg =
                        threadError.GetBaseException().Message;

                    return false;
                }

                oScannerList =
                    resultValue.list ?? new List<string>();

                sDefaultScanner =
                    resultValue.defaultScanner ?? "";

                return true;
            }
            catch (Exception ex)
            {
                errMsg =
                    "NAPS2.ScannersGetList.Err: " +
                    ex.Message;

                return false;
            }
        }

        /// <summary>
        /// Uses its own context, disposed when the method ends, and reads none of the session
        /// fields, so it does not depend on the scan session's state.
        /// </summary>
        private async Task<(List<string> list, string defaultScanner)>
            InternalScannersGetListAsync()
        {
            var list = new List<string>();

            using var scanContext =
                new ScanningContext(
                    new NAPS2.Images.Gdi.GdiImageContext()
                );

            scanContext.SetUpWin32Worker();

            var controller =
                new ScanController(scanContext);

            var devices =
                await controller.GetDeviceList(
                    Driver.Twain
                );

            // Keeps enumeration order, skips blank names and drops exact repeats; List.Contains is
            // case-sensitive, so "Scanner" and "scanner" both stay.
            foreach (var device in devices)
            {
                if (
                    !string.IsNullOrWhiteSpace(device.Name) &&
                    !list.Contains(device.Name)
                )
                {
                    list.Add(device.Name);
                }
            }

            return (
                list,
                list.FirstOrDefault() ?? ""
            );
        }

        /// <summary>
        /// Cancels the running scan, then waits on the completion event in 500 ms slices until it
        /// is set or absoluteTimeoutMs passes; the default of 180000 allows about 360 slices. It
        /// returns true at once if the last run already finished.
        /// </summary>
        public bool RequestStopScanning(
            int inactivityMs = 30000,
            int absoluteTimeoutMs = 180000
        )
        {
            try
            {
                ckDebugLog_Debug(
                    "NAPS2.StopScanning: stop requested",
                    5
                );

                // After CloseSessionInternal the token source is null, and then this only waits.
                _cancelSource?.Cancel();

                int iStart = Environment.TickCount;

                do
                {
                    if (
                        _scanCompleted.Wait(500)
                    )
                    {
                        ckDebugLog_Debug(
                            "NAPS2.StopScanning: " +
                            "scan completed",
                            5
                        );

                        return true;
                    }
                }
                while (
                    Environment.TickCount - iStart <
                    absoluteTimeoutMs
                );

                ckDebugLog_Debug(
                    "NAPS2.StopScanning: timeout",
                    1
                );

                return false;
            }
            catch (Exception ex)
            {
                ckDebugLog_Debug(
                    "NAPS2.StopScanning.Err: " +
                    ex.Message,
                    1
                );

                return false;
            }
        }

        public void CloseSessionSafe()
        {
            lock (_sessionLock)
            {
                CloseSessionInternal();
            }
        }

        /// <summary>
        /// Refuses to run during a scan so the worker never loses its context mid-stream. Each step
        /// is wrapped separately so one failure does not skip the rest, and nulling the fields
        /// makes repeated calls do nothing.
        /// </summary>
        private void CloseSessionInternal()
        {
            if (IsScanning)
            {
                ckDebugLog_Debug(
                    "NAPS2.CloseSessionSafe ignored " +
                    "because scan is active",
                    1
                );

                return;
            }

            try
            {
                _cancelSource?.Cancel();
            }
            catch { }

            try
            {
                _cancelSource?.Dispose();
            }
            catch { }

            _cancelSource = null;

            try
            {
                _controller = null;
            }
            catch { }

            try
            {
                _scanContext?.Dispose();
            }
            catch { }

            _scanContext = null;
        }

        /// <summary>
        /// Handler exceptions are logged and swallowed so the worker's finally block always
        /// completes.
        /// </summary>
        protected virtual void RaiseTwainScannerClosed()
        {
            try
            {
                TwainScannerClosed?.Invoke();
            }
            catch (Exception ex)
            {
                ckDebugLog_Debug(
                    "RaiseTwainScannerClosed.Invoke: " +
                    ex.Message,
                    1
                );
            }
        }

        /// <summary>
        /// After the once-only flag check, closes the session and then disposes the completion
        /// event.
        /// </summary>
        public void Dispose()
        {
            lock (_disposeLock)
            {
                if (_disposed)
                    return;

                _disposed = true;
            }

            try
            {
                CloseSessionSafe();
            }
            catch { }

            try
            {
                _scanCompleted?.Dispose();
            }
            catch { }

            GC.SuppressFinalize(this);
        }

        private void ckDebugLog_Debug(
            string msg,
            int iAlarmLevel = 5
        )
        {
            try
            {
            }
            catch { }
        }
    }
}
