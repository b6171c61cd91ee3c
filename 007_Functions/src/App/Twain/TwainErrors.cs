/*
 * Turns native return codes into exceptions. ThrowIfError throws straight away on any nonzero
 * code. CreateStatusException builds but does not throw its exception, so the caller must throw
 * it; it first queries the source's status to add a condition code.
 */
using System;

namespace App.Twain
{
    internal static class TwainErrors
    {
        public static void ThrowIfError(global::App.ConcurrencyDemo.DsmResult rc, string label)
        {
            // Zero counts as success; every other code is logged and then thrown with the label.
            if ((ushort)rc == 0)
                return;

            global::App.ConcurrencyDemo.LogBridge.Debug($"{label} rc={rc}", null);
            throw new InvalidOperationException($"{label} ReturnCode={rc}");
        }

        public static Exception CreateStatusException(
            Functions.Scanning.Native.DynamicNativeTwainProvider.TwainSession2 session,
            string label)
        {
            try
            {
                global::App.ConcurrencyDemo.StatusInfo status;
                status = new global::App.ConcurrencyDemo.StatusInfo();
                // Requests the status from the session's own source, so that the condition code
                // can explain the failure.
                global::App.ConcurrencyDemo.DsmResult rc = session.DsmStatus.Invoke(
                    ref session.AppId,
                    ref session.SourceId,
                    global::App.ConcurrencyDemo.DataGroup.Control,
                    global::App.ConcurrencyDemo.DataArgType.Status,
                    global::App.ConcurrencyDemo.MessageId.Get,
                    ref status);
                global::App.ConcurrencyDemo.LogBridge.Debug($"{label} rc={rc} cc={(global::App.ConcurrencyDemo.ConditionCode)status.ConditionCode}", null);
                return new InvalidOperationException($"{label} ReturnCode={rc}; ConditionCode={(global::App.ConcurrencyDemo.ConditionCode)status.ConditionCode}");
            }
            catch
            {
                // If the status query throws, the exception carries only the label.
                global::App.ConcurrencyDemo.LogBridge.Debug(label, null);
                return new InvalidOperationException(label);
            }
        }
    }
}
