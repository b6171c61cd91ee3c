using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Drawing;
namespace Functions.Scanning
{
  /// <summary>
  /// Turns scanner pages into numbered image files on disk and passes their paths, in arrival
  /// order, to the UI thread through one worker task. Every page that does not reach the UI is
  /// logged as an error.
  /// </summary>
  public sealed class TwainOrderedPageReceiver : IDisposable
  {
    /// <summary>
    /// Holds only file paths. Each bitmap is disposed once its file is written, so a full queue
    /// holds no image memory.
    /// </summary>
    private readonly BlockingCollection<string> _queue;

    private readonly CancellationTokenSource _cts = new CancellationTokenSource();
    private Task _workerTask;

    private readonly string _outputFolder;
    private readonly Control _uiControl;

    private readonly Action<string> _onPageReady;
    private readonly Action<string> _onPageError;

    /// <summary>
    /// Used only to name files. It moves even when a later save fails, so a lost page leaves a gap
    /// in the numbering.
    /// </summary>
    private int _pageCounter;
    /// <summary>
    /// The counters received, saved, enqueued and notified are logged together. The gap between any
    /// two of them shows the stage where pages were lost.
    /// </summary>
    private int _pagesReceivedCount;
    private int _pagesSavedCount;
    private int _pagesEnqueuedCount;
    private int _pagesNotifiedCount;
    /// <summary>
    /// Set to 1 once by Dispose through Interlocked.Exchange. ReceivePage reads it to turn away
    /// late pages.
    /// </summary>
    private int _disposedFlag;
    private string _outputFormat;
    private int _outputDpiX;
    private int _outputDpiY;

    public TwainOrderedPageReceiver(
        string outputFolder,
        string outputFormat,
        int outputDpiX,
        int outputDpiY,
        Control uiControl,
        Action<string> onPageReady,
        Action<string> onPageError)
    {
      _outputFolder = outputFolder ?? throw new ArgumentNullException(nameof(outputFolder));
      _outputFormat = outputFormat ?? throw new ArgumentNullException(nameof(outputFormat));
      if (outputDpiX <= 0)
      {
        throw new ArgumentOutOfRangeException(nameof(outputDpiX));
      }
      if (outputDpiY <= 0)
      {
        throw new ArgumentOutOfRangeException(nameof(outputDpiY));
      }
      _outputDpiX = outputDpiX;
      _outputDpiY = outputDpiY;
      _uiControl = uiControl ?? throw new ArgumentNullException(nameof(uiControl));
      _onPageReady = onPageReady ?? throw new ArgumentNullException(nameof(onPageReady));
      _onPageError = onPageError ?? throw new ArgumentNullException(nameof(onPageError));

      // Cola con CAPACIDAD ACOTADA. El productor (DataTransferred /
      // MsgXferDone, hilo TWAIN) bloquea en Add cuando la cola está llena en
      // lugar de descartar — no se pierden páginas bajo presión de memoria.
      // 20 páginas de margen antes de que el escaneo se ralentice.
      _queue = new BlockingCollection<string>(boundedCapacity: 20);

      // Creates the folder if it is missing and does nothing if it exists. This must happen before
      // the first page is saved.
      Directory.CreateDirectory(_outputFolder);

      Log(
          $"ctor outputFolder='{_outputFolder}' " +
          $"format='{_outputFormat}' dpi={_outputDpiX}x{_outputDpiY} boundedCapacity=20 " +
          $"uiCtrl={_uiControl.GetType().Name}");

      // Starts the consumer last, after every field it reads has been assigned.
      StartWorker();
    }

    // isDualStream=true agrega sufijo _back al archivo determinístico.
    public void ReceivePage(Bitmap bitmap, bool isDualStream)
    {
      // Counted before the null check, so null and late pages still appear in the received total.
      int seq = Interlocked.Increment(ref _pagesReceivedCount);

      if (bitmap == null)
      {
        Log($"ReceivePage seq={seq} bitmap=NULL — descartado (página perdida)", (int)EnumLoggingLevel.Error);
        return;
      }

      if (Volatile.Read(ref _disposedFlag) == 1)
      {
        // Llegó una página después de Dispose — aún así libera el bitmap
        Log($"ReceivePage seq={seq} llegó DESPUÉS de Dispose — descartado (página perdida)", (int)EnumLoggingLevel.Error);
        try { bitmap.Dispose(); } catch { }
        return;
      }

      // The file number is taken before the save. Two concurrent calls therefore get different
      // names even though they finish in any order.
      string filePath = GenerateNextPageFile(isDualStream);

      Log(
          $"ReceivePage seq={seq} isDualStream={isDualStream} " +
          $"size={bitmap.Width}x{bitmap.Height} pixFmt={bitmap.PixelFormat} " +
          $"-> '{Path.GetFileName(filePath)}' qDepth={_queue.Count}");

      // --- Guardar con Metadatos DPI ---
      try
      {
        string saveErr = "";

        // bitmap is passed by ref, so the callee may replace it. Every later Dispose acts on
        // whatever this variable holds after the call.
        if (!ckImageProcess.SaveEncodersFromBitmap(ref bitmap, filePath, _outputDpiX, _outputDpiY, _outputFormat, 0, ref saveErr))
        {
          Log($"ReceivePage seq={seq} SAVE FAILED file='{filePath}' err={saveErr} (página perdida)", (int)EnumLoggingLevel.Error);

          try { bitmap?.Dispose(); } catch { }
          // Invoke is synchronous. The driver callback waits until the UI has handled the error
          // message.
          _uiControl.Invoke(new Action(() =>
          {
            try
            {
              _onPageError?.Invoke($"ReceivePage seq={seq} SAVE FAILED file='{filePath}' err={saveErr}");
            }
            catch (Exception ex) { Log("Stop scanning failed '" + ex.Message + "'"); }
          }));
          return;
        }

        // Reached only after a successful save. saved is therefore always less than or equal to
        // received.
        int savedCount = Interlocked.Increment(ref _pagesSavedCount);
        Log($"ReceivePage seq={seq} SAVE ok savedCount={savedCount} file='{Path.GetFileName(filePath)}' bytes={SafeFileSize(filePath)}");
      }
      catch (Exception ex)
      {
        Log($"ReceivePage seq={seq} SAVE EXCEPCIÓN file='{filePath}' err={ex.Message} (página perdida)", (int)EnumLoggingLevel.Error);
        try { bitmap?.Dispose(); } catch { }
        try
        {
          _uiControl.Invoke(new Action(() =>
          {
            try
            {
              _onPageError?.Invoke($"ReceivePage seq={seq} SAVE FAILED file='{filePath}' err={ex.Message}");
            }
            catch (Exception ex_) { Log("Stop scanning failed '" + ex_.Message + "'"); }
          }));
        }
        catch (Exception uiEx)
        {
          Log($"ReceivePage seq={seq} onPageError no entregado err={uiEx.Message}", (int)EnumLoggingLevel.Error);
        }

        return;
      }

      // El archivo ya está en disco. Libera el bitmap antes de encolar —
      // evita acumular bitmaps en memoria si el receptor no alcanza a
      // notificar.
      try { bitmap.Dispose(); } catch { }

      // Add es SINCRÓNICO: en el momento en que retornamos, el filename está
      // formalmente encolado. Si la cola llega a su capacidad, esta llamada
      // bloqueará hasta que el worker libere un slot — está dentro del
      // callback del driver, lo cual es exactamente la contrapresión deseada
      // (el driver no avanza a MsgXferDone hasta que terminamos).
      //
      // reject path: la cola solo se completa en Complete()/Dispose, ambos
      // disparados por EndingScan o TransferComplete. Por tanto, un
      // InvalidOperationException aquí indicaría un orden incorrecto en la
      // caller (Add después de Complete) — y es exactamente la página perdida
      // que queremos dejar trazada en el log de configración.
      try
      {
        // Count is read before Add only for logging. Another thread may change it between the two
        // reads.
        int queueBefore = _queue.Count;
        _queue.Add(filePath);
        // Counted only after Add returns, so a rejected Add leaves enqueued below saved.
        int enqCount = Interlocked.Increment(ref _pagesEnqueuedCount);
        Log($"ReceivePage seq={seq} ENQUEUE ok enqCount={enqCount} " +
             $"qDepth {queueBefore}->{_queue.Count}");
      }
      catch (InvalidOperationException ex)
      {
        Log(
            $"ReceivePage seq={seq} ENQUEUE FAILED (cola completed/cerrada) " +
            $"file='{Path.GetFileName(filePath)}' err={ex.Message} — TIFF en disco pero NO en UI",
            (int)EnumLoggingLevel.Error);
      }
      catch (Exception ex)
      {
        Log(
            $"ReceivePage seq={seq} ENQUEUE EXCEPCIÓN file='{Path.GetFileName(filePath)}' err={ex}",
            (int)EnumLoggingLevel.Error);
      }
    }

    private string GenerateNextPageFile(bool isDualStream)
    {
      int page = Interlocked.Increment(ref _pageCounter);
      string suffix = isDualStream ? "_back" : "";
      // The six-digit pad keeps names in numeric order when sorted as text. For example, page 7
      // becomes page_000007.tif, or page_000007_back.tif for dual stream. The .tif extension is
      // fixed whatever _outputFormat is.
      return Path.Combine(_outputFolder, $"page_{page:000000}{suffix}.tif");
    }
    private void StartWorker()
    {
      // Passing the token to Task.Run only prevents the start if the token is already cancelled.
      // After start, cancellation reaches the loop through GetConsumingEnumerable.
      _workerTask = Task.Run(ProcessQueue, _cts.Token);
    }

    // Delegate UI notifications so they all run on the UI thread.
    private void NotifyUIOnPageReady(string filePath)
    {
      // El Control WinForms tiene UN solo message pump. Si fue Dispose()
      // (típico al cerrar la form mid-scan), cualquier Invoke lanza
      // ObjectDisposedException o InvalidOperationException y, sin este
      // catch, el worker muere y todas las páginas encoladas después se
      // pierden — el síntoma reportado.
      try
      {
        // Checked first so a closed form costs one log line instead of an exception. A form can
        // still close between this check and Invoke, and the catches below cover that case.
        if (_uiControl.IsDisposed || !_uiControl.IsHandleCreated)
        {
          // El control está dispuesto pero el contador todavía cuenta la página
          // en _pagesEnqueuedCount — generando un DESBALANCE engañoso entre
          // diagnóstico y realidad. Lo marcamos explícito para que un log
          // posterior no muestre "todo OK" cuando en realidad se perdió.
          Log(
              "NotifyUI control disposed/sin handle — file='" +
              Path.GetFileName(filePath) + "' descartado (página perdida)",
              (int)EnumLoggingLevel.Error);
          return;
        }
        _uiControl.Invoke(new Action(() =>
        {
          try
          {
            _onPageReady(filePath);
            // Counted on the UI thread and only after the callback returns. A page whose callback
            // throws is not counted as notified.
            int notified = Interlocked.Increment(ref _pagesNotifiedCount);
            Log($"NotifyUI ok notified=#{notified} file='{Path.GetFileName(filePath)}'");
          }
          catch (Exception cbEx)
          {
            Log($"NotifyUI onPageReady tiró excepción file='{Path.GetFileName(filePath)}' " +
                 $"err={cbEx.Message} (página NO contada como notificada)", (int)EnumLoggingLevel.Error);
          }
        }));
      }
      catch (ObjectDisposedException)
      {
        Log("NotifyUI ObjectDisposed file='" + Path.GetFileName(filePath) +
             "' — UI cerrada (página perdida)", (int)EnumLoggingLevel.Error);
      }
      catch (InvalidOperationException ioex)
      {
        Log(
            $"NotifyUI InvalidOperation file='{Path.GetFileName(filePath)}' err={ioex.Message} (página perdida)",
            (int)EnumLoggingLevel.Error);
      }
      catch (Exception ex)
      {
        Log(
            $"NotifyUI inesperado file='{Path.GetFileName(filePath)}' err={ex}",
            (int)EnumLoggingLevel.Error);
      }
    }


    /// <summary>
    /// Used only for logging. It returns -1 when the file cannot be read.
    /// </summary>
    private long SafeFileSize(string path)
    {
      try { return new FileInfo(path).Length; }
      catch { return -1; }
    }

    /// <summary>
    /// Stops the queue from accepting new pages. The worker delivers the pages already queued and
    /// then ends. Any Add after this point throws InvalidOperationException.
    /// </summary>
    public void Complete()
    {
      Log(
          $"Complete() llamado. received={_pagesReceivedCount} saved={_pagesSavedCount} " +
          $"enqueued={_pagesEnqueuedCount} notified={_pagesNotifiedCount} qDepth={_queue.Count}",
          (int)EnumLoggingLevel.Info);
      try
      {
        _queue.CompleteAdding();
      }
      catch (Exception ex)
      {
        Log("Complete: CompleteAdding tiró: " + ex.Message, (int)EnumLoggingLevel.Error);
      }
    }

    // Task que indica "el receiver terminó de drenar la cola completa". UI usa
    // esto para refrescar listeners con el count real, evitando status=
    // CaptureFinished mientras todavía hay páginas notificándose.
    public Task WaitUntilFinishedAsync()
    {
      // When there is no worker, this returns an already completed task, so awaiting it never
      // blocks.
      return _workerTask ?? Task.CompletedTask;
    }

    public void Dispose()
    {
      // Only the first call runs. Later and concurrent calls return at once.
      if (Interlocked.Exchange(ref _disposedFlag, 1) == 1)
        return;

      Log(
          $"Dispose START. received={_pagesReceivedCount} saved={_pagesSavedCount} " +
          $"enqueued={_pagesEnqueuedCount} notified={_pagesNotifiedCount} qDepth={_queue.Count}");

      // Closes the queue before waiting, otherwise the worker would block forever on an empty
      // queue.
      try { _queue.CompleteAdding(); } catch { }

      bool drained = false;
      var sw = System.Diagnostics.Stopwatch.StartNew();
      // Waits up to 60 s for the queue to drain. Wait on the UI thread while the worker calls
      // Invoke on that same thread cannot complete, so the timeout path is taken in that case.
      try { drained = _workerTask?.Wait(60000) ?? true; }
      catch (Exception ex)
      {
        Log("Dispose: worker.Wait tiró: " + ex.Message, (int)EnumLoggingLevel.Error);
      }
      sw.Stop();

      if (!drained)
      {
        int leftover = _queue.Count;
        Log($"Dispose: worker NO drenó en {sw.ElapsedMilliseconds}ms — " +
             $"forzando Cancel. qDepth={leftover} — esas {leftover} páginas NO llegan al UI",
             (int)EnumLoggingLevel.Error);
        // Cancellation stops the consuming loop. Paths still in the queue are never notified, but
        // their files stay on disk.
        try { _cts.Cancel(); } catch { }
        try { _workerTask?.Wait(2000); } catch { }
      }
      else
      {
        Log($"Dispose: worker drenó en {sw.ElapsedMilliseconds}ms");
      }

      Log(
          $"Dispose END. final received={_pagesReceivedCount} saved={_pagesSavedCount} " +
          $"enqueued={_pagesEnqueuedCount} notified={_pagesNotifiedCount} " +
          $"diff(received-notified)={_pagesReceivedCount - _pagesNotifiedCount}");

      // Disposed last, after the worker has stopped or its wait has timed out.
      try { _cts.Dispose(); } catch { }
      try { _queue.Dispose(); } catch { }
    }

    private void Log(string text, int level = (int)EnumLoggingLevel.Progress)
    {
      try
      {
        // Every message goes to the "ckScanQueue" category. The default level is Progress.
        ckConfig.TrackLog("ckScanQueue", level, text);
      }
      catch (Exception)
      {
        // no-op: el log puede fallar si la app está shutting down
      }
    }

    // -----------------------------
    // Worker loop
    // -----------------------------
    private void ProcessQueue()
    {
      Log($"worker iniciado threadId={Thread.CurrentThread.ManagedThreadId}");
      try
      {
        // Blocks until a path arrives. The loop ends normally after CompleteAdding once the queue
        // is empty, and with OperationCanceledException on cancel. Paths are handled one at a time
        // in FIFO order.
        foreach (var filePath in _queue.GetConsumingEnumerable(_cts.Token))
        {
          NotifyUIOnPageReady(filePath);
        }
        Log(
            $"worker drenó la cola normalmente. " +
            $"received={_pagesReceivedCount} saved={_pagesSavedCount} " +
            $"enqueued={_pagesEnqueuedCount} notified={_pagesNotifiedCount}");
      }
      catch (OperationCanceledException)
      {
        Log(
            $"worker CANCELADO por token. qDepth pendiente={_queue.Count} " +
            $"received={_pagesReceivedCount} enqueued={_pagesEnqueuedCount} " +
            $"notified={_pagesNotifiedCount} — los pendientes se PERDIERON",
            (int)EnumLoggingLevel.Error);
      }
      catch (Exception ex)
      {
        Log($"worker excepción FATAL: {ex}", (int)EnumLoggingLevel.Error);
      }
    }
  }

  /// <summary>TrackLog levels of the page queue's messages (1 error, 5 info; progress is finer than info).</summary>
  internal enum EnumLoggingLevel { Error = 1, Info = 5, Progress = 6 }
}
