/*
 * Runs one scan at a time through an ordered list of scanner providers and re-raises their events
 * as its own. ScanAsync validates the request, then scans under the single-permit _scanGate,
 * either directly for an STA caller or on a new background STA thread whose outcome completes the
 * returned task. ScanInternalAsync opens, acquires from and closes each available provider in
 * turn, and returns the first success or a cancellation.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Threading.Tasks;
using App.ConcurrencyDemo;

namespace Functions.Scanning.Native
{
	public sealed class ScannerOrchestrator
	{
		/// <summary>
		/// The providers are copied, so their order is fixed at construction.
		/// </summary>
		private readonly IReadOnlyList<IScannerProvider> _providers;
		private readonly IScanLogger _logger;
		/// <summary>
		/// A single permit: on either path, concurrent ScanAsync calls wait until the running scan
		/// releases it.
		/// </summary>
		private readonly SemaphoreSlim _scanGate = new SemaphoreSlim(1, 1);

		public ScannerOrchestrator(
			IEnumerable<IScannerProvider> providers,
			IScanLogger logger)
		{
			_providers = new List<IScannerProvider>(providers);
			_logger = logger;

			foreach (IScannerProvider provider in _providers)
			{
				provider.PageReceived += HandlePageReceived;
				provider.ScanStarted += HandleScanStarted;
				provider.ScanCompleted += HandleScanCompleted;
				provider.ScanWarning += HandleScanWarning;
			}
		}

		public event EventHandler<ScanPageReceivedEventArgs> PageReceived;
		public event EventHandler<ScanLifecycleEventArgs> ScanStarted;
		public event EventHandler<ScanLifecycleEventArgs> ScanCompleted;
		public event EventHandler<ScanWarningEventArgs> ScanWarning;

		public Task<ScanResult> ScanAsync(
			ScanRequest request,
			IntPtr ownerHandle,
			CancellationToken cancellationToken = default)
		{
			// An invalid request throws synchronously, before any task or thread is created.
			request.Validate();

			bool isSta = Thread.CurrentThread.GetApartmentState() == ApartmentState.STA;
			if (isSta)
			{
				// Already on an STA thread – call directly.
				return ScanGatedAsync(request, ownerHandle, cancellationToken);
			}

			// Not on an STA thread: spawn a dedicated STA thread and marshal the result back.
			var tcs = new TaskCompletionSource<ScanResult>(
				TaskCreationOptions.RunContinuationsAsynchronously);

			var staThread = new Thread(() =>
			{
				try
				{
					LogBridge.Verbose("Spawning dedicated STA thread for TWAIN.");
					// Wait comes before the try, so Release follows only a permit that was
					// acquired; cancellation while waiting reaches the outer catch and faults the
					// task.
					_scanGate.Wait(cancellationToken);
					ScanResult result;
					try
					{
						// GetResult blocks this thread until the scan finishes and rethrows the
						// original exception rather than an AggregateException.
						result = ScanInternalAsync(request, ownerHandle, cancellationToken)
							.GetAwaiter()
							.GetResult();
					}
					finally
					{
						_scanGate.Release();
					}

					// RunContinuationsAsynchronously keeps the caller's continuations from running
					// inline on this worker thread.
					tcs.SetResult(result);
				}
				catch (Exception ex)
				{
					LogBridge.Error("STA worker thread failed.", ex);
					// SetException faults the task even for a cancellation, so awaiting it
					// rethrows the exception instead of reporting Canceled.
					tcs.SetException(ex);
				}
			});

			staThread.SetApartmentState(ApartmentState.STA);
			staThread.IsBackground = true;
			staThread.Name = "TWAIN-STA";
			staThread.Start();

			return tcs.Task;
		}

		private async Task<ScanResult> ScanGatedAsync(
			ScanRequest request,
			IntPtr ownerHandle,
			CancellationToken cancellationToken)
		{
			// If cancellation throws here, the throw happens before the try, so no permit is
			// released that was never taken.
			await _scanGate.WaitAsync(cancellationToken).ConfigureAwait(false);
			try
			{
				return await ScanInternalAsync(request, ownerHandle, cancellationToken)
					.ConfigureAwait(false);
			}
			finally
			{
				_scanGate.Release();
			}
		}

		public async Task<ScanResult> ScanInternalAsync(
			ScanRequest request,
			IntPtr ownerHandle,
			CancellationToken cancellationToken = default)
		{
			// A 32-digit hex id tags this call's log lines and its result across every provider
			// tried.
			var correlationId = Guid.NewGuid().ToString("N");
			LogBridge.Verbose(
				$"ScanInternalAsync start. PageCount={request.PageCount} Dpi={request.ResolutionDpi} Mode={request.PixelMode} Duplex={request.Duplex} Feeder={request.UseFeeder} UI={request.ShowUi}",
				correlationId);

			foreach (IScannerProvider provider in _providers)
			{
				if (!provider.IsAvailable())
				{
					LogBridge.Warn("Provider unavailable: " + provider.Name, correlationId);
					continue;
				}

				// Both are reset for each provider; a non-null successfulResult after the finally
				// ends the loop.
				ProviderOpenResult open = null;
				ScanResult successfulResult = null;

				try
				{
					try
					{
						LogBridge.Info("Opening provider " + provider.Name + ".", correlationId);
						open = await provider.OpenAsync(
							request,
							ownerHandle,
							correlationId,
							cancellationToken)
						.ConfigureAwait(false);

						// A failed or context-less open moves on to the next provider; continue
						// still runs the finally, which closes any context that was returned.
						if (!open.Succeeded || open.Context == null)
						{
							LogBridge.Warn(
								"Provider " + provider.Name + " failed to open: " + open.Message,
								correlationId);
							continue;
						}

						// The context is passed to CloseAsync in finally and disposed after
						// close.
						ScanResult result = await provider.AcquireAsync(
							open.Context,
							correlationId,
							cancellationToken)
						.ConfigureAwait(false);

						LogBridge.Verbose(
							$"Provider {provider.Name} finished. Status={result.Status} Pages={result.Pages.Count}",
							correlationId);

						// Only a success stops the search; a failed result frees its bitmaps and
						// the next provider is tried.
						if (result.Succeeded)
						{
							// The caller owns result.Pages[].Image – no disposal here.
							successfulResult = result;
						}
						else
						{
							// On failure, clean up any partial images so we don't leak GDI handles.
							DisposePages(result.Pages);
						}
					}
					catch (OperationCanceledException ex)
					{
						// Cancellation is stored as the result, so it is returned at once and no
						// further provider is tried.
						LogBridge.Warn("Scan cancelled in provider " + provider.Name + ".", correlationId);
						successfulResult = ScanResult.Fail(
							ScanStatus.Cancelled,
							provider.Name,
							correlationId,
							"The scan operation was cancelled.",
							ex);
					}
					catch (Exception ex)
					{
						// Other exceptions are logged to both sinks and leave successfulResult
						// null, so the next provider is tried.
						_logger.Error(
							"Unexpected provider failure in " + provider.Name + ".",
							correlationId,
							ex);
						LogBridge.Error(
							"Unexpected failure in provider " + provider.Name + ".",
							ex,
							correlationId);
					}
				}
				finally
				{
					// Close runs whenever a context exists, even after AcquireAsync threw; a
					// failure in close is only logged.
					if (open?.Context != null)
					{
						try
						{
							LogBridge.Info("Closing provider " + provider.Name + ".", correlationId);
							await provider.CloseAsync(open.Context, correlationId)
								.ConfigureAwait(false);
						}
						catch (Exception ex)
						{
							_logger.Error(
								"Provider close failed: " + provider.Name,
								correlationId,
								ex);
							LogBridge.Error(
								"Provider close failed: " + provider.Name,
								ex,
								correlationId);
						}
						finally
						{
							// Disposal follows close even when close threw, but only for an open
							// that reported success.
							if (open.Succeeded)
							{
								open.Context.Dispose();
							}
						}
					}
				}

				if (successfulResult != null)
				{
					return successfulResult;
				}
			}

			// Reached when no provider succeeded or was cancelled; the result names its provider
			// "NONE".
			LogBridge.Debug("No provider could complete the scan.", correlationId);

			return ScanResult.Fail(
				ScanStatus.ProviderUnavailable,
				"NONE",
				correlationId,
				"No provider could complete the scan.");
		}

		/// <summary>
		/// Disposes all Bitmaps inside the supplied pages list.
		/// Only called on the failure path where the caller
		/// never received the images.
		/// </summary>
		private static void DisposePages(IReadOnlyList<ScannedPage> pages)
		{
			// A disposal error on one page is ignored, so the remaining bitmaps are still
			// released.
			if (pages == null) return;
			for (int i = 0; i < pages.Count; i++)
			{
				try { pages[i].Image?.Dispose(); }
				catch { /* best-effort */ }
			}
		}

		private void HandlePageReceived(object sender, ScanPageReceivedEventArgs e)
		{
			// The forwarding handlers put the orchestrator in place of the sender; the event args
			// still carry ProviderName.
			PageReceived?.Invoke(this, e);
		}

		private void HandleScanStarted(object sender, ScanLifecycleEventArgs e)
		{
			ScanStarted?.Invoke(this, e);
		}

		private void HandleScanCompleted(object sender, ScanLifecycleEventArgs e)
		{
			ScanCompleted?.Invoke(this, e);
		}

		private void HandleScanWarning(object sender, ScanWarningEventArgs e)
		{
			ScanWarning?.Invoke(this, e);
		}
	}
}
