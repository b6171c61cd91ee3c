/*
 * Writes each message twice: to System.Diagnostics.Trace with a level tag and the correlation id
 * in brackets, and to LogBridge at the matching level. Optional data is appended as key=value
 * pairs joined by "; ", with null values shown as <null>.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using App.ConcurrencyDemo;

namespace Functions.Scanning.Native
{
	public sealed class TraceScanLogger : IScanLogger
	{
		public void Info(
			string message,
			string correlationId,
			IReadOnlyDictionary<string, object> data = null)
		{
			Trace.WriteLine($"INFO [{correlationId}] {message} {Format(data)}");
			LogBridge.Info(message + " " + Format(data), correlationId);
		}

		public void Warn(
			string message,
			string correlationId,
			IReadOnlyDictionary<string, object> data = null)
		{
			Trace.WriteLine($"WARN [{correlationId}] {message} {Format(data)}");
			LogBridge.Warn(message + " " + Format(data), correlationId);
		}

		public void Error(
			string message,
			string correlationId,
			Exception ex,
			IReadOnlyDictionary<string, object> data = null)
		{
			// Trace gets the full exception text, stack trace included, through ToString.
			// LogBridge.Error gets only the exception's type and message and leaves out the data.
			Trace.WriteLine($"ERROR [{correlationId}] {message} :: {ex} {Format(data)}");
			LogBridge.Error(message, ex, correlationId);
		}

		private static string Format(IReadOnlyDictionary<string, object> data)
		{
			if (data == null || data.Count == 0)
			{
				return string.Empty;
			}

			List<string> parts = new List<string>();
			foreach (KeyValuePair<string, object> item in data)
			{
				parts.Add($"{item.Key}={item.Value ?? "<null>"}");
			}

			return string.Join("; ", parts);
		}
	}
}
