using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;

namespace Functions.Scanning
{
  /// <summary>
  /// Imitates a scanner by calling a callback from several threads with fresh copies of one or two
  /// source images, until stopped or until a total count is reached.
  /// </summary>
  public class BitmapStressTester : IDisposable
  {
    private readonly List<Thread> _threads = new List<Thread>();
    private bool _running;
    private Bitmap _source;
    // Alternativa: elegida con probabilidad AlternativeProbability por
    // emisión, si está disponible.
    private Bitmap _sourceAlternative;
    private Action<Bitmap> _callback;
    private Action _callbackFinish;

    // Probabilidad del camino alternativo.
    private const double AlternativeProbability = 0.24;
    private int _emitted;
    private int _intervalMs;
    private int _maxToEmit;
    private Stopwatch _sw;
    // Contador atómico de threads en activo. El último worker en terminar
    // (decrementa a 0) dispara _callbackFinish exactamente una vez.
    private int _activeWorkers;
    private int _finishedFired; // idempotencia: _callbackFinish se invoca una sola vez

    // Random por hilo; el bloqueo se libera en microsegundos porque
    // NextDouble es O(1), por lo que el impacto en el throughput total es
    // despreciable aún con Parallelism alto.
    [ThreadStatic] private static Random _rng;
    /// <summary>
    /// Each thread creates its own generator on first use. The seed is taken from a new Guid so
    /// that threads started at the same moment do not share a sequence.
    /// </summary>
    private static Random Rng
    {
      get
      {
        var r = _rng;
        if (r == null)
        {
          r = new Random(Guid.NewGuid().GetHashCode());
          _rng = r;
        }
        return r;
      }
    }

    /// <summary>Cantidad de bitmaps emitidos hasta ahora (thread-safe).</summary>
    public int EmittedCount => Volatile.Read(ref _emitted);

    /// <summary>Tiempo transcurrido en milisegundos desde el inicio del stress.</summary>
    public long ElapsedMs => _sw == null ? 0L : _sw.ElapsedMilliseconds;

    public void Start(string sourceImagePath,
                      string sourceImageAlternativePath,
                      Action<Bitmap> callback,
                      Action callbackFinish,
                      int intervalMs = 0,
                      int parallelism = 1,
                      int maxToEmit = 0)
    {
      if (_running)
        throw new InvalidOperationException("Already running");
      if (callback == null)
        throw new ArgumentNullException(nameof(callback));
      if (!File.Exists(sourceImagePath))
        throw new FileNotFoundException(sourceImagePath);

      // Sacar desde el disco copias independientes de la imagen/es a emitir
      // para evitar locks compartidos con llamadas simultáneas a Image.FromFile().
      // Si no se da alternativa, usamos la principal en ambos lados.
      using (var img = Image.FromFile(sourceImagePath))
      {
        // Copying into a new Bitmap releases the file lock that FromFile holds once the using
        // block ends.
        _source = new Bitmap(img);
      }
      if (!string.IsNullOrWhiteSpace(sourceImageAlternativePath))
      {
        if (!File.Exists(sourceImageAlternativePath))
          throw new FileNotFoundException(sourceImageAlternativePath);
        using (var img2 = Image.FromFile(sourceImageAlternativePath))
        {
          _sourceAlternative = new Bitmap(img2);
        }
      }
      _callback = callback;
      _callbackFinish = callbackFinish;
      // Negative values count as zero. An interval of 0 means no pause, and a maxToEmit of 0 means
      // no limit.
      _intervalMs = Math.Max(0, intervalMs);
      _maxToEmit = Math.Max(0, maxToEmit);
      _emitted = 0;
      // Reset del flag de "callbackFinish disparado" para poder reutilizar
      // la misma instancia entre inicios.
      _finishedFired = 0;
      _running = true;
      _sw = Stopwatch.StartNew();

      var workers = Math.Max(1, parallelism);
      // Reset previo a la creación de hilos para que el decremento nunca
      // pueda pasar a 0 antes de que terminemos de configurarlo.
      Interlocked.Exchange(ref _activeWorkers, workers);

      for (int i = 1; i <= workers; i++)
      {
        var t = new Thread(CaptureLoop) { IsBackground = true, Name = $"BitmapStress-{i}" };
        _threads.Add(t);
        t.Start();
      }
    }

    public void Stop()
    {
      _running = false;
      foreach (var t in _threads)
      {
        if (t != null && t.IsAlive)
          t.Join(3000);
      }
      _threads.Clear();
      if (_sw != null) _sw.Stop();
    }

    private void CaptureLoop()
    {
      try
      {
        while (_running)
        {
          // A quick early exit. The exact limit is enforced by the increment below.
          if (_maxToEmit > 0 && Volatile.Read(ref _emitted) >= _maxToEmit)
            break;

          Bitmap bmp = null;
          try
          {
            int seq = Interlocked.Increment(ref _emitted);
            // Two threads can both pass the earlier check. Only the values up to the limit
            // proceed; the extra one gives back its slot. For example, with a limit of 10 and two
            // racing threads, the one that gets 11 decrements back to 10 and stops.
            if (_maxToEmit > 0 && seq > _maxToEmit)
            {
              Interlocked.Decrement(ref _emitted);
              break;
            }

            bool useAlternative;
            lock (Rng) { useAlternative = Rng.NextDouble() < AlternativeProbability; }
            Bitmap source = (_sourceAlternative != null && useAlternative)
              ? _sourceAlternative
              : _source;
            // Locks on the source bitmap so two threads never clone the same image at the same
            // time.
            lock (source)
            {
              bmp = ckImageProcess.CloneBitmapSafe(source);
            }

            // The callback receives the clone. Disposing it is up to the callback; ReceivePage
            // disposes it on every path.
            _callback(bmp);

            if (_intervalMs > 0)
              Thread.Sleep(_intervalMs);
          }
          catch
          {
            // Mejor-esfuerzo: el fallo de una emisión es silencioso.
          }
        }
      }
      finally
      {
        // Sólo el último worker que termine dispara _callbackFinish.
        var remaining = Interlocked.Decrement(ref _activeWorkers);
        if (remaining == 0)
        {
          // Flag extra para idempotencia explícita (Stop puede ser llamado
          // después del callback; defensivo ante lectura tardía de volatiles).
          if (Interlocked.Exchange(ref _finishedFired, 1) == 0)
          {
            try { _callbackFinish?.Invoke(); } catch { }
          }
        }
      }
    }
    public void Dispose()
    {
      try { Stop(); } catch { }
      // Stop is called first, but workers still running after the 3 s join may still read these
      // bitmaps.
      if (_source != null)
      {
        _source.Dispose();
        _source = null;
      }
      if (_sourceAlternative != null)
      {
        _sourceAlternative.Dispose();
        _sourceAlternative = null;
      }
      GC.SuppressFinalize(this);
    }
  }
}
