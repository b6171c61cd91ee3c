// Stand-in for NAPS2.Sdk (scanning through TWAIN/WIA/SANE), which no package registry serves here; a scanner is a
// device. NAPS2 drives TWAIN sources: this stand-in lists and scans the simulated TWAIN source of the NTwain stand-in
// (NTwain.StandInScanner, stubs/NTwain.cs), one generated page per sheet of its feeder. Called members only.
using System.Drawing;
using NAPS2.Images;
using NTwain;

namespace NAPS2.Images
{
    public abstract class ImageContext : IDisposable { public virtual void Dispose() { } }

    /// <summary>A scanned page as NAPS2 hands it over; the caller disposes it.</summary>
    public sealed class ProcessedImage : IDisposable
    {
        internal ProcessedImage(Bitmap image) { Image = image; }
        internal Bitmap Image { get; private set; }
        public void Dispose() { Image?.Dispose(); Image = null; }
    }
}

namespace NAPS2.Images.Gdi
{
    public class GdiImageContext : ImageContext
    {
        public Bitmap RenderToBitmap(ProcessedImage image) => new Bitmap(image.Image ?? throw new ObjectDisposedException(nameof(ProcessedImage)));
    }
}

namespace NAPS2.Scan.Exceptions
{
    public class ScanDriverException : Exception { public ScanDriverException(string message) : base(message) { } }
}

namespace NAPS2.Scan
{
    public enum Driver { Default = 0, Wia = 1, Twain = 2, Apple = 3, Sane = 4, Escl = 5 }
    public enum TwainTransferMode { Native = 0, Memory = 1 }

    public class ScanDevice
    {
        public ScanDevice(Driver driver, string id, string name) { Driver = driver; ID = id; Name = name; }
        public Driver Driver { get; }
        public string ID { get; }
        public string Name { get; }
    }

    public class TwainOptions
    {
        public TwainTransferMode TransferMode { get; set; }
        public bool ShowProgress { get; set; }
    }

    public class ScanOptions
    {
        public Driver Driver { get; set; }
        public ScanDevice Device { get; set; }
        public bool UseNativeUI { get; set; }
        public IntPtr DialogParent { get; set; }
        public bool MaxQuality { get; set; }
        public TwainOptions TwainOptions { get; } = new TwainOptions();
    }

    public class ScanningContext : IDisposable
    {
        public ScanningContext(ImageContext imageContext) { ImageContext = imageContext; }
        public ImageContext ImageContext { get; }
        /// <summary>NAPS2 runs 32-bit TWAIN in a worker process on Windows; the stand-in source needs none.</summary>
        public void SetUpWin32Worker() { }
        public void Dispose() => ImageContext?.Dispose();
    }

    public class ScanController
    {
        public ScanController(ScanningContext scanningContext) { }

        public Task<List<ScanDevice>> GetDeviceList(ScanOptions options) => GetDeviceList(options.Driver);

        /// <summary>Only the TWAIN driver (or the default one) finds the stand-in source.</summary>
        public Task<List<ScanDevice>> GetDeviceList(Driver driver) => Task.FromResult(
            driver == Driver.Twain || driver == Driver.Default
                ? new List<ScanDevice> { new ScanDevice(Driver.Twain, StandInScanner.SourceName, StandInScanner.SourceName) }
                : new List<ScanDevice>());

        public async IAsyncEnumerable<ProcessedImage> Scan(ScanOptions options, CancellationToken cancelToken = default)
        {
            if (options.Device?.ID != StandInScanner.SourceName)
                throw new NAPS2.Scan.Exceptions.ScanDriverException("Device not found: " + options.Device?.Name);
            for (int n = 1; n <= StandInScanner.Sheets; n++)
            {
                await Task.Delay(StandInScanner.MsPerSheet, cancelToken);
                yield return new ProcessedImage(StandInScanner.MakePage(n));
            }
        }
    }
}
