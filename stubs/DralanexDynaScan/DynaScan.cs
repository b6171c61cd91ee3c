// Stand-in for DralanexDynaScan.dll, the desktop's |ScanDyna| module: a form wrapping a commercial TWAIN scanning SDK,
// loaded by reflection (005 ObdeRo.6.vb Scanning_DynaInit/Scanning_DynaStart, ObdeRo.7.vb). Neither the module nor the SDK
// can be had here, and a scanner is a device: the scanning is handed on to the simulated source of the NTwain stand-in
// (Stubs.dll, "Dralanex Stand-in Scanner"), whose pages arrive through Twain_PageScanned. Only the members the desktop uses.
using System.Drawing;
using NTwain;
using NTwain.Data;

namespace DralanexDynaScan
{
    public delegate void PageScannedHandler(Bitmap bitmapPage, bool bIsDualStream);
    public delegate void ScannerClosedHandler();

    public class DynaForm : IDisposable
    {
        public event PageScannedHandler Twain_PageScanned;
        public event ScannerClosedHandler Twain_ScannerClosed;

        public bool DetectDualPages { get; set; }
        public bool UseTwainDMS { get; set; }
        public bool ShowSourceGUIDOnTop { get; set; }
        public bool ShowSourceGUIDOnModal { get; set; }
        public bool ShowSourceIndicators { get; set; }
        public bool ScanInNewProcess { get; set; }

        private TwainSession _session;
        private volatile bool _stop;

        /// <summary>The sources of the data-source manager.</summary>
        public bool DynaGetSourceList(List<string> sources, ref string errMsg)
        {
            try
            {
                var s = new TwainSession(DataGroups.Image);
                s.Open();
                sources.AddRange(s.GetSources().Select(x => x.Name));
                s.Close();
                return true;
            }
            catch (Exception ex) { errMsg = ex.Message; return false; }
        }

        /// <summary>Opens the named (or chosen, or default) source and starts its feeder; pages &gt; 0 limits the pages.</summary>
        public bool DynaScanStart(IntPtr hwnd, bool showSourceSelector, string sourceName, bool showUI, int transferMode, int pages, ref string errMsg)
        {
            try
            {
                CloseSession();
                _stop = false;
                _session = new TwainSession(DataGroups.Image);
                _session.Open();
                var source = showSourceSelector ? _session.ShowSourceSelector()
                           : string.IsNullOrEmpty(sourceName) ? _session.DefaultSource
                           : _session.GetSources().FirstOrDefault(x => x.Name == sourceName);
                if (source == null || source.Open() != ReturnCode.Success) { errMsg = "Source not found: " + sourceName; CloseSession(); return false; }
                if (pages > 0) source.Capabilities.CapXferCount.SetValue(pages);
                _session.TransferReady += (s, e) => e.CancelAll = _stop;
                _session.DataTransferred += (s, e) =>
                {
                    using (var stream = e.GetNativeImageStream())
                    using (var dib = new Bitmap(stream))
                        Twain_PageScanned?.Invoke(new Bitmap(dib), false);
                };
                _session.SourceDisabled += (s, e) => { CloseSession(); Twain_ScannerClosed?.Invoke(); };
                if (source.Enable(showUI ? SourceEnableMode.ShowUI : SourceEnableMode.NoUI, ShowSourceGUIDOnModal, hwnd) != ReturnCode.Success)
                {
                    errMsg = "Source could not be enabled"; CloseSession(); return false;
                }
                return true;
            }
            catch (Exception ex) { errMsg = ex.Message; CloseSession(); return false; }
        }

        /// <summary>The feeder stops before its next sheet; the close follows.</summary>
        public void RequestStopScanning() => _stop = true;

        public void DisposeControl(string owner) => CloseSession();

        public void Dispose() => CloseSession();

        private void CloseSession()
        {
            var s = _session;
            _session = null;
            if (s == null) return;
            s.CurrentSource?.Close();
            s.Close();
        }
    }
}
