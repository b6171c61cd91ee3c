/*
 * Immutable event data for a scan warning: the scan's correlation id, the provider's name and the
 * warning text.
 */
using System;

namespace Functions.Scanning.Native
{
	public sealed class ScanWarningEventArgs : EventArgs
	{
		public ScanWarningEventArgs(string correlationId, string providerName, string warning)
		{
			CorrelationId = correlationId;
			ProviderName = providerName;
			Warning = warning;
		}

		public string CorrelationId { get; }
		public string ProviderName { get; }
		public string Warning { get; }
	}
}
