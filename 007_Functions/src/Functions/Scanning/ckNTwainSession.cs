/*
 * Runs one TWAIN image scan job through NTwain and hands each scanned page to subscribers as a
 * Bitmap. ScanStart opens a session under _sessionLock, attaches the event handlers, picks and
 * opens a source, applies capabilities, and enables the source, then returns while pages keep
 * arriving later through OnDataTransferred. RequestStopScanning sets a cancel flag that
 * OnTransferReady acts on at the next transfer. It then polls the _scanCompleted event, which
 * OnSourceDisabled sets, and the last-page tick until the scan ends or goes quiet. ScannersGetList
 * and CloseSessionSafe replace or tear down the shared session fields under the same lock. Dispose
 * closes everything once.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Threading;
using NTwain;
using NTwain.Data;

namespace Functions.Scanning
{
    /// <summary>
    /// NTwain session manager. One instance per scan job.
    /// Owns the full TWAIN session lifecycle — open, enable, wire events, transfer, close.
    /// All public TWAIN work happens on the main thread.
    /// Only RequestStopScanning() is safe to call from a background thread.
    /// </summary>
    public class ckNTwainSession : IDisposable
    {
        //_____________________________________
        // CLASS MEMBERS
        //_____________________________________
        private bool _disposed = false;
        /// <summary>
        /// Written by RequestStopScanning, possibly from another thread, and read by
        /// OnTransferReady, so it is volatile; ScanStart clears it for each new job.
        /// </summary>
        volatile bool _cancelStream = false;
        /// <summary>
        /// Shared session reference: ScanStart and ScannersGetList create it, CloseSessionSafe and
        /// ScannersGetList set it back to null, and RequestStopScanning reads it without the lock.
        /// </summary>
        private NTwain.TwainSession oNTwainSession = null;
        private NTwain.DataSource oNTDataSource = null;

        /// <summary>
        /// Not read anywhere in this class except to be passed unchanged with every page to
        /// TwainPageScanned; the caller sets it before scanning.
        /// </summary>
        public bool bIsDualStream = false;
        /// <summary>
        /// Guards only the _disposed check-and-set, so concurrent Dispose calls run the teardown
        /// once.
        /// </summary>
        private           readonly object _disposeLock = new object();
        /// <summary>
        /// Serializes ScanStart, ScannersGetList and CloseSessionSafe. C# lock is re-entrant on the
        /// same thread, so ScanStart can call CloseSessionSafe while already holding it.
        /// </summary>
        private           readonly object _sessionLock = new object();
        // Stop mechanism. Instead of a fixed post-request wait, we track
        // the last time a page was received. Stop logic waits until either:
        //   a) the scan session signals completion (SourceDisabled fires), or
        //   b) no page has arrived for the stop's inactivity threshold.
        // This prevents cutting off a page that is mid-transfer.
        private volatile int _lastPageReceivedTick = 0;
        /// <summary>
        /// Reset by ScanStart, set by OnSourceDisabled, and waited on by RequestStopScanning; once
        /// set it stays set until the next ScanStart.
        /// </summary>
        private readonly ManualResetEventSlim _scanCompleted = new ManualResetEventSlim(false);

        //_____________________________________
        // DELEGATES
        //_____________________________________
        public delegate void TwainPageScannedHandler(System.Drawing.Bitmap bitmapPage, bool bIsDualStream);
        /// <summary>
        /// Raised once per transferred page. When the handler returns normally, the subscriber owns
        /// the bitmap and must dispose it; if the handler throws, OnDataTransferred disposes it.
        /// </summary>
        public event TwainPageScannedHandler TwainPageScanned;

        /// <summary>
        /// Raised from OnSourceDisabled after the completion event is set, so a stop waiter is
        /// released before subscribers run.
        /// </summary>
        public delegate void TwainScannerClosedHandler();
        public event TwainScannerClosedHandler TwainScannerClosed;

        /// <summary>
        /// Used to reset the resolution of the scanned page.
        /// Set > 0 to stamp post-acquisition resolution on every received bitmap.
        /// </summary>
        public int PostScan_SetResolutionX { get; set; }
        /// <summary>
        /// Stamping happens only when both X and Y are above zero; for example, X=300 with Y=0
        /// leaves the scanner's own resolution untouched.
        /// </summary>
        public int PostScan_SetResolutionY { get; set; }


        //_____________________________________
        // DISPOSE
        //_____________________________________
        // If this crashes the app here, the application was closed before the scanner GUI had been closed.
        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        public void Dispose()
        {
            // The flag is set inside the lock, but the teardown runs outside it, so a second
            // caller returns at once and never waits for the close.
            lock (_disposeLock)
            {
                if (_disposed) return;
                _disposed = true;
            }

            // Closing the source and session before disposing the event means handlers still
            // firing during close can call Set on an undisposed event.
            try { CloseSessionSafe(); }
            catch (Exception e) { Debug("Dispose.CloseSession: " + e.Message, 1); }

            // After this, _scanCompleted cannot be waited on, so this instance is not meant to
            // start or stop a scan again.
            try { _scanCompleted?.Dispose(); }
            catch (Exception e) { Debug("Dispose.Event: " + e.Message, 1); }

            GC.SuppressFinalize(this);
        }

        //_____________________________________
        // RAISE WRAPPERS
        //_____________________________________
        protected virtual bool RaiseTwainPageScanned(System.Drawing.Bitmap bitmapPage, bool bIsDualStream)
        {
            // Returns true when the handlers return normally, including when nobody is subscribed.
            // Returns false only if a subscriber throws, which tells OnDataTransferred to dispose
            // the page itself.
            try
            {
                // Subscribers run on the thread that raised the TWAIN event, inside the transfer,
                // so slow handlers delay the next page.
                TwainPageScanned?.Invoke(bitmapPage, bIsDualStream);
                return true;
            }
            catch (Exception e)
            {
                Debug("Raise.Err: " + e.Message, 1); return false;
            }
        }

        protected virtual void RaiseTwainScannerClosed()
        {
            // A throwing subscriber is logged and swallowed so OnSourceDisabled still completes.
            try { TwainScannerClosed?.Invoke(); }
            catch (Exception e) { Debug("RaiseTwainScannerClosed.Invoke: " + e.Message, 1); }
        }


        //_____________________________________
        // SCAN START
        //_____________________________________
        // Allows a specific dictionary of capabilities to be passed in.
        public bool ScanStart(
            IntPtr   windowHandle,
            bool     showSourceSelector,
            string   sourceName,
            bool     showGUI,
            bool     bUseCustomCapabilities,
            int      iTransferMode,
            int      iCompression,
            int      iPixelType,
            ref      string   errMsg,
            Dictionary <string, string> capabilities = null,
            int           iPagesToScan = -1)
        {
            // The lambda used for source matching captures this local.
            string _sourceName = sourceName;

            try
            {
                Debug($"ScanStart.Config: Source={_sourceName} | ShowSelector={showSourceSelector} | " +
                      $"ShowGUI={showGUI} | TransferMode={iTransferMode} | Pages={iPagesToScan} | " +
                      $"Compression={iCompression} | PixelType={iPixelType} | " +
                      $"CustomCaps={bUseCustomCapabilities}");

                // Everything from resetting the stop state to enabling the source happens under
                // the session lock, so ScannersGetList or CloseSessionSafe cannot swap the session
                // halfway through.
                lock (_sessionLock)
                {
                    // Per-job stop state: clears any earlier cancel, re-arms the completion event,
                    // and starts the inactivity clock at now.
                    _cancelStream = false;
                    _scanCompleted.Reset();
                    _lastPageReceivedTick = Environment.TickCount;

                    // An earlier session is closed and discarded. Failures while closing are only
                    // logged, and the finally always nulls both fields so a fresh session is
                    // built.
                    if (oNTwainSession != null)
                    {
                        try
                        {
                            // When the source is open but not enabled, it is closed before the
                            // session, because the session cannot close while a source is still
                            // open.
                            if (oNTwainSession.IsSourceOpen)
                            {
                                // A source that is still enabled is treated as a scan still in
                                // progress. In that case the restart is refused rather than closing
                                // the source underneath the user.
                                if (oNTwainSession.IsSourceEnabled)
                                {
                                    errMsg = "ScanStart: Scanner is still active — cannot restart";
                                    Debug(errMsg, 1);
                                    return false;
                                }
                                // A still-enabled source makes the method return false from inside
                                // the try. The finally block still nulls both fields, dropping the
                                // references to the active session.
                                oNTwainSession.CurrentSource?.Close();
                            }
                            oNTwainSession.Close();
                        }
                        catch (Exception e) { Debug("ScanStart.PrevSessionClose: " + e.Message, 1); }
                        finally { oNTwainSession = null; oNTDataSource = null; }
                    }

                    // Only the image data group is requested, so only image transfers are
                    // expected.
                    oNTwainSession        = new TwainSession(DataGroups.Image);

                    // Handlers are attached before Open so no session event is missed;
                    // CloseSessionSafe detaches them again.
                    WireSessionEvents();

                    var openResult = oNTwainSession.Open();
                    if (openResult != ReturnCode.Success)
                    {
                        errMsg = $"ScanStart: Failed to open TWAIN session rc={openResult}";
                        Debug(errMsg, 1);
                        return false;
                    }

                    // Source choice has three paths in priority order: the selection dialog, then
                    // a name search, then the session default. All three fall through to the
                    // single null check below.
                    if (showSourceSelector)
                    {
                        oNTDataSource = oNTwainSession.ShowSourceSelector();
                        if (oNTDataSource == null)
                        {
                            errMsg = "ScanStart: source selection cancelled by user";
                            Debug(errMsg, 1);
                            CloseSessionSafe();
                            return false;
                        }
                        Debug("ScanStart: source selected via dialog: " + oNTDataSource.Name);
                    }
                    else if (!string.IsNullOrEmpty(_sourceName))
                    {
                        // Case-insensitive substring match that takes the first hit in enumeration
                        // order; for example, "scan" would select a source named "DocScanner 500"
                        // if it is listed first.
                        oNTDataSource = oNTwainSession.GetSources()
                            .FirstOrDefault(s => s.Name.IndexOf(_sourceName, System.StringComparison.OrdinalIgnoreCase) >= 0);

                        if (oNTDataSource == null)
                        {
                            errMsg = "ScanStart: Source not found matching '" + _sourceName + "'";
                            Debug(errMsg, 1);
                            CloseSessionSafe();
                            return false;
                        }
                        Debug("ScanStart: source found: " + oNTDataSource.Name);
                    }
                    else
                    {
                        // DefaultSource may be null when no sources are installed; the null check
                        // below then reports it.
                        oNTDataSource = oNTwainSession.DefaultSource;
                        Debug("ScanStart: using default source: " + oNTDataSource?.Name);
                    }

                    // Every failure after the session opens calls CloseSessionSafe before
                    // returning, so a failed start leaves both fields null.
                    if (oNTDataSource == null)
                    {
                        errMsg = "ScanStart: No TWAIN source available";
                        Debug(errMsg, 1);
                        CloseSessionSafe();
                        return false;
                    }

                    // The capability helpers reach this source through the session's
                    // CurrentSource, so they must run only after this Open succeeds.
                    var openRc = oNTDataSource.Open();
                    if (openRc != ReturnCode.Success)
                    {
                        errMsg = $"ScanStart: Failed to open source '{oNTDataSource.Name}' rc={openRc}";
                        Debug(errMsg, 1);
                        CloseSessionSafe();
                        return false;
                    }

                    // Custom capabilities
                    if (bUseCustomCapabilities)
                    {
                        // The steps run in order and stop at the first failure: compression, then
                        // pixel type, then the custom dictionary. When bUseCustomCapabilities is
                        // false, all three are skipped and only the transfer count below is
                        // applied.
                        if (!SetCompression(iCompression, ref errMsg)) { CloseSessionSafe(); return false; }
                        if (!SetPixelType(iPixelType, ref errMsg))     { CloseSessionSafe(); return false; }
                        if (!SetCustomCapabilities(capabilities, ref errMsg)) { CloseSessionSafe(); return false; }
                    }

                    // Set page count
                    if (!SetXferCount(iPagesToScan, ref errMsg)) { CloseSessionSafe(); return false; }

                    // Enable
                    var mode  = showGUI ? SourceEnableMode.ShowUI : SourceEnableMode.NoUI;
                    // With the vendor UI shown the enable is non-modal; without it the enable is
                    // modal. Either way the handle is passed as the parent window.
                    bool modal = !showGUI;

                    Debug($"ScanStart: enabling source Mode={mode} Modal={modal}");
                    // Success here means scanning has begun. Pages and the SourceDisabled event
                    // arrive later through the wired handlers, after ScanStart has returned.
                    var enableRc = oNTDataSource.Enable(mode, modal, windowHandle);
                    if (enableRc != ReturnCode.Success)
                    {
                        errMsg = $"ScanStart: Failed to enable source '{oNTDataSource.Name}' rc={enableRc}";
                        Debug(errMsg, 1);
                        CloseSessionSafe();
                        return false;
                    }
                    Debug("ScanStart: OK — scanning started");
                }

                // errMsg is assigned only on failure paths; on success the caller's value is left
                // as it was.
                return true;
            }
            catch (Exception e)
            {
                // Any exception, including one thrown after enabling, leads to a full close, so a
                // true result always means the source was left enabled.
                errMsg = "ScanStart: " + e.Message;
                Debug(errMsg, 1);
                CloseSessionSafe();
                return false;
            }
        }


        //_____________________________________
        // WIRE SESSION EVENTS
        //_____________________________________
        private void WireSessionEvents()
        {
            try
            {
                // All four handlers belong to this instance; UnwireSessionEvents removes the same
                // four from whatever session the field holds at that time.
                oNTwainSession.TransferReady   += OnTransferReady;
                oNTwainSession.TransferError   += OnTransferError;
                oNTwainSession.DataTransferred += OnDataTransferred;
                oNTwainSession.SourceDisabled  += OnSourceDisabled;
            }
            catch (Exception e) { Debug("WireSessionEvents: " + e.Message, 1); }
        }

        private void UnwireSessionEvents()
        {
            try
            {
                // Removing a handler that was never added is a no-op in C#, so calling this on a
                // session that was never wired, as ScannersGetList does, is harmless.
                if (oNTwainSession == null) return;
                oNTwainSession.TransferReady   -= OnTransferReady;
                oNTwainSession.TransferError   -= OnTransferError;
                oNTwainSession.DataTransferred -= OnDataTransferred;
                oNTwainSession.SourceDisabled  -= OnSourceDisabled;
            }
            catch (Exception e) { Debug("UnwireSessionEvents: " + e.Message, 1); }
        }

        //_____________________________________
        // EVENT HANDLERS
        //_____________________________________
        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        private void OnTransferReady(object sender, TransferReadyEventArgs e)
        {
            try
            {
                // RequestStopScanning sets the flag, so a stop takes effect at the next transfer
                // boundary; a page already being transferred is not interrupted.
                if (_cancelStream)
                {
                    Debug("OnTransferReady: cancelling all — cancelStream is set");
                    // CancelAll asks the source to drop every remaining pending transfer, not just
                    // the next one, which is what should lead to SourceDisabled.
                    e.CancelAll = true;
                }
            }
            catch (Exception ex) { Debug("OnTransferReady.Err: " + ex.Message, 1); }
        }


        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        private void OnTransferError(object sender, TransferErrorEventArgs e)
        {
            try
            {
                // Errors are only logged; the scan is not cancelled and no subscriber is notified.
                if (e == null) { Debug("OnTransferError: null EventArgs", 1); return; }

                string msg    = string.Empty;
                string src    = string.Empty;
                string trace  = string.Empty;

                // Each exception field is read inside its own guard, so a failure reading one part
                // still lets the log line go out with whatever was collected.
                try
                {
                    msg    = e.Exception?.Message ?? string.Empty;
                    src    = e.Exception?.Source  ?? string.Empty;
                    trace  = e.Exception?.StackTrace ?? string.Empty;
                }
                catch { }

                Debug($"OnTransferError: Err={msg} | Source={src} | Trace={trace}", 1);
            }
            catch (Exception ex) { Debug("OnTransferError.Err: " + ex.Message, 1); }
        }

        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        private void OnDataTransferred(object sender, DataTransferredEventArgs e)
        {
            // Declared outside the try so the finally can decide whether to dispose it.
            System.Drawing.Bitmap bitmapClone = null;
            // Holds the result of RaiseTwainPageScanned: true means the subscriber accepted
            // ownership. It stays false on every early return or exception, and the finally then
            // disposes the clone.
            bool bError = false;

            try
            {
                // Early returns here leave bitmapClone null, so the finally has nothing to
                // dispose.
                if (e == null) { Debug("OnDataTransferred: null EventArgs", 1); return; }
                // The last-page tick is updated only after this check, so empty transfers do not
                // extend the stop wait.
                if (e.NativeData == IntPtr.Zero) { Debug("OnDataTransferred: NativeData is zero, skipping", 1); return; }

                // Record time of last received page for stop-logic inactivity check
                _lastPageReceivedTick = Environment.TickCount;

                // Get bitmap stream and clone before dispose
                using (var stream = e.GetNativeImageStream())
                {
                    // GDI+ needs the source stream to stay open for the whole life of a Bitmap
                    // built from it. For that reason the page is copied before the stream's using
                    // block ends, and only the copy escapes.
                    if (stream == null) { Debug("OnDataTransferred: GetNativeImageStream returned null, skipping", 1); return; }

                    using (var rawBitmap = new System.Drawing.Bitmap(stream))
                    {
                        // Only this result is kept. The raw bitmap and the stream are disposed
                        // when their using blocks end.
                        bitmapClone = ckImageProcess.CloneBitmapSafe(rawBitmap);
                    }
                }
                // Stamp the requested resolution on the bitmap metadata
                // so downstream code sees it.
                if (PostScan_SetResolutionX > 0 && PostScan_SetResolutionY > 0)
                {
                    // Changes only the resolution metadata, not the pixel dimensions; for example,
                    // a 2480x3508 page stays that size whether stamped at 300 or 200 dpi.
                    bitmapClone.SetResolution(PostScan_SetResolutionX, PostScan_SetResolutionY);
                    Debug($"OnDataTransferred: resolution set to {PostScan_SetResolutionX}x{PostScan_SetResolutionY}");
                }

                //_____________________________________
                // LOGGING
                //_____________________________________
                try
                {
                    Debug($"OnDataTransferred: PixelFormat={bitmapClone.PixelFormat} " +
                          $"Size={bitmapClone.Width}x{bitmapClone.Height} " +
                          $"HorizRes={bitmapClone.HorizontalResolution} " +
                          $"VertRes={bitmapClone.VerticalResolution} ");
                }
                catch (Exception e5)
                {
                    Debug("OnDataTransferred.MetaLog: " + e5.Message, 1);
                }
                // Hand the page to the subscriber.
                bError = RaiseTwainPageScanned(bitmapClone, bIsDualStream);

            }
            catch (Exception ex)
            {
                Debug("OnDataTransferred.Err: " + ex.Message, 1);
            }
            finally
            {
                // Dispose the clone only if it was not handed to the subscriber
                if (bitmapClone != null && !bError)
                {
                    // Reached when no hand-off happened: an early exit, an exception before the
                    // raise, or a subscriber that threw.
                    try { bitmapClone.Dispose(); }
                    catch (Exception e6) { Debug("OnDataTransferred.BitmapDispose.Err: " + e6.Message, 1); }
                }
            }
        } // END OnDataTransferred

        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        private void OnSourceDisabled(object sender, EventArgs e)
        {
            try
            {
                Debug("OnSourceDisabled: source disabled — closing session");
                // Setting this before raising TwainScannerClosed lets a waiting
                // RequestStopScanning return even if a subscriber blocks. Nothing in this handler
                // closes the source or the session.
                _scanCompleted.Set();  // Signal RequestStopScanning that scan is truly done
                RaiseTwainScannerClosed();
            }
            catch (Exception ex)
            {
                Debug("OnSourceDisabled.Err: " + ex.Message, 1);
            }
        }

        //_____________________________________
        // STOP SCAN
        //_____________________________________
        /// <summary>
        /// Requests scan stop and waits until the scan has truly finished.
        ///
        /// Instead of a fixed post-request sleep, this waits for one of two signals:
        ///   a) SourceDisabled fired (scan session reported complete), OR
        ///   b) No new page has arrived for <paramref name="inactivityMs"/> ms (capped at 3s)
        ///      after the cancel was requested (meaning the scanner has stopped
        ///      transferring — likely after the last page was already delivered).
        ///
        /// This prevents cutting off a page that is mid-transfer.
        ///
        /// inactivityMs — how long to wait after cancel with no new page arriving
        ///               before assuming the scan is ending (capped at 3s).
        /// absoluteTimeoutMs — hard cap on total stop wait (default 180s).
        /// Returns true if scan ended cleanly, false if absolute timeout hit.
        /// </summary>
        public bool RequestStopScanning(int inactivityMs = 30000, int absoluteTimeoutMs = 180000)
        {
            try
            {
                // Integer division in the log; for example, 2500 ms is shown as 2s.
                Debug($"StopScanning: stop requested (inactivity={inactivityMs/1000}s max={absoluteTimeoutMs/1000}s)");
                // Only the flag is set here; the actual cancel happens when the source next raises
                // TransferReady.
                _cancelStream = true;

                // Mark a baseline tick so inactivity timer starts from the cancel, not from any old page.
                _lastPageReceivedTick = Environment.TickCount;

                // Elapsed time is computed by int subtraction, which wraps in unchecked code, so
                // differences stay correct when TickCount rolls over.
                int startTick     = Environment.TickCount;
                // With the defaults, 30000 is capped to 3000, so the method returns about 3 s
                // after the last page. A value of 1000 gives about 1 s, and zero or a negative
                // value returns after the first 500 ms poll.
                int checkInterval = Math.Min(inactivityMs, 3000); // inactivity threshold, capped at 3s

                do
                {
                    // Check if session is already gone — nothing to wait for
                    try
                    {
                        // The field is copied once so both checks use the same reference even if
                        // another thread nulls the field in between.
                        var session = oNTwainSession;
                        if (session == null)
                        {
                            Debug("StopScanning: no session active — nothing to stop");
                            return true;
                        }
                        if (!session.IsSourceOpen)
                        {
                            Debug("StopScanning: no source open — nothing to stop");
                            return true;
                        }
                    }
                    catch (Exception sessionCheckEx)
                    {
                        Debug("StopScanning.SessionCheck.Err: " + sessionCheckEx.Message + " — assuming session gone", 1);
                        return true;
                    }

                    // Wait briefly for the scan session to report completion
                    bool scanDone = _scanCompleted.Wait(500);  // poll at 500ms for responsiveness

                    // Completion is signalled only by OnSourceDisabled. If that already fired for
                    // this job, the first Wait returns at once.
                    if (scanDone)
                    {
                        Debug("StopScanning: scan completed naturally — all pages received");
                        return true;
                    }

                    // Not done yet — check page inactivity
                    int timeSinceLastPage = Environment.TickCount - _lastPageReceivedTick;
                    // Each page arriving during the wait moves the baseline forward. For example,
                    // with a 3000 ms threshold and a page at 2500 ms, the method keeps waiting
                    // until about 5500 ms.
                    if (timeSinceLastPage >= checkInterval)
                    {
                        Debug($"StopScanning: {checkInterval/1000}s post-cancel inactivity — assuming all pages received");
                        return true;
                    }

                } while ((Environment.TickCount - startTick) < absoluteTimeoutMs);

                // Reached only if pages keep arriving within the threshold for the whole absolute
                // window, for example a long feeder run with pages under 3 s apart for 180 s.
                Debug($"StopScanning: absolute timeout {absoluteTimeoutMs/1000}s reached — pages may be incomplete", 1);
                return false;
            }
            catch (Exception e)
            {
                Debug("StopScanning.Err: " + e.Message, 1);
                return false;
            }
        }

        //_____________________________________
        // GET SCANNER LIST
        //_____________________________________
        /// <summary>
        /// Opens a temporary TWAIN session to enumerate available sources.
        /// Returns list of source names and default source name.
        /// </summary>
        public bool ScannersGetList(
            ref List<string> oScannerList,
            ref string       sDefaultScanner,
            ref string       errMsg)
        {
            // The list is replaced on every call, even on failure. sDefaultScanner is assigned
            // only on the success path, so it keeps the caller's value otherwise.
            oScannerList   = new List<string>();
            errMsg         = string.Empty;

            lock (_sessionLock)
            {
                try
                {
                    // A listing replaces whatever scan session this instance holds. If that
                    // session's source is still enabled the call is refused; otherwise it is
                    // closed, detached and discarded.
                    if (oNTwainSession != null)
                    {
                        try
                        {
                            if (oNTwainSession.IsSourceOpen)
                            {
                                if (oNTwainSession.IsSourceEnabled)
                                {
                                    errMsg = "ScannersGetList: Scanner is still active — cannot list sources";
                                    Debug(errMsg, 1);
                                    return false;
                                }
                                oNTwainSession.CurrentSource?.Close();
                            }
                            // The old scan session's handlers are detached here. The temporary
                            // listing session below is never wired, so no scan events reach this
                            // instance while listing.
                            UnwireSessionEvents();
                            oNTwainSession.Close();
                        }
                        catch (Exception e) { Debug("ScannersGetList.PrevSessionClose: " + e.Message, 1); }
                        finally { oNTwainSession = null; }
                    }

                    // This temporary session is stored in the shared field so the finally can
                    // close it. After the call the field is always null, and a later scan needs a
                    // new ScanStart.
                    oNTwainSession = new TwainSession(DataGroups.Image);
                    var rc = oNTwainSession.Open();
                    if (rc != ReturnCode.Success)
                    {
                        errMsg = $"ScannersGetList: Failed to open TWAIN session rc={rc}";
                        Debug(errMsg, 1);
                        return false;
                    }

                    // Duplicate and empty names are dropped; for example, two drivers both named
                    // "Scanner A" appear once, in first-seen order.
                    foreach (var src in oNTwainSession.GetSources())
                    {
                        if (!string.IsNullOrEmpty(src.Name) && !oScannerList.Contains(src.Name))
                            oScannerList.Add(src.Name);
                    }

                    // Empty when no default source is set.
                    sDefaultScanner = oNTwainSession.DefaultSource?.Name ?? string.Empty;
                    Debug($"ScannersGetList: found {oScannerList.Count} sources, default='{sDefaultScanner}'");
                    return true;
                }
                catch (Exception e)
                {
                    errMsg = "ScannersGetList.Err: " + e.Message;
                    Debug(errMsg, 1);
                    return false;
                }
                finally
                {
                    // This runs on every exit, including the early refusal above, but that refusal
                    // leaves the session untouched because the return happens before the earlier
                    // finally nulls anything.
                    try { UnwireSessionEvents(); oNTwainSession?.Close(); }
                    catch (Exception e) { Debug("ScannersGetList.FinalClose: " + e.Message, 1); }
                    finally { oNTwainSession = null; }
                }
            } // END lock _sessionLock
        }

        //_____________________________________
        // CLOSE SOURCE
        //_____________________________________
        /// <summary>
        /// Closes the current NTwain source and session safely.
        /// </summary>
        public void CloseSessionSafe()
        {
            // Re-entrant lock: ScanStart calls this while it already holds _sessionLock.
            lock (_sessionLock)
            {
                // The source is closed before the session, since TWAIN requires sources to be
                // closed first.
                try { if (oNTDataSource != null && oNTDataSource.IsOpen) oNTDataSource?.Close(); }
                catch (Exception e) { Debug("CloseSessionSafe.Source: " + e.Message, 1); }

                // The finally clears both fields even when a close throws, so later calls always
                // see a clean null state and never retry a half-closed session.
                try { if (oNTwainSession != null) { UnwireSessionEvents(); oNTwainSession?.Close(); } }
                catch (Exception e) { Debug("CloseSessionSafe.Session: " + e.Message, 1); }
                finally { oNTDataSource = null; oNTwainSession = null; }
            } // END lock _sessionLock
        }

        //_____________________________________
        // PRIVATE HELPERS — CAPABILITIES
        //_____________________________________
        private bool SetCompression(int iCompression, ref string errMsg)
        {
            try
            {
                // A capability the source does not let you set counts as success, so the scan
                // continues with the driver's own compression.
                if (!oNTwainSession.CurrentSource.Capabilities.ICapCompression.CanSet)
                {
                    Debug("SetCompression: capability not settable, skipping");
                    return true;
                }
                // The int is narrowed to ushort unchecked before the enum cast; for example, 65537
                // becomes 1.
                var rc = oNTwainSession.CurrentSource.Capabilities.ICapCompression.SetValue((CompressionType)(ushort)iCompression);
                if (rc != ReturnCode.Success)
                {
                    var status = oNTwainSession.CurrentSource.GetStatus();
                    errMsg = $"SetCompression Failed: rc={rc} condition={status.ConditionCode}";
                    Debug(errMsg, 1); return false;
                }
                Debug($"SetCompression: OK value={iCompression}");
                return true;
            }
            catch (Exception e) { errMsg = "SetCompression.Err: " + e.Message; Debug(errMsg, 1); return false; }
        }



        private bool SetPixelType(int iPixelType, ref string errMsg)
        {
            try
            {
                // Same pattern as SetCompression: a pixel type that cannot be set is skipped and
                // counts as success.
                if (!oNTwainSession.CurrentSource.Capabilities.ICapPixelType.CanSet)
                {
                    Debug("SetPixelType: capability not settable, skipping");
                    return true;
                }

                // Unchecked ushort narrowing as in SetCompression; values with no matching
                // PixelType member still go to the source as raw numbers.
                var rc = oNTwainSession.CurrentSource.Capabilities.ICapPixelType.SetValue((PixelType)(ushort)iPixelType);
                if (rc != ReturnCode.Success)
                {
                    var status = oNTwainSession.CurrentSource.GetStatus();
                    errMsg = $"SetPixelType Failed: rc={rc} condition={status.ConditionCode}";
                    Debug(errMsg, 1); return false;
                }
                Debug($"SetPixelType: OK value={iPixelType}");
                return true;
            }
            catch (Exception e) { errMsg = "SetPixelType.Err: " + e.Message; Debug(errMsg, 1); return false; }
        }

        /// <summary>
        /// Each key must name a CapabilityId member, and each value must be a non-negative integer
        /// string. Entries are applied one by one through the data source's DGControl.
        /// </summary>
        private bool SetCustomCapabilities(Dictionary<string, string> capabilities, ref string errMsg)
        {
            // A null or empty dictionary applies nothing and succeeds.
            if (capabilities == null || capabilities.Count == 0) return true;
            try
            {
                foreach (var pair in capabilities)
                {
                    try
                    {
                        // Parse value as unsigned int
                        if (!uint.TryParse(pair.Value, out uint uintVal))
                        {
                            Debug($"SetCustomCap: invalid uint value key={pair.Key} val={pair.Value} — skipping", 1);
                            continue;
                        }

                        // The value is parsed before the key, so an entry with both parts bad is
                        // logged only for its value.
                        var twValueInt = new NTwain.Data.TWOneValue
                        {
                            Item     = uintVal,
                            ItemType = NTwain.Data.ItemType.UInt16
                        };

                        // Parse capability ID by name from the dictionary key
                        if (!Enum.TryParse<NTwain.Data.CapabilityId>(pair.Key, out var capID))
                        {
                            Debug("SetCustomCap: invalid CapabilityId key=" + pair.Key + " — skipping", 1);
                            continue;
                        }

                        // Enum.TryParse is case-sensitive here and also accepts a numeric string,
                        // so "CapXferCount" and its numeric value both map to the same id.
                        var twCapInt = new NTwain.Data.TWCapability(capID, twValueInt);

                        // Set through the direct TWAIN control call.
                        var rc = oNTDataSource.DGControl.Capability.Set(twCapInt);

                        // A rejected entry is logged with the source's condition code but does not
                        // stop the loop or change the result.
                        if (rc != NTwain.Data.ReturnCode.Success)
                        {
                            var status = oNTwainSession.CurrentSource.GetStatus();
                            Debug($"SetCustomCap: Failed key={pair.Key} " +
                                  $"val={pair.Value} rc={rc} " +
                                  $"condition={status.ConditionCode}", 1);
                        }
                        else
                        {
                            Debug($"SetCustomCap: OK key={pair.Key} " +
                                  $"val={pair.Value}");
                        }
                    }
                    catch (Exception e)
                    {
                        Debug("SetCustomCap.Err: key=" + pair.Key + " " + e.Message, 1);
                    }
                }
                // True even if every entry was skipped or rejected; only an exception outside the
                // per-entry try returns false.
                return true;
            }
            catch (Exception e) { errMsg = "SetCustomCapabilities.Err: " + e.Message; Debug(errMsg, 1); return false; }
        }

        /// <summary>
        /// ScanStart calls this even when custom capabilities are off, so the page count is always
        /// requested. If the capability cannot be set, the scan still proceeds.
        /// </summary>
        private bool SetXferCount(int iPagesToScan, ref string errMsg)
        {
            // CAP_XFERCOUNT is a one-value capability: -1 = all pages, N = exact page count.
            // The typed accessor is tried first, then an explicit TWOneValue fallback.
            try
            {
                // When the source does not allow setting the count, the driver's own value stands,
                // such as a single page or the whole feeder.
                if (!oNTwainSession.CurrentSource.Capabilities.CapXferCount.CanSet)
                {
                    Debug("SetXferCount: capability not settable, skipping");
                    return true;
                }

                // Query current value — if already set correctly, skip entirely.
                var currentValue = oNTwainSession.CurrentSource.Capabilities.CapXferCount.GetCurrent();
                // Skipping avoids a set call when nothing would change; for example, a source
                // already at -1 with iPagesToScan -1 returns here.
                if (currentValue == iPagesToScan)
                {
                    Debug($"SetXferCount: already set to {iPagesToScan}, skipping");
                    return true;
                }

                // Attempt 1 — NTwain typed one-value accessor (-1 = all pages)
                var rc = oNTwainSession.CurrentSource.Capabilities.CapXferCount.SetValue(iPagesToScan);
                if (rc == ReturnCode.Success)
                {
                    Debug($"SetXferCount: OK value={iPagesToScan}");
                    return true;
                }

                // Attempt 2 — explicit TWOneValue fallback using 99999 instead of -1.
                Debug($"SetXferCount: attempt 1 failed rc={rc}, trying TWOneValue fallback...", 1);

                // In the fallback, -1 is sent as 99999 and any other count is sent as-is; for
                // example, 5 pages gives Item 5.
                var twValue = new NTwain.Data.TWOneValue
                {
                    Item     = (uint)(iPagesToScan == -1 ? 99999 : iPagesToScan),
                    ItemType = NTwain.Data.ItemType.UInt16
                };

                // The fallback goes through the data source's DGControl, the same route
                // SetCustomCapabilities uses.
                var twCap = new NTwain.Data.TWCapability(NTwain.Data.CapabilityId.CapXferCount, twValue);
                rc = oNTDataSource.DGControl.Capability.Set(twCap);

                if (rc == ReturnCode.Success)
                {
                    Debug($"SetXferCount: fallback OK value={twValue.Item}");
                    return true;
                }

                // The current value is queried again so the error message shows what the source
                // actually kept after both attempts.
                var status = oNTwainSession.CurrentSource.GetStatus();
                errMsg = $"SetXferCount: both attempts failed rc={rc} " +
                         $"condition={status.ConditionCode} " +
                         $"currentValue={oNTwainSession.CurrentSource.Capabilities.CapXferCount.GetCurrent()}";
                Debug(errMsg, 1);
                return false;
            }
            catch (Exception e) { errMsg = "SetXferCount.Err: " + e.Message; Debug(errMsg, 1); return false; }
        }

        /// <summary>
        /// Every diagnostic goes through here; error paths pass level 1, and everything else uses
        /// the default 5.
        /// </summary>
        private void Debug(string message, int LEVEL = 5)
        {
            // Logging failures are swallowed so a broken logger can never turn a scan step, event
            // handler or Dispose into an exception.
            try { ckConfig.TrackLog("ckNTwain", LEVEL, message); }
            catch (Exception) { }
        }



    } // END CLASS
} // namespace
