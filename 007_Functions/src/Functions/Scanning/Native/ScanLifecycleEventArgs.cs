/*
 * Immutable event data for scan start or completion: the scan's correlation id, the provider's
 * name and a message.
 */
using System;

namespace Functions.Scanning.Native
{
	public sealed class ScanLifecycleEventArgs : EventArgs
	{
		public ScanLifecycleEventArgs(string correlationId, string providerName, string message)
		{
			CorrelationId = correlationId;
			ProviderName = providerName;
			Message = message;
		}

		public string CorrelationId { get; }
		public string ProviderName { get; }
		public string Message { get; }
	}
}
