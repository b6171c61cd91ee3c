namespace App.ConcurrencyDemo
{
    /// <summary>
    /// Logging de los puntos de decisión criptográfica, sobre ckConfig.TrackEx/TrackLog.
    /// Si el logging falla, el mensaje va a la consola de error.
    /// </summary>
    internal static class SecurityLog
    {
        /// <summary>
        /// Used as the source for TrackLog and as the bracketed prefix on exception and console
        /// lines.
        /// </summary>
        private const string Source = "DralanexSecurity";

        /// <summary>Error real de criptografía o de clave.</summary>
        internal const int LevelError = 1;

        /// <summary>Operación que funcionó por un camino provisional.</summary>
        internal const int LevelWarn = 3;

        /// <summary>Inicio de subsistema y diagnóstico.</summary>
        internal const int LevelInfo = 5;

        internal static void LogError(string context, string message)
        {
            Write(LevelError, context, message);
        }

        internal static void LogWarn(string context, string message)
        {
            Write(LevelWarn, context, message);
        }

        internal static void LogInfo(string context, string message)
        {
            Write(LevelInfo, context, message);
        }

        /// <summary>
        /// Registra una excepción. <paramref name="context"/> va PRIMERO en el mensaje.
        /// </summary>
        internal static void LogException(string context, System.Exception exception, string details = null)
        {
            // A null exception is still logged as an error instead of being dropped.
            if (exception == null)
            {
                Write(LevelError, context, details ?? "(error sin excepción asociada)");
                return;
            }
            try
            {
                System.String message = System.String.IsNullOrEmpty(details)
                    ? $"[{Source}.{context}]"
                    : $"[{Source}.{context}] {details}";
                // Exceptions always go at LevelError; details never contain secret values, only
                // DescribeValue output.
                global::Functions.ckConfig.TrackEx(exception, LevelError, message, context);
            }
            catch (System.Exception logFailure)
            {
                // El propio logging NO puede tumbar al llamador.
                WriteToConsole(context, $"TrackEx falló ({logFailure.Message}). Error original: {exception.GetType().Name}: {exception.Message}");
            }
        }

        /// <summary>
        /// Prefijo y largo de un valor — nunca el valor mismo.
        /// </summary>
        internal static string DescribeValue(string value)
        {
            // Returns a description, never part of the value itself.
            if (value == null)
            {
                return "(null)";
            }
            if (value.Length == 0)
            {
                return "(vacío)";
            }

            // Longer prefixes are tested first; |Enc| would otherwise match |EncV3|, |EncAES2| and
            // |Enc2|. |PwdV1| values show as "sin-prefijo".
            string prefix = value.StartsWith("|EncV4|", System.StringComparison.Ordinal) ? "|EncV4|" :
                value.StartsWith("|EncV3|", System.StringComparison.Ordinal) ? "|EncV3|" :
                value.StartsWith("|EncAES2|", System.StringComparison.Ordinal) ? "|EncAES2|" :
                value.StartsWith("|Enc2|", System.StringComparison.Ordinal) ? "|Enc2|" :
                value.StartsWith("|Enc|", System.StringComparison.Ordinal) ? "|Enc|" : "sin-prefijo";

            return $"({prefix}, {value.Length} chars)";
        }

        private static void Write(int level, string context, string message)
        {
            try
            {
                // The context goes before the message, separated by ": ".
                global::Functions.ckConfig.TrackLog(Source, level, $"{context}: {message}");
            }
            catch (System.Exception ex)
            {
                // A failing TrackLog never propagates; the line goes to stderr with its level.
                WriteToConsole(context, $"[{level}] {message} (TrackLog falló: {ex.Message})");
            }
        }

        private static void WriteToConsole(string context, string message)
        {
            try
            {
                // If stderr fails too, the catch below swallows it, so logging can never throw.
                System.Console.Error.WriteLine($"[{Source}.{context}] {message}");
            }
            catch { }
        }
    }
}
