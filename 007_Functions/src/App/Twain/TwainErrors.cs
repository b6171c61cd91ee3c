using System;

namespace App.Twain
{
    internal static class TwainErrors
    {
        public static void ThrowIfError(global::App.ConcurrencyDemo.DsmResult i, string j)
        {
            // A return code of zero counts as success; any other code is logged and thrown with
            // the caller's label.
            if ((ushort)i == 0)
                return;

            global::App.ConcurrencyDemo.LogBridge.Debug($"{j} rc={i}", null);
            throw new InvalidOperationException($"{j} ReturnCode={i}");
        }

        /// <summary>
        /// Returns the exception rather than throwing it, so the caller decides how to raise it.
        /// </summary>
        public static Exception CreateStatusException(
            Functions.Scanning.Native.DynamicNativeTwainProvider.TwainSession2 i,
            string j)
        {
            try
            {
                global::App.ConcurrencyDemo.StatusInfo k;
                k = new global::App.ConcurrencyDemo.StatusInfo();
                // Asks the data source for its status to attach the condition code behind the
                // failed call.
                global::App.ConcurrencyDemo.DsmResult l = i.DsmStatus.Invoke(
                    ref i.AppId,
                    ref i.SourceId,
                    global::App.ConcurrencyDemo.DataGroup.Control,
                    global::App.ConcurrencyDemo.DataArgType.Status,
                    global::App.ConcurrencyDemo.MessageId.Get,
                    ref k);
                global::App.ConcurrencyDemo.LogBridge.Debug($"{j} rc={l} cc={(global::App.ConcurrencyDemo.ConditionCode)k.ConditionCode}", null);
                return new InvalidOperationException($"{j} ReturnCode={l}; ConditionCode={(global::App.ConcurrencyDemo.ConditionCode)k.ConditionCode}");
            }
            catch
            {
                // If the status query itself throws, only the label is kept.
                global::App.ConcurrencyDemo.LogBridge.Debug(j, null);
                return new InvalidOperationException(j);
            }
        }
    }
}
