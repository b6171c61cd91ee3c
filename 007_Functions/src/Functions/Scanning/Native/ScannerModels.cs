/*
 * Defines the contract a scanner backend implements and the enums it reports with. OpenAsync takes
 * the request and an owner window handle. AcquireAsync and CloseAsync then work on a
 * ProviderContext. Each call carries a correlation id, which the logger methods also take, so one
 * scan's entries can be linked. Events announce scan start, each received page, warnings and
 * completion. IsAvailable lets a caller check a provider before opening it.
 */
namespace Functions.Scanning.Native;

public enum DsmKind
{
    Unknown = 0,
    TwainWorkingGroup = 1,
    LegacyWindows = 2
}

public enum ScanStatus
{
    Success = 0,
    Cancelled = 1,
    DeviceBusy = 2,
    DeviceOffline = 3,
    CapabilityRejected = 4,
    TransferFailed = 5,
    InitializationFailed = 6,
    Timeout = 7,
    UnexpectedError = 8,
    ProviderUnavailable = 9
}

public enum PixelMode
{
    Default = 0,
    BlackAndWhite = 1,
    Gray = 2,
    RgbColor = 3
}

public interface IScannerProvider
{
    string Name { get; }

    event EventHandler<ScanPageReceivedEventArgs> PageReceived;
    event EventHandler<ScanLifecycleEventArgs> ScanStarted;
    event EventHandler<ScanLifecycleEventArgs> ScanCompleted;
    event EventHandler<ScanWarningEventArgs> ScanWarning;

    bool IsAvailable();

    /// <summary>
    /// Returns a ProviderOpenResult rather than a context directly.
    /// </summary>
    Task<ProviderOpenResult> OpenAsync(
        ScanRequest request,
        nint ownerHandle,
        string correlationId,
        CancellationToken cancellationToken);

    Task<ScanResult> AcquireAsync(
        ProviderContext context,
        string correlationId,
        CancellationToken cancellationToken);

    Task CloseAsync(ProviderContext context, string correlationId);
}

public interface IScanLogger
{
    void Info(
        string message,
        string correlationId,
        IReadOnlyDictionary<string, object?>? data = null);

    void Warn(
        string message,
        string correlationId,
        IReadOnlyDictionary<string, object?>? data = null);

    /// <summary>
    /// Error is the only level that requires an exception; the data dictionary is optional on all
    /// three.
    /// </summary>
    void Error(
        string message,
        string correlationId,
        Exception ex,
        IReadOnlyDictionary<string, object?>? data = null);
}
