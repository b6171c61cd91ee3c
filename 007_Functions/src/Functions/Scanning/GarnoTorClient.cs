using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Functions.Scanning
{
    public static class GarnoTorClient
    {
        private const int ClientTimeoutGraceSeconds = 30;
        private const int CancelGraceMs = 3000;

        public class ScanWorkerResult
        {
            public string status { get; set; }
            public DateTime startedUtc { get; set; }
            public DateTime updatedUtc { get; set; }
            public int exitCode { get; set; }
            public string outputDirectory { get; set; }
            public List<object> pages { get; set; }
            public List<ScanWorkerError> errors { get; set; }
            public List<string> logs { get; set; }

            [JsonIgnore]
            public bool Success { get; set; }

            [JsonIgnore]
            public string Error { get; set; } = "";

            [JsonIgnore]
            public int PageCount => pages?.Count ?? 0;
        }

        public class ScanWorkerError
        {
            public string code { get; set; }
            public string message { get; set; }
            public DateTime createdUtc { get; set; }
        }

        public sealed class ScanWorkerPage
        {
            public int Number { get; set; }
            public string Path { get; set; } = "";
            public int Width { get; set; }
            public int Height { get; set; }
            public DateTime CreatedUtc { get; set; }
        }

        public static async Task<ScanWorkerResult> RunScanWorkerAndMonitorAsync(
            string workerExePath,
            string outputDirectory,
            string sourceName,
            bool sourceShowSelect,
            Action<string> onImageReady,
            bool showUi = true,
            bool pumpMessages = true,
            int pagesToScan = -1,
            string imageFormat = "tif",
            int timeoutSeconds = 600,
            CancellationTokenSource cancellationTokenSource = null,
            Form winForm = null,
            bool useCustomCap = false,
            int transferMode = 0,
            int compressionMode = 0,
            int pixelType = 0)
        {
            // This is the highest page number handed to the callback so far. Page numbering starts
            // at 1.
            int lastDeliveredPage = 0;

            var cancellationToken = cancellationTokenSource?.Token ?? CancellationToken.None;

            if (string.IsNullOrWhiteSpace(workerExePath))
            {
                return Fail("InvalidConfig", "Worker exe path is empty.");
            }

            if (!File.Exists(workerExePath))
            {
                return Fail("InvalidConfig", "Worker exe not found: " + workerExePath);
            }

            if (string.IsNullOrWhiteSpace(outputDirectory))
            {
                return Fail("InvalidConfig", "Output directory is empty.");
            }

            if (onImageReady == null)
            {
                return Fail("InvalidConfig", "onImageReady callback is null.");
            }

            if (string.IsNullOrWhiteSpace(imageFormat))
                imageFormat = "tif";
            // The extension is stored without a leading dot because page names are built as
            // "page_NNNNN." + ext.
            imageFormat = imageFormat.Trim().TrimStart('.');

            Directory.CreateDirectory(outputDirectory);

            string resultJson = Path.Combine(outputDirectory, "scan_result.json");
            string cancelFile = Path.Combine(outputDirectory, "cancel.req");

            // A result file left from an earlier run would be read as this run's terminal status,
            // so it is removed before the worker starts. A failure here is not caught and is
            // thrown to the caller.
            if (File.Exists(resultJson))
            {
                File.Delete(resultJson);
                TRACE("Old result json deleted: " + resultJson, TraceLevel: 5);
            }

            // A leftover cancel request would make the new worker stop straight away.
            if (File.Exists(cancelFile))
            {
                try { File.Delete(cancelFile); } catch { }
            }

            // Paths are compared case-insensitively, in line with Windows file names.
            var delivered = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            ProcessStartInfo psi = new ProcessStartInfo
            {
                FileName = workerExePath,
                ArgumentList =
                {
                    "--out", outputDirectory,
                    "--source", sourceName ?? "",
                    "--sourceshowselect", sourceShowSelect.ToString().ToLowerInvariant(),
                    "--ui", showUi.ToString().ToLowerInvariant(),
                    "--pump", pumpMessages.ToString().ToLowerInvariant(),
                    "--pages", pagesToScan.ToString(),
                    "--format", imageFormat,
                    "--timeout", timeoutSeconds.ToString(),
                    "--cancel-file", cancelFile,
                    "--use-custom-cap", useCustomCap.ToString().ToLowerInvariant(),
                    "--transfer-mode", transferMode.ToString(),
                    "--compression", compressionMode.ToString(),
                    "--pixel-type", pixelType.ToString()
                },
                UseShellExecute = false,
                CreateNoWindow = true,
                WorkingDirectory = Path.GetDirectoryName(workerExePath) ?? AppDomain.CurrentDomain.BaseDirectory
            };

            TRACE("Starting scanner worker: " + psi.FileName + " " + string.Join(" ", psi.ArgumentList), TraceLevel: 5);

            Process process = null;

            try
            {
                process = Process.Start(psi);

                if (process == null)
                {
                    return Fail("StartFailed", "Could not start scanner worker.");
                }

                TRACE($"Scanner worker started. PID={process.Id}", TraceLevel: 5);

                DateTime startedUtc = DateTime.UtcNow;
                // The client limit is longer than the worker's own timeout, so the worker can time
                // out and write its result first. For example, 600 s plus 30 s gives 630 s.
                int maxRuntimeSeconds = timeoutSeconds + ClientTimeoutGraceSeconds;

                while (true)
                {
                    DeliverReadyImages(
                        outputDirectory,
                        imageFormat,
                        delivered,
                        onImageReady,
                        ref lastDeliveredPage,
                        winForm);

                    if (cancellationToken.IsCancellationRequested)
                    {
                        TRACE("Cancellation requested. Writing cancel file for graceful stop.", TraceLevel: 1);

                        // The worker is asked to stop through the cancel file and gets
                        // CancelGraceMs to exit. Only after that is it killed, together with its
                        // process tree.
                        await RequestGracefulShutdownAsync(process, cancelFile);

                        DeliverReadyImages(
                            outputDirectory,
                            imageFormat,
                            delivered,
                            onImageReady,
                            ref lastDeliveredPage,
                            winForm);

                        return Fail("Cancelled", "Scanner worker monitoring was cancelled.");
                    }

                    // A worker that exits before writing any result file is treated as a crash.
                    // Images already on disk are still handed over before returning.
                    if (!File.Exists(resultJson) && (process == null || process.HasExited))
                    {
                        TRACE("Scanner worker closed unexpectedly.", TraceLevel: 1);

                        DeliverReadyImages(
                            outputDirectory,
                            imageFormat,
                            delivered,
                            onImageReady,
                            ref lastDeliveredPage,
                            winForm);

                        return Fail("Cancelled", "Scanner worker closed unexpectedly");
                    }

                    if (File.Exists(resultJson))
                    {
                        // The delivered count is passed only so that a mismatch with the worker's
                        // page list can be logged during normalisation.
                        ScanWorkerResult currentResult = await ReadResultWithRetryAsync(resultJson, delivered.Count, cancellationToken);

                        // A null result never reaches this check as null, because
                        // ReadResultWithRetryAsync returns a Fail result after its retries. That
                        // Fail status is not one of the worker's terminal statuses, so the loop
                        // keeps polling.
                        if (currentResult != null && !IsTerminalStatus(currentResult.status))
                        {
                            TRACE("Scanner worker in progress: " + currentResult.status, TraceLevel: 5);

                            DeliverReadyImages(
                                outputDirectory,
                                imageFormat,
                                delivered,
                                onImageReady,
                                ref lastDeliveredPage,
                                winForm);

                            // The result file can show an in-progress status after the worker has
                            // died. Without this check the loop would wait on a status that never
                            // changes until the client timeout.
                            if (process == null || process.HasExited)
                            {
                                TRACE("Scanner worker closed unexpectedly.", TraceLevel: 1);

                                DeliverReadyImages(
                                    outputDirectory,
                                    imageFormat,
                                    delivered,
                                    onImageReady,
                                    ref lastDeliveredPage,
                                    winForm);

                                return Fail("Cancelled", "Scanner worker closed unexpectedly");
                            }

                            await Task.Delay(300, cancellationToken);
                            continue;
                        }

                        TRACE("Scanner worker checking pending images", TraceLevel: 5);

                        // The page list in the result decides how many pages to wait for. When the
                        // list is empty, the pages already delivered count as all of them, so the
                        // wait returns at once.
                        int expectedPages = currentResult.PageCount > 0
                            ? currentResult.PageCount
                            : delivered.Count;

                        // The getter and setter lambdas share the local counter with the wait
                        // helper, because a ref parameter cannot be captured across an await.
                        bool orderedDeliveryOk = await WaitUntilExpectedPagesDeliveredAsync(
                            outputDirectory,
                            imageFormat,
                            delivered,
                            onImageReady,
                            page => lastDeliveredPage = page,
                            () => lastDeliveredPage,
                            expectedPages,
                            cancellationToken,
                            winForm);

                        if (!orderedDeliveryOk)
                        {
                            TRACE($"Scanner worker: not all expected pages were delivered. Expected={expectedPages} Delivered={delivered.Count}", TraceLevel: 1);
                        }

                        // Normalisation is run again with the final delivered count, so that the
                        // mismatch check reflects pages delivered during the wait.
                        NormalizeResult(currentResult, delivered.Count);

                        TRACE($"Scanner worker completed. Success={currentResult.Success} Status={currentResult.status} ExpectedPages={expectedPages} Delivered={delivered.Count} Error={currentResult.Error}", currentResult.Success && orderedDeliveryOk ? 5 : 1);

                        return currentResult;
                    }

                    // This runs only while no result file exists, so this exit branch is reached
                    // when the worker exits between the earlier check and this one.
                    if (process.HasExited)
                    {
                        TRACE($"Scanner worker exited. ExitCode={process.ExitCode}", process.ExitCode == 0 ? 5 : 1);

                        // The short pause gives the worker's last file writes time to appear
                        // before the final delivery pass and the result-file check.
                        await Task.Delay(500, cancellationToken);

                        DeliverReadyImages(
                            outputDirectory,
                            imageFormat,
                            delivered,
                            onImageReady,
                            ref lastDeliveredPage,
                            winForm);

                        if (File.Exists(resultJson))
                        {
                            ScanWorkerResult finalResult = await ReadResultWithRetryAsync(resultJson, delivered.Count, cancellationToken);

                            int expectedPages = finalResult.PageCount > 0
                                ? finalResult.PageCount
                                : delivered.Count;

                            bool orderedDeliveryOk = await WaitUntilExpectedPagesDeliveredAsync(
                                outputDirectory,
                                imageFormat,
                                delivered,
                                onImageReady,
                                page => lastDeliveredPage = page,
                                () => lastDeliveredPage,
                                expectedPages,
                                cancellationToken,
                                winForm);

                            NormalizeResult(finalResult, delivered.Count);

                            TRACE($"Worker result read after exit. Success={finalResult.Success} Status={finalResult.status} ExpectedPages={expectedPages} Delivered={delivered.Count} Error={finalResult.Error}", finalResult.Success && orderedDeliveryOk ? 5 : 1);

                            return finalResult;
                        }

                        return Fail("WorkerExitedWithoutResult", $"Scanner worker exited with code {process.ExitCode} and did not create scan_result.json.");
                    }

                    if ((DateTime.UtcNow - startedUtc).TotalSeconds > maxRuntimeSeconds)
                    {
                        TRACE($"Scanner worker exceeded client timeout ({maxRuntimeSeconds}s). Attempting graceful stop, then kill.", TraceLevel: 1);

                        await RequestGracefulShutdownAsync(process, cancelFile);

                        return Fail("Timeout", $"Scanner worker timeout after {maxRuntimeSeconds} seconds (client-side).");
                    }

                    await Task.Delay(300, cancellationToken);
                }
            }
            catch (OperationCanceledException)
            {
                TRACE("Scanner worker monitoring cancelled.", 1);

                await RequestGracefulShutdownAsync(process, cancelFile);

                return Fail("Cancelled", "Scanner worker monitoring was cancelled.");
            }
            catch (Exception ex)
            {
                TRACE($"RunScanWorkerAndMonitorAsync.Err: {ex}", TraceLevel: 1);

                // A general failure kills the worker at once, with no graceful wait.
                KillProcessSafe(process);

                return Fail("Exception", ex.Message);
            }
            finally
            {
                // The cancel file is removed in every exit path, so that the next run in the same
                // folder does not start out cancelled.
                try { process?.Dispose(); } catch { }

                try
                {
                    if (cancelFile != null && File.Exists(cancelFile))
                    {
                        File.Delete(cancelFile);
                    }
                }
                catch { }
            }
        }

        public static bool RequestShutdownWithFile(string cancelFile)
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(cancelFile))
                {
                    // The file content is only a timestamp. The file's presence is what signals
                    // the request.
                    File.WriteAllText(cancelFile, DateTime.UtcNow.ToString("O"));
                }

                // A blank path writes nothing but still returns true.
                return true;
            }
            catch (Exception ex) {
                TRACE("RequestGracefulShutdownAsync.Err: " + ex.Message, TraceLevel: 1);
                return false;
            }
        }

        /// <summary>
        /// Initiates a graceful shutdown of the worker process by requesting it to quit and waiting for it to exit.
        /// If the process does not exit within a certain time frame, it will be forcefully killed.
        /// </summary>
        /// <param name="process">The process to shut down.</param>
        private static async Task RequestGracefulShutdownAsync(Process process, string cancelFile)
        {
            if (process == null)
            {
                return;
            }

            try
            {
                RequestShutdownWithFile(cancelFile);

                Stopwatch sw = Stopwatch.StartNew();

                // Polling stops as soon as the worker exits. If it is still running after
                // CancelGraceMs, it falls through to the kill.
                while (sw.ElapsedMilliseconds < CancelGraceMs)
                {
                    if (process.HasExited)
                    {
                        return;
                    }

                    await Task.Delay(150);
                }
            }
            catch (Exception ex) {
                TRACE("RequestGracefulShutdownAsync.Err: " + ex.Message, TraceLevel: 1);
            }

            KillProcessSafe(process);
        }

        /// <summary>
        /// Waits until all expected pages have been delivered. It gives priority to delivering any newly ready images before
        /// checking for completion, and will only time out if no new images have been delivered and the timeout duration has passed.
        /// </summary>
        /// <param name="delivered">The set of file paths that have been delivered.</param>
        /// <param name="outputDirectory">The output directory for scanned images.</param>
        /// <param name="imageFormat">The format of the scanned images (e.g., "tif", "bmp", "jpg").</param>
        /// <param name="onImageReady">The callback to invoke for each delivered image file.</param>
        /// <returns>True if all expected images were delivered; otherwise, false.</returns>
        private static async Task<Boolean> WaitUntilExpectedPagesDeliveredAsync(
                string outputDirectory,
                string imageFormat,
                HashSet<string> delivered,
                Action<string> onImageReady,
                Action<int> setLastDeliveredPage,
                Func<int> getLastDeliveredPage,
                int expectedPages,
                CancellationToken cancellationToken,
                Form winForm)
        {
            var startedUtc = DateTime.UtcNow;

            while (delivered.Count < expectedPages)
            {
                cancellationToken.ThrowIfCancellationRequested();

                int lastDeliveredPage = getLastDeliveredPage();

                DeliverReadyImages(
                    outputDirectory,
                    imageFormat,
                    delivered,
                    onImageReady,
                    ref lastDeliveredPage,
                    winForm);

                setLastDeliveredPage(lastDeliveredPage);

                if (delivered.Count >= expectedPages)
                {
                    return true;
                }

                // The 30-second limit counts from the start of the wait, not from the last
                // delivery. A slow but steady stream of pages can still return false.
                if ((DateTime.UtcNow - startedUtc).TotalSeconds > 30)
                {
                    return false;
                }

                await Task.Delay(200, cancellationToken);
            }

            return true;
        }

        /// <summary>
        /// Delivers any newly ready image files in the specified output directory by invoking the provided callback. It maintains a record 
        /// of already delivered files in the '<paramref name="delivered"/>' set to prevent duplicate deliveries. 
        /// The method processes files in order, starting from the next expected page number, and will stop if a file is missing or not ready, 
        /// to ensure that images are delivered in the correct sequence. This allows for real-time processing of scanned images as they become available, 
        /// while ensuring that no image is missed or processed multiple times.
        /// </summary>
        /// <param name="outputDirectory"></param>
        /// <param name="imageFormat"></param>
        /// <param name="delivered"></param>
        /// <param name="onImageReady"></param>
        /// <param name="lastDeliveredPage"></param>
        private static void DeliverReadyImages(
            string outputDirectory,
            string imageFormat,
            HashSet<string> delivered,
            Action<string> onImageReady,
            ref int lastDeliveredPage,
            Form winForm)
        {
            try
            {
                string ext = imageFormat.TrimStart('.');

                while (true)
                {
                    int nextPage = lastDeliveredPage + 1;
                    // Page files are named from a running counter, not listed from the folder, so
                    // page N+1 is never delivered before page N. For example, with
                    // lastDeliveredPage 4 and format "tif" the name is "page_00005.tif".
                    string pageFileName = $"page_{nextPage:00000}.{ext}";
                    string filePath = Path.Combine(outputDirectory, pageFileName);

                    // A missing next page stops the pass even if later pages already exist. They
                    // are delivered on a later pass once the gap is filled, which keeps strict
                    // order.
                    if (!File.Exists(filePath))
                    {
                        break;
                    }

                    // A path that was already delivered only moves the counter forward. This lets
                    // a caller that passes a stale lastDeliveredPage catch up without calling the
                    // callback twice.
                    if (delivered.Contains(filePath))
                    {
                        lastDeliveredPage = nextPage;
                        continue;
                    }

                    // A page that is still locked or zero-length ends the pass instead of being
                    // skipped, so the next pass retries the same page number.
                    if (!IsFileReady(filePath))
                    {
                        TRACE("Image not ready yet: " + filePath, TraceLevel: 5);
                        break;
                    }

                    try
                    {
                        // The callback runs on the form's thread when one is given and a marshal
                        // is needed. Invoke blocks until the callback returns, so pages reach the
                        // UI one at a time and in order.
                        if (winForm != null && winForm.InvokeRequired) { 
                            winForm.Invoke(new Action(() => onImageReady(filePath)));
                        }
                        else { 
                            onImageReady(filePath);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A throwing callback leaves the page out of the delivered set and the
                        // counter unchanged, so the same page is offered again on the next pass.
                        TRACE($"onImageReady threw for file '{filePath}': {ex}", TraceLevel: 1);
                        break;
                    }

                    // The page is only marked delivered after the callback has returned without
                    // throwing.
                    delivered.Add(filePath);
                    lastDeliveredPage = nextPage;

                    TRACE($"Image delivered in strict order. Page={nextPage} File={filePath}", TraceLevel: 5);
                }
            }
            catch (Exception ex)
            {
                TRACE($"DeliverReadyImages.Err: {ex}", TraceLevel: 1);
                // Errors outside the callback are logged and rethrown. In the monitor they end up
                // in the general exception handler, which kills the worker.
                throw;
            }
        }

        /// <summary>
        /// Reads the contents of the specified file using shared-access mode to allow concurrent processes to read without locking issues.
        /// This method is useful for checking the status or result file that may be
        /// written by another process while the worker is running, ensuring it can be read without exclusive file access conflicts.
        /// </summary>
        /// <param name="filePath">The full path to the JSON file containing the worker's results.</param>
        /// <returns>The contents of the file as a string.</returns>
        private static string ReadFileWithSharedAccess(string filePath)
        {
            using (var stream = new FileStream(
                   filePath,
                   FileMode.Open,
                   FileAccess.Read,
                   FileShare.ReadWrite | FileShare.Delete))
            using (var reader = new StreamReader(stream))
            {
                return reader.ReadToEnd();
            }
        }

        /// <summary>
        /// Reads the result JSON file written by the worker, retrying up to 50 times with a 200ms delay between attempts.
        /// The method gracefully handles transient I/O errors or JSON parsing issues that may occur if the file is
        /// being written at the time of reading. If the file cannot be successfully read after all retries, it returns a failure result indicating the issue.
        /// </summary>
        /// <param name="path">The full path to the result JSON file.</param>
        /// <param name="deliveredPages">The number of pages that have been delivered so far.</param>
        /// <param name="cancellationToken">A token to monitor for cancellation requests.</param>
        /// <returns>A ScanWorkerResult object containing the parsed result or an error description.</returns>
        private static async Task<ScanWorkerResult> ReadResultWithRetryAsync(string path, int deliveredPages, CancellationToken cancellationToken)
        {
            // The loop makes at most 50 attempts with 200 ms between them, which is roughly 10
            // seconds, while the worker may still be writing the file.
            for (int i = 0; i < 50; i++)
            {
                cancellationToken.ThrowIfCancellationRequested();

                try
                {
                    if (!IsFileReady(path))
                    {
                        await Task.Delay(200, cancellationToken);
                        continue;
                    }

                    string json = ReadFileWithSharedAccess(path);

                    // An empty read usually means the writer has truncated the file but not yet
                    // filled it.
                    if (string.IsNullOrWhiteSpace(json))
                    {
                        await Task.Delay(200, cancellationToken);
                        continue;
                    }

                    ScanWorkerResult result = JsonSerializer.Deserialize<ScanWorkerResult>(json,
                        new JsonSerializerOptions
                        {
                            PropertyNameCaseInsensitive = true
                        });

                    if (result == null)
                    {
                        await Task.Delay(200, cancellationToken);
                        continue;
                    }

                    // Normalising here guarantees that callers never see null lists or a stale
                    // Success value.
                    NormalizeResult(result, deliveredPages);

                    return result;
                }
                catch (IOException)
                {
                    await Task.Delay(200, cancellationToken);
                }
                catch (JsonException ex)
                {
                    TRACE("Result JSON not parseable yet: " + ex.Message, TraceLevel: 5);
                    await Task.Delay(200, cancellationToken);
                }
            }

            return Fail("InvalidResultJson", "scan_result.json exists but could not be read or parsed: " + path);
        }

        /// <summary>
        /// Normalizes the ScanWorkerResult by ensuring all expected properties are initialized and by setting the Success and Error properties based on the result's status and errors. 
        /// It also includes a validation step to check for discrepancies between the reported page count in the result and the number of delivered pages, logging a warning if there is a mismatch.
        /// </summary>
        /// <param name="result"></param>
        /// <param name="deliveredPages"></param>
        private static void NormalizeResult(ScanWorkerResult result, int deliveredPages)
        {
            result.status ??= "";
            result.outputDirectory ??= "";
            result.pages ??= new List<object>();
            result.errors ??= new List<ScanWorkerError>();
            result.logs ??= new List<string>();

            result.Error = result.errors.Count > 0
                ? string.Join(" | ", result.errors.Select(e => (e.code + ": " + e.message).Replace("\r", " ").Replace("\n", " ").Trim()))
                : "";

            // Success requires all three: status "COMPLETED", exit code 0 and no errors. The
            // exitCode is the one reported inside the JSON, not the process exit code.
            result.Success =
                string.Equals(result.status, "COMPLETED", StringComparison.OrdinalIgnoreCase) &&
                result.exitCode == 0 &&
                result.errors.Count == 0;

            if (result.PageCount == 0 && deliveredPages > 0)
            {
                TRACE($"Result JSON has no page list, but {deliveredPages} pages were delivered by monitor.", TraceLevel: 1);
            }
        }

        /// <summary>
        /// Checks if a file is ready to be read by attempting to open it with shared read access and ensuring it has a
        /// non-zero length. This method is useful for determining when an image file has been fully written by the scanner worker before attempting to
        /// process it, avoiding potential file locking issues or partial reads.
        /// </summary>
        /// <param name="filePath">The full path to the file to check.</param>
        /// <returns>True if the file is ready to be read; otherwise, false.</returns>
        private static bool IsFileReady(string filePath)
        {
            try
            {
                using (var stream = new FileStream(
                    filePath,
                    FileMode.Open,
                    FileAccess.Read,
                    FileShare.ReadWrite | FileShare.Delete))
                {
                    // A zero-length file counts as not ready, because writers often create the
                    // file before writing any bytes.
                    return stream.Length > 0;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Attempts to parse the next expected page number from a file name that follows the pattern "page_{pageNumber:00000}_{timestamp}.{ext}". 
        /// If the file name is invalid or does not match the expected pattern, it returns -1. This method is useful for sorting and processing image files 
        /// in the order they were scanned by the worker.
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        private static int TryGetNextPageNumber(string filePath)
        {
            try
            {
                string fileName = Path.GetFileNameWithoutExtension(filePath);

                if (!fileName.StartsWith("page_", StringComparison.OrdinalIgnoreCase))
                {
                    return -1;
                }

                string withoutPrefix = fileName.Substring("page_".Length);

                int underscoreIndex = withoutPrefix.IndexOf('_');

                string numberPart =
                    underscoreIndex >= 0
                        ? withoutPrefix.Substring(0, underscoreIndex)
                        : withoutPrefix;

                // A name like "page_00012_x" gives 12. A prefix that is not a number gives -1.
                return int.TryParse(numberPart, out int pageNumber)
                    ? pageNumber
                    : -1;
            }
            catch
            {
                return -1;
            }
        }

        /// <summary>
        /// Kills the specified process if it is not already exited, ensuring that the entire process tree is terminated. 
        /// This method is useful for forcefully stopping the scanner worker process if it becomes unresponsive or if a 
        /// graceful shutdown fails, preventing potential resource leaks or orphaned processes on the client machine.
        /// </summary>
        /// <param name="process">The process to kill.</param>
        private static void KillProcessSafe(Process process)
        {
            try
            {
                if (process != null && !process.HasExited)
                {
                    process.Kill(entireProcessTree: true);
                    TRACE("Scanner worker process killed.",TraceLevel: 1);
                }
            }
            catch (Exception ex) {
                TRACE("KillProcessSafe.Err: " + ex.Message, TraceLevel: 1);
            }
        }

        /// <summary>
        /// Creates a ScanWorkerResult object representing a failure with the specified status and error message. 
        /// This method is useful for returning consistent failure results from various points in the client code, ensuring that all error messages are properly logged and that the result structure is maintained even in failure scenarios.
        /// </summary>
        /// <param name="status">The status to set in the result.</param>
        /// <param name="error">The error message to include in the result.</param>
        /// <returns>A ScanWorkerResult object representing the failure.</returns>
        private static ScanWorkerResult Fail(string status, string error)
        {
            TRACE("Fail: Status=" + status + " Error=" + error, TraceLevel: 1);

            // Success and Error are recomputed by NormalizeResult below. With an empty error
            // message the error list is empty, so Error ends up empty too.
            var result = new ScanWorkerResult
            {
                status = status,
                startedUtc = DateTime.UtcNow,
                updatedUtc = DateTime.UtcNow,
                exitCode = -1,
                outputDirectory = "",
                pages = new List<object>(),
                errors = string.IsNullOrWhiteSpace(error)
                    ? new List<ScanWorkerError>()
                    : new List<ScanWorkerError>
                    {
                        new ScanWorkerError
                        {
                            code = status,
                            message = error,
                            createdUtc = DateTime.UtcNow
                        }
                    },
                logs = new List<string>(),
                Success = false,
                Error = error ?? ""
            };

            NormalizeResult(result, 0);

            return result;
        }

        /// <summary>
        /// Determines if the given status string represents a terminal state in the scanner worker's process.
        /// This method is useful for
        /// identifying when the worker has finished its operation, allowing the client to proceed with processing the results or handling errors accordingly.
        /// Terminal statuses include successful completion, various failure modes, cancellation, and timeout conditions.
        /// </summary>
        /// <param name="status">The status string to evaluate.</param>
        /// <returns>True if the status is terminal; otherwise, false.</returns>
        private static bool IsTerminalStatus(string status)
        {
            return string.Equals(status, "COMPLETED", StringComparison.OrdinalIgnoreCase)
                || string.Equals(status, "FAILED", StringComparison.OrdinalIgnoreCase)
                || string.Equals(status, "FATAL", StringComparison.OrdinalIgnoreCase)
                || string.Equals(status, "CANCELLED", StringComparison.OrdinalIgnoreCase)
                || string.Equals(status, "TIMEOUT", StringComparison.OrdinalIgnoreCase)
                || string.Equals(status, "INVALID_ARGUMENT", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Logs a debug message using the central logging system, which may route to a console, file, or event log depending on configuration. 
        /// This method is used throughout the code to record informational, warning, and error messages related to the scanning process, 
        /// allowing for effective troubleshooting and monitoring of the client's interaction with the worker.
        /// </summary>
        /// <param name="debugMessage">The message to log.</param>
        /// <param name="TraceLevel">The severity level of the log message.</param>
        private static void TRACE(String debugMessage, int TraceLevel = 5)
        {
            // Logging failures are swallowed so that tracing can never break scanning.
            try
            {
                ckConfig.TrackLog(sModule: "ckScanWorker", sLogLvl: TraceLevel, sLogDescription: debugMessage);
            }
            catch (Exception) {
            }
        }
    }
}
