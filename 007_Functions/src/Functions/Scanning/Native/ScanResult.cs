/*
 * Immutable result of a scan attempt, created only through Ok and Fail. Ok sets Success status and
 * keeps the given pages. Fail takes any status and an optional exception, and its page list is
 * empty.
 */
using System;
using System.Collections.Generic;

namespace Functions.Scanning.Native
{
	public sealed class ScanResult
	{
		private ScanResult(
			ScanStatus status,
			IReadOnlyList<ScannedPage> pages,
			string providerName,
			string correlationId,
			string message,
			Exception error)
		{
			Status = status;
			Pages = pages;
			ProviderName = providerName;
			CorrelationId = correlationId;
			Message = message;
			Error = error;
		}

		public ScanStatus Status { get; }
		public IReadOnlyList<ScannedPage> Pages { get; }
		public string ProviderName { get; }
		public string CorrelationId { get; }
		public string Message { get; }
		public Exception Error { get; }
		public bool Succeeded => Status == ScanStatus.Success;

		public static ScanResult Ok(
			IReadOnlyList<ScannedPage> pages,
			string providerName,
			string correlationId,
			string message = "")
		{
			return new ScanResult(ScanStatus.Success, pages, providerName, correlationId, message, null);
		}

		public static ScanResult Fail(
			ScanStatus status,
			string providerName,
			string correlationId,
			string message,
			Exception error = null)
		{
			// Array.Empty returns a shared empty array, so a failed result allocates nothing for
			// Pages and Pages.Count can be read without a null check.
			return new ScanResult(
				status,
				Array.Empty<ScannedPage>(),
				providerName,
				correlationId,
				message,
				error);
		}
	}
}
