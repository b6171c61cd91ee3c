using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Functions.Scanning
{
    /// <summary>
    /// NTwain session that delivers its events on the caller's synchronization context (the form's UI thread), and
    /// whose stop request keeps that thread's messages pumped while it waits for the scan to end.
    /// Same lifecycle as <see cref="ckNTwainSession"/>: one instance per scan job.
    /// </summary>
    public class ckNTwain4Session : ckNTwainSession
    {
        private SynchronizationContext _uiContext;
        private bool _useInternalMessagePump;
        private readonly object _pumpLock = new object();
        private bool _pumping;
        private bool _closedDuringPump;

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
            Dictionary<string, string> capabilities,
            int iPagesToScan,
            SynchronizationContext uiContext,
            bool useInternalMessagePump)
        {
            _uiContext = uiContext;
            _useInternalMessagePump = useInternalMessagePump;
            return ScanStart(windowHandle, showSourceSelector, sourceName, showGUI, bUseCustomCapabilities,
                iTransferMode, iCompression, iPixelType, ref errMsg, capabilities, iPagesToScan);
        }

        protected override bool RaiseTwainPageScanned(Bitmap bitmapPage, bool bIsDualStream)
        {
            SynchronizationContext ctx = _uiContext;
            if (ctx == null || ctx == SynchronizationContext.Current)
                return base.RaiseTwainPageScanned(bitmapPage, bIsDualStream);

            // Send, not Post: the subscriber owns the bitmap only once it has run.
            bool handed = false;
            ctx.Send(_ => handed = base.RaiseTwainPageScanned(bitmapPage, bIsDualStream), null);
            return handed;
        }

        protected override void RaiseTwainScannerClosed()
        {
            SynchronizationContext ctx = _uiContext;
            if (ctx == null || ctx == SynchronizationContext.Current) { base.RaiseTwainScannerClosed(); return; }
            // While the stop request pumps the messages, the close is raised after the pump: a form closed inside
            // Application.DoEvents loses its quit message on Mono, and Application.Run never returns.
            lock (_pumpLock)
            {
                if (_pumping) { _closedDuringPump = true; return; }
            }
            ctx.Send(_ => base.RaiseTwainScannerClosed(), null);
        }

        /// <summary>
        /// Requests the stop and waits up to <paramref name="stopWaitMs"/> for the scan to end. On the UI thread with the
        /// message pump on, it waits in at most <paramref name="maxLoops"/> short rounds that each pump the messages, so
        /// the pages still on their way reach the form; a close event that comes meanwhile is raised once the wait ends.
        /// </summary>
        public new bool RequestStopScanning(int maxLoops = 3000, int stopWaitMs = 10000)
        {
            Task<bool> stop = Task.Run(() => base.RequestStopScanning(stopWaitMs, stopWaitMs));
            bool pump = _useInternalMessagePump && _uiContext != null && SynchronizationContext.Current == _uiContext;

            lock (_pumpLock) _pumping = pump;
            for (int i = 0; i < Math.Max(1, maxLoops) && !stop.Wait(pump ? 5 : stopWaitMs); i++)
            {
                if (pump) Application.DoEvents();
            }
            bool closed;
            lock (_pumpLock)
            {
                closed = _closedDuringPump;
                _pumping = _closedDuringPump = false;
            }
            if (closed) base.RaiseTwainScannerClosed();
            return stop.IsCompleted && stop.Result;
        }
    }
}
