/*
 * Immutable outcome of opening a provider, created only through its factories. Ok marks success
 * with the given context and an optional message. Fail marks failure with a null context, a
 * message and an optional exception.
 */
using System;

namespace Functions.Scanning.Native
{
	public sealed class ProviderOpenResult
	{
		private ProviderOpenResult(bool succeeded, ProviderContext context, string message, Exception error)
		{
			Succeeded = succeeded;
			Context = context;
			Message = message;
			Error = error;
		}

		public bool Succeeded { get; }
		public ProviderContext Context { get; }
		public string Message { get; }
		public Exception Error { get; }

		public static ProviderOpenResult Ok(ProviderContext context, string message = "")
		{
			return new ProviderOpenResult(true, context, message, null);
		}

		public static ProviderOpenResult Fail(string message, Exception error = null)
		{
			return new ProviderOpenResult(false, null, message, error);
		}
	}
}
