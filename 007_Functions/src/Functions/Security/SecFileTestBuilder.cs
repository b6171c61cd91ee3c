/*
 * Records a connection test as an ordered list of named steps and turns that list into one result.
 * Each StepSync or StepInfo call first asks Skip whether an earlier step failed; if so it only
 * records a Skipped entry, otherwise it runs the step and passes the outcome to Add. Add masks
 * redacted values, marks the builder failed on an Error, and reports the step to Progress and Log.
 * Build reads the collected steps afterwards to choose the summary and, on an error, a short
 * diagnostic id. SecFileTestRunner runs several targets concurrently under a semaphore and stores
 * each result on its batch item.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Functions.Security
{
    /// <summary>
    /// Builds the result of a SecFile connection test step by step. A step that throws is an Error whose message
    /// has every redacted value masked; once a step has failed the later ones are recorded as Skipped. Each step is
    /// reported to the context's Progress and Log. Cancellation is not a failure: it is thrown to the caller.
    /// </summary>
    public sealed class SecFileTestBuilder
    {
        /// <summary>
        /// A null context is replaced by SecFileTestContext.Default(""), so the step methods read
        /// Progress, Log and StepTimeout from whichever context results.
        /// </summary>
        private readonly SecFileTestContext _ctx;
        private readonly string _name;
        /// <summary>
        /// Kept in recording order; Build takes the first Error and the first Warning by this
        /// order.
        /// </summary>
        private readonly List<SecFileTestStep> _steps = new List<SecFileTestStep>();
        /// <summary>
        /// Holds distinct values of at least 3 characters; Add replaces each of them, in insertion
        /// order, in every step message.
        /// </summary>
        private readonly List<string> _redact = new List<string>();
        /// <summary>
        /// Started at construction, so the result's Elapsed also counts the time between steps and
        /// up to the Build call.
        /// </summary>
        private readonly Stopwatch _total = Stopwatch.StartNew();
        /// <summary>
        /// Set by Add on the first Error and never reset, so every later step becomes a Skipped
        /// entry.
        /// </summary>
        private bool _failed;

        public SecFileTestBuilder(SecFileTestContext ctx, string name)
        {
            _ctx = ctx ?? SecFileTestContext.Default("");
            _name = name ?? "";
        }

        /// <summary>Values (secrets, users) that must never show in a step message.</summary>
        public void Redact(params string[] values) => Redact((IEnumerable<string>)values);

        public void Redact(IEnumerable<string> values)
        {
            // A null sequence counts as empty; values shorter than 3 characters are ignored, so a
            // 2-character value such as "ab" stays visible in messages.
            foreach (var v in values ?? Enumerable.Empty<string>())
                if (!string.IsNullOrEmpty(v) && v.Length >= 3 && !_redact.Contains(v)) _redact.Add(v);
        }

        /// <summary>A step that passes unless it throws.</summary>
        public void StepSync(string name, Action action, CancellationToken ct, bool useStepTimeout = true)
        {
            // Runs before the cancellation check, so after a failure a cancelled token still
            // yields Skipped entries instead of throwing.
            if (Skip(name)) return;
            ct.ThrowIfCancellationRequested();
            var sw = Stopwatch.StartNew();
            try
            {
                action();
                Add(name, SecFileTestSeverity.Ok, "OK", sw.Elapsed);
            }
            catch (OperationCanceledException) when (ct.IsCancellationRequested) { throw; }
            catch (Exception ex)
            {
                // Only cancellation of ct itself is rethrown; an OperationCanceledException from
                // any other token lands here and is recorded as an Error.
                Add(name, SecFileTestSeverity.Error, ex.Message, sw.Elapsed);
            }
        }

        /// <summary>
        /// A step that says its own severity and message; with useStepTimeout the step is cancelled after the
        /// context's StepTimeout (and then fails as timed out).
        /// </summary>
        public async Task StepInfo(string name, Func<CancellationToken, Task<(SecFileTestSeverity, string)>> step, CancellationToken ct, bool useStepTimeout = true)
        {
            if (Skip(name)) return;
            ct.ThrowIfCancellationRequested();
            var sw = Stopwatch.StartNew();
            // Linked so that either the caller's cancellation or the step timeout cancels the
            // token the step receives.
            using var cts = CancellationTokenSource.CreateLinkedTokenSource(ct);
            // A zero or negative StepTimeout sets no limit, and the step then runs until it ends
            // or ct is cancelled.
            if (useStepTimeout && _ctx.StepTimeout > TimeSpan.Zero) cts.CancelAfter(_ctx.StepTimeout);
            try
            {
                var (severity, message) = await step(cts.Token).ConfigureAwait(false);
                Add(name, severity, message, sw.Elapsed);
            }
            catch (OperationCanceledException) when (ct.IsCancellationRequested) { throw; }
            catch (OperationCanceledException)
            {
                // Reached when the linked token fired but ct did not, which is treated as the step
                // timeout; the message shows StepTimeout in whole seconds, e.g. 30 for a 30-second
                // limit.
                Add(name, SecFileTestSeverity.Error, $"Sin respuesta en {_ctx.StepTimeout.TotalSeconds:F0} s.", sw.Elapsed);
            }
            catch (Exception ex)
            {
                Add(name, SecFileTestSeverity.Error, ex.Message, sw.Elapsed);
            }
        }

        public SecFileTestResult Build()
        {
            // Precedence is the first Error, then the first Warning, then the last step's message;
            // with no steps at all the summary becomes "<name>: OK".
            var error = _steps.FirstOrDefault(s => s.Severity == SecFileTestSeverity.Error);
            var warning = _steps.FirstOrDefault(s => s.Severity == SecFileTestSeverity.Warning);
            string summary = error != null ? $"{_name}: {error.Name} — {error.Message}"
                : warning != null ? $"{_name}: {warning.Message}"
                : $"{_name}: {(_steps.LastOrDefault()?.Message ?? "OK")}";
            // Eight uppercase hex characters taken from a new GUID, produced only on failure so
            // that the level-1 log line and the returned result share one id.
            string diag = error != null ? Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant() : "";
            if (error != null) _ctx.Log?.Invoke(1, $"SecFiles/Test [{diag}] {summary}");
            return new SecFileTestResult
            {
                Success = error == null,
                Summary = summary,
                Steps = _steps.ToArray(),
                Elapsed = _total.Elapsed,
                DiagnosticId = diag
            };
        }

        private bool Skip(string name)
        {
            if (!_failed) return false;
            // Recorded with zero elapsed time and reported to Progress and Log like any other
            // step.
            Add(name, SecFileTestSeverity.Skipped, "No se ejecutó: falló un paso anterior.", TimeSpan.Zero);
            return true;
        }

        private void Add(string name, SecFileTestSeverity severity, string message, TimeSpan elapsed)
        {
            string text = message ?? "";
            // For example, with "abc123" redacted, "login abc123 failed" becomes "login ***
            // failed".
            foreach (var v in _redact) text = text.Replace(v, "***");
            var step = new SecFileTestStep { Name = name, Severity = severity, Message = text, Elapsed = elapsed };
            _steps.Add(step);
            // Only Error stops later steps; a Warning is recorded and the run continues.
            if (severity == SecFileTestSeverity.Error) _failed = true;
            _ctx.Progress?.Report(step);
            // Errors are logged at level 3 and every other severity at level 5.
            _ctx.Log?.Invoke(severity == SecFileTestSeverity.Error ? 3 : 5, $"SecFiles/Test {_name}: {step}");
        }
    }

    /// <summary>Runs many SecFile tests, at most maxParallel at once, reporting each finished item.</summary>
    public static class SecFileTestRunner
    {
        public sealed class BatchItem
        {
            public string Key { get; set; } = "";
            public ISecFileTestable Target { get; set; }
            public SecFileTestResult Result { get; set; }
        }

        public static async Task RunAsync(IList<BatchItem> items, SecFileTestContext ctx, int maxParallel = 4,
            IProgress<BatchItem> progress = null, CancellationToken ct = default)
        {
            // A maxParallel of 0 or less still allows one test at a time.
            using var gate = new SemaphoreSlim(Math.Max(1, maxParallel));
            // ToList starts every item's task at once; each then waits on the gate, so at most
            // maxParallel tests run together.
            var tasks = (items ?? new List<BatchItem>()).Select(async item =>
            {
                // If cancellation happens while waiting, the throw comes before the try, so no
                // slot that was never taken gets released.
                await gate.WaitAsync(ct).ConfigureAwait(false);
                try
                {
                    ct.ThrowIfCancellationRequested();
                    try { item.Result = await item.Target.TestAsync(ctx, ct).ConfigureAwait(false); }
                    catch (OperationCanceledException) when (ct.IsCancellationRequested) { throw; }
                    catch (Exception ex) { item.Result = new SecFileTestResult { Success = false, Summary = ex.Message }; }
                    // Reported once per finished item, whether it succeeded or failed.
                    progress?.Report(item);
                }
                finally { gate.Release(); }
            }).ToList();
            // Completes when all items have settled; if ct was cancelled, the cancellation
            // surfaces here.
            await Task.WhenAll(tasks).ConfigureAwait(false);
        }
    }
}
