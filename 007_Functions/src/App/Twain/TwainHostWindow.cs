/*
 * Creates a native popup window that is never shown and exposes its handle for callers. Dispose
 * destroys the window at most once, and a failure during destruction is logged instead of thrown.
 */
using System;
using System.Windows.Forms;

namespace App.Twain
{
    internal sealed class TwainHostWindow : IDisposable
    {
        private readonly NativeWindow _window;
        private bool _disposed;

        public TwainHostWindow()
        {
            // Only WS_POPUP is set, without WS_VISIBLE, so the window exists but stays invisible.
            var aParams = new CreateParams
            {
                Caption = "TWAIN Host",
                Style = unchecked((int)0x80000000) // WS_POPUP
            };

            _window = new NativeWindow();
            _window.CreateHandle(aParams);
        }

        public IntPtr Handle => _window.Handle;

        public void Dispose()
        {
            // Repeated Dispose calls return here.
            if (_disposed)
                return;

            try
            {
                _window.DestroyHandle();
            }
            catch (Exception ex)
            {
                // unexpected failure – log and keep disposal safe
                global::App.ConcurrencyDemo.LogBridge.Warn($"TwainHostWindow DestroyHandle failed: {ex.Message}", null);
            }

            // Set even when DestroyHandle threw, so a failed destroy is never retried.
            _disposed = true;
        }
    }
}
