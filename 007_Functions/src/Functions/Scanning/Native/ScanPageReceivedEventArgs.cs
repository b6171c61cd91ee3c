/*
 * Immutable event data for one received page: the scan's correlation id, the provider's name and
 * the scanned page.
 */
using System;

namespace Functions.Scanning.Native
{
	public sealed class ScanPageReceivedEventArgs : EventArgs
	{
		public ScanPageReceivedEventArgs(string correlationId, string providerName, ScannedPage page)
		{
			CorrelationId = correlationId;
			ProviderName = providerName;
			Page = page;
		}

		public string CorrelationId { get; }
		public string ProviderName { get; }
		public ScannedPage Page { get; }
	}
}
