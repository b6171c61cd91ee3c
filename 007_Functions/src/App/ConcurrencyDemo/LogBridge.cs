/*
 * Sends log text to ckConfig.TrackLog with "ckTwain" as the first argument and a numeric level:
 * Trace 1, Debug 2, Warn 3, Info 4, Verbose 5. A correlation id, when given, is put in brackets
 * before the message. Error adds the exception's type name and message to the text and logs it
 * through Trace.
 */
using System;
using System.Diagnostics;

namespace App.ConcurrencyDemo
{
	internal static class LogBridge
	{
		public static void Trace(string message, string correlationId = null)
		{
			Write(message, 1, correlationId);
		}

		public static void Debug(string message, string correlationId = null)
		{
			Write(message, 2, correlationId);
		}

		public static void Warn(string message, string correlationId = null)
		{
			Write(message, 3, correlationId);
		}

		public static void Info(string message, string correlationId = null)
		{
			Write(message, 4, correlationId);
		}

		public static void Verbose(string message, string correlationId = null)
		{
			Write(message, 5, correlationId);
		}

		public static void Error(string message, Exception error, string correlationId = null)
		{
			Trace(message + " :: " + error.GetType().Name + ": " + error.Message, correlationId);
		}

		private static void Write(string message, int level, string correlationId)
		{
			// Exceptions from building the text or from TrackLog are swallowed, so logging does
			// not throw into the caller.
			try
			{
				string text = (correlationId == null) ? message : ("[" + correlationId + "] " + message);
				global::Functions.ckConfig.TrackLog("ckTwain", level, text);
			}
			catch (Exception)
			{
			}
		}
	}
}
