// Stand-in for NTwain 3 (the .NET TWAIN client library), which no package registry serves here; a TWAIN scanner is a
// device. The data source manager of this stand-in holds one source, "Dralanex Stand-in Scanner" (a second one, not the
// default, with NTWAIN_STANDIN_SOURCES=2), whose feeder holds
// StandInScanner.Sheets generated pages (environment NTWAIN_STANDIN_SHEETS, default 5). Enabling the source feeds them
// one by one like a scanner: TransferReady, then DataTransferred with a native DIB in global memory, then SourceDisabled.
// Only the members the program calls are here.
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using NTwain.Data;

namespace NTwain.Data
{
    [Flags] public enum DataGroups : uint { None = 0, Control = 1, Image = 2, Audio = 4 }
    public enum ReturnCode : ushort { Success = 0, Failure = 1, CheckStatus = 2, Cancel = 3, DSEvent = 4, NotDSEvent = 5, XferDone = 6, EndOfList = 7 }
    public enum ConditionCode : ushort { Success = 0, SeqError = 11, CapUnsupported = 13 }
    public enum CompressionType : ushort { None = 0, PackBits = 1, Group31D = 2, Group31DEol = 3, Group32D = 4, Group4 = 5, Jpeg = 6 }
    public enum PixelType : ushort { BlackWhite = 0, Gray = 1, RGB = 2 }
    public enum ItemType : ushort { Int8 = 0, Int16 = 1, Int32 = 2, UInt8 = 3, UInt16 = 4, UInt32 = 5, Bool = 6, Fix32 = 7 }
    public enum CapabilityId : ushort { CapXferCount = 0x0001, ICapCompression = 0x0100, ICapPixelType = 0x0101 }

    public class TWOneValue { public ItemType ItemType { get; set; } public uint Item { get; set; } }

    public class TWCapability
    {
        public TWCapability(CapabilityId capability, TWOneValue value) { Capability = capability; Value = value; }
        public CapabilityId Capability { get; }
        public TWOneValue Value { get; }
    }

    public struct TWStatus { public ConditionCode ConditionCode { get; set; } }
}

namespace NTwain
{
    public enum SourceEnableMode { NoUI = 0, ShowUI = 1, ShowUIOnly = 2 }

    public class TwainSession : IEnumerable<DataSource>
    {
        private readonly List<DataSource> _sources = new List<DataSource>();
        public TwainSession(DataGroups supportedGroups)
        {
            _sources.Add(new DataSource(this, StandInScanner.SourceName));
            // NTWAIN_STANDIN_SOURCES=2: a second scanner, not the default, "Dralanex Stand-in Scanner 2", with the same feeder.
            if (Environment.GetEnvironmentVariable("NTWAIN_STANDIN_SOURCES") == "2") _sources.Add(new DataSource(this, StandInScanner.SourceName + " 2"));
        }

        public event EventHandler<TransferReadyEventArgs> TransferReady;
        public event EventHandler<TransferErrorEventArgs> TransferError;
        public event EventHandler<DataTransferredEventArgs> DataTransferred;
        public event EventHandler SourceDisabled;

        public bool IsDsmOpen { get; private set; }
        public DataSource CurrentSource => _sources.FirstOrDefault(s => s.IsOpen);
        public bool IsSourceOpen => CurrentSource != null;
        public bool IsSourceEnabled => CurrentSource?.IsEnabled == true;
        public DataSource DefaultSource => IsDsmOpen ? _sources[0] : null;

        public ReturnCode Open() { IsDsmOpen = true; return ReturnCode.Success; }

        public ReturnCode Close()
        {
            if (IsSourceOpen) return ReturnCode.Failure; // TWAIN: the source must be closed before the DSM
            IsDsmOpen = false;
            return ReturnCode.Success;
        }

        public IEnumerable<DataSource> GetSources() => IsDsmOpen ? _sources.ToList() : new List<DataSource>();
        public IEnumerator<DataSource> GetEnumerator() => GetSources().GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>The stand-in has no selection dialog: its only source is the user's choice.</summary>
        public DataSource ShowSourceSelector() => DefaultSource;

        public ReturnCode OpenSource(string sourceName)
        {
            var src = GetSources().FirstOrDefault(s => string.Equals(s.Name, sourceName, StringComparison.OrdinalIgnoreCase));
            return src == null ? ReturnCode.Failure : src.Open();
        }

        // Raised on the source's transfer thread, as NTwain does without a message loop hook.
        internal void OnTransferReady(TransferReadyEventArgs e) => TransferReady?.Invoke(this, e);
        internal void OnTransferError(TransferErrorEventArgs e) => TransferError?.Invoke(this, e);
        internal void OnDataTransferred(DataTransferredEventArgs e) => DataTransferred?.Invoke(this, e);
        internal void OnSourceDisabled() => SourceDisabled?.Invoke(this, EventArgs.Empty);
    }

    public class DataSource
    {
        private readonly TwainSession _session;
        private volatile bool _enabled;
        internal DataSource(TwainSession session, string name)
        {
            _session = session; Name = name;
            Capabilities = new Capabilities(); DGControl = new DGControl(Capabilities);
        }

        public string Name { get; }
        public bool IsOpen { get; private set; }
        internal bool IsEnabled => _enabled;
        public Capabilities Capabilities { get; }
        public DGControl DGControl { get; }
        public TWStatus GetStatus() => new TWStatus { ConditionCode = Capabilities.LastCondition };

        public ReturnCode Open()
        {
            if (!_session.IsDsmOpen || IsOpen) { Capabilities.LastCondition = ConditionCode.SeqError; return ReturnCode.Failure; }
            IsOpen = true; return ReturnCode.Success;
        }

        public ReturnCode Close()
        {
            if (!IsOpen) return ReturnCode.Failure;
            _enabled = false; IsOpen = false; return ReturnCode.Success;
        }

        /// <summary>Starts the feeder: the pages come on a transfer thread, like a source's messages.</summary>
        public ReturnCode Enable(SourceEnableMode mode, bool modal, IntPtr windowHandle)
        {
            if (!IsOpen || _enabled) { Capabilities.LastCondition = ConditionCode.SeqError; return ReturnCode.Failure; }
            _enabled = true;
            int count = Capabilities.CapXferCount.GetCurrent();
            int pages = count > 0 ? Math.Min(count, StandInScanner.Sheets) : StandInScanner.Sheets;
            new Thread(() => Feed(pages)) { IsBackground = true, Name = "NTwain stand-in transfer" }.Start();
            return ReturnCode.Success;
        }

        private void Feed(int pages)
        {
            for (int n = 1; n <= pages && _enabled; n++)
            {
                Thread.Sleep(StandInScanner.MsPerSheet);
                var ready = new TransferReadyEventArgs();
                _session.OnTransferReady(ready);
                if (ready.CancelAll || !_enabled) break;
                IntPtr dib = IntPtr.Zero;
                try
                {
                    using (var page = StandInScanner.MakePage(n))
                        dib = DataTransferredEventArgs.ToGlobalDib(page);
                    _session.OnDataTransferred(new DataTransferredEventArgs(this, dib));
                }
                catch (Exception ex) { _session.OnTransferError(new TransferErrorEventArgs(ex)); }
                finally { if (dib != IntPtr.Zero) Marshal.FreeHGlobal(dib); }
            }
            _enabled = false;
            _session.OnSourceDisabled();
        }
    }

    public class Capabilities
    {
        internal ConditionCode LastCondition;
        public CapWrapper<CompressionType> ICapCompression { get; } = new CapWrapper<CompressionType>(CompressionType.None);
        public CapWrapper<PixelType> ICapPixelType { get; } = new CapWrapper<PixelType>(PixelType.RGB);
        public CapWrapper<int> CapXferCount { get; } = new CapWrapper<int>(-1);
    }

    public class CapWrapper<T>
    {
        private T _value;
        internal CapWrapper(T value) { _value = value; }
        public bool CanSet => true;
        public T GetCurrent() => _value;
        public ReturnCode SetValue(T value) { _value = value; return ReturnCode.Success; }
    }

    public class DGControl
    {
        internal DGControl(Capabilities caps) { Capability = new CapabilityTriplet(caps); CapabilityCustom = Capability; }
        public CapabilityTriplet Capability { get; }
        public CapabilityTriplet CapabilityCustom { get; }
    }

    public class CapabilityTriplet
    {
        private readonly Capabilities _caps;
        internal CapabilityTriplet(Capabilities caps) { _caps = caps; }

        public ReturnCode Set(TWCapability cap)
        {
            uint v = cap.Value?.Item ?? 0;
            switch (cap.Capability)
            {
                case CapabilityId.CapXferCount: return _caps.CapXferCount.SetValue(v == 99999 || v == 0xFFFF ? -1 : (int)v);
                case CapabilityId.ICapPixelType when v <= 2: return _caps.ICapPixelType.SetValue((PixelType)v);
                case CapabilityId.ICapCompression when v <= 6: return _caps.ICapCompression.SetValue((CompressionType)v);
            }
            _caps.LastCondition = ConditionCode.CapUnsupported;
            return ReturnCode.Failure;
        }

        /// <summary>Label of a capability named by key: the source knows only the capabilities above.</summary>
        public ReturnCode GetLabel(string key, TWCapability cap) =>
            Enum.IsDefined(typeof(CapabilityId), cap.Capability) ? ReturnCode.Success : ReturnCode.Failure;
    }

    public class TransferReadyEventArgs : EventArgs
    {
        public bool CancelAll { get; set; }
    }

    public class TransferErrorEventArgs : EventArgs
    {
        internal TransferErrorEventArgs(Exception ex) { Exception = ex; }
        public Exception Exception { get; }
    }

    public class DataTransferredEventArgs : EventArgs
    {
        internal DataTransferredEventArgs(DataSource source, IntPtr nativeData) { DataSource = source; NativeData = nativeData; }
        public DataSource DataSource { get; }
        /// <summary>Native transfer: a packed DIB (BITMAPINFOHEADER, colour table, rows).</summary>
        public IntPtr NativeData { get; }

        /// <summary>The DIB as a .bmp file stream (file header put in front of it).</summary>
        public Stream GetNativeImageStream()
        {
            if (NativeData == IntPtr.Zero) return null;
            int hdr = Marshal.ReadInt32(NativeData), w = Marshal.ReadInt32(NativeData, 4), h = Math.Abs(Marshal.ReadInt32(NativeData, 8));
            int bits = Marshal.ReadInt16(NativeData, 14), used = Marshal.ReadInt32(NativeData, 32);
            int palette = bits <= 8 ? (used == 0 ? 1 << bits : used) * 4 : 0;
            int size = hdr + palette + (w * bits + 31) / 32 * 4 * h;
            var bytes = new byte[14 + size];
            bytes[0] = (byte)'B'; bytes[1] = (byte)'M';
            BitConverter.GetBytes(bytes.Length).CopyTo(bytes, 2);
            BitConverter.GetBytes(14 + hdr + palette).CopyTo(bytes, 10);
            Marshal.Copy(NativeData, bytes, 14, size);
            return new MemoryStream(bytes);
        }

        internal static IntPtr ToGlobalDib(Bitmap page)
        {
            using (var ms = new MemoryStream())
            {
                page.Save(ms, ImageFormat.Bmp);
                byte[] bmp = ms.ToArray();
                IntPtr p = Marshal.AllocHGlobal(bmp.Length - 14);
                Marshal.Copy(bmp, 14, p, bmp.Length - 14);
                return p;
            }
        }
    }

    /// <summary>The simulated scanner behind the stand-ins (also NAPS2's): its feeder and the pages it yields.</summary>
    public static class StandInScanner
    {
        public const string SourceName = "Dralanex Stand-in Scanner";
        public static int Sheets => int.TryParse(Environment.GetEnvironmentVariable("NTWAIN_STANDIN_SHEETS"), out int n) ? n : 5;
        internal const int MsPerSheet = 200; // a sheet's time through the feeder

        /// <summary>A4 page at 100 dpi with the page number as a row of marks (and as text where fonts exist).</summary>
        public static Bitmap MakePage(int number)
        {
            var bmp = new Bitmap(827, 1169, PixelFormat.Format24bppRgb);
            bmp.SetResolution(100, 100);
            using (var g = Graphics.FromImage(bmp))
            {
                g.Clear(Color.White);
                g.DrawRectangle(Pens.Black, 40, 40, 746, 1088);
                for (int i = 0; i < number; i++) g.FillRectangle(Brushes.Black, 60 + i * 30, 60, 20, 40);
                try { using (var f = new Font(FontFamily.GenericSansSerif, 28)) g.DrawString("Page " + number, f, Brushes.Black, 60, 130); }
                catch { /* no font on this machine: the marks still number the page */ }
            }
            return bmp;
        }
    }
}
