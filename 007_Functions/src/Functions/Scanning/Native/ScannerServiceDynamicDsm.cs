/*
 * Wraps a ScannerOrchestrator built with a single DynamicNativeTwainProvider and shares one logger
 * between both. The orchestrator's four events are re-raised with this service as sender. Scanning
 * goes straight to the orchestrator.
 */
using System.Threading;
using System.Threading.Tasks;

namespace Functions.Scanning.Native;

public sealed class ScannerServiceDynamicDsm
{
    private readonly ScannerOrchestrator _orchestrator;

    public ScannerServiceDynamicDsm(IScanLogger? logger = null)
    {
        // Without a logger, a TraceScanLogger is used.
        var log = logger ?? new TraceScanLogger();
        _orchestrator = new ScannerOrchestrator(new IScannerProvider[] { new DynamicNativeTwainProvider(log) }, log);
        // The lambdas substitute this as sender, and ?. lets each event fire when nobody has
        // subscribed.
        _orchestrator.PageReceived += (s, e) => PageReceived?.Invoke(this, e);
        _orchestrator.ScanStarted += (s, e) => ScanStarted?.Invoke(this, e);
        _orchestrator.ScanCompleted += (s, e) => ScanCompleted?.Invoke(this, e);
        _orchestrator.ScanWarning += (s, e) => ScanWarning?.Invoke(this, e);
    }

    public event System.EventHandler<ScanPageReceivedEventArgs>? PageReceived;
    public event System.EventHandler<ScanLifecycleEventArgs>? ScanStarted;
    public event System.EventHandler<ScanLifecycleEventArgs>? ScanCompleted;
    public event System.EventHandler<ScanWarningEventArgs>? ScanWarning;

    /// <summary>
    /// Returns the orchestrator's task without awaiting it.
    /// </summary>
    public Task<ScanResult> ScanAsync(ScanRequest request, nint ownerHandle, CancellationToken cancellationToken = default)
        => _orchestrator.ScanAsync(request, ownerHandle, cancellationToken);
}
