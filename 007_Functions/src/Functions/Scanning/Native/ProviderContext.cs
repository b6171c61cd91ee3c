/*
 * Base class for provider session state using the dispose pattern. Cleanup runs once.
 * DisposeManaged runs only on an explicit Dispose, and DisposeNative runs from both Dispose and
 * the finalizer.
 */
using System;

namespace Functions.Scanning.Native
{
	public abstract class ProviderContext : IDisposable
	{
		private bool _disposed;
		public abstract string ProviderName { get; }

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		~ProviderContext()
		{
			Dispose(false);
		}

		private void Dispose(bool disposing)
		{
			if (_disposed)
			{
				return;
			}

			if (disposing)
			{
				DisposeManaged();
			}

			DisposeNative(disposing);
			_disposed = true;
		}

		protected abstract void DisposeManaged();
		protected abstract void DisposeNative(bool disposing);
	}
}
