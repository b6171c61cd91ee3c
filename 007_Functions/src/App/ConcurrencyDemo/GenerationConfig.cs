/*
 * Keeps three generation settings, temperature, maxOutputTokens and topP, as read-only values
 * fixed at construction. The class stores them without checking ranges, and its overrides compare,
 * hash and print all three in that same order.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class GenerationConfig<TTemperature, TMaxOutputTokens, TTopP>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TTemperature mTemperature;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TMaxOutputTokens mMaxOutputTokens;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TTopP mTopP;

        public TTemperature temperature
        {
            get
            {
                return this.mTemperature;
            }
        }

        public TMaxOutputTokens maxOutputTokens
        {
            get
            {
                return this.mMaxOutputTokens;
            }
        }

        public TTopP topP
        {
            get
            {
                return this.mTopP;
            }
        }

        /// <summary>
        /// No validation is done, so any temperature, token count or topP value is kept as passed,
        /// including null for reference types.
        /// </summary>
        [System.Diagnostics.DebuggerHiddenAttribute]
        public GenerationConfig(TTemperature temperature, TMaxOutputTokens maxOutputTokens, TTopP topP)
        {
            mTemperature = temperature;
            mMaxOutputTokens = maxOutputTokens;
            mTopP = topP;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            GenerationConfig<TTemperature, TMaxOutputTokens, TTopP> other = value as GenerationConfig<TTemperature, TMaxOutputTokens, TTopP>;
            // If a setting is a double, the default comparer uses double.Equals. NaN then equals
            // NaN, and values must match exactly: 0.7 and 0.70000001 are unequal.
            return (object)this == (object)other
            || other != null
                && System.Collections.Generic.EqualityComparer<TTemperature>.Default.Equals(mTemperature, other.mTemperature)
                && System.Collections.Generic.EqualityComparer<TMaxOutputTokens>.Default.Equals(mMaxOutputTokens, other.mMaxOutputTokens)
                && System.Collections.Generic.EqualityComparer<TTopP>.Default.Equals(mTopP, other.mTopP)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            // Three steps of multiply-then-add: the seed product plus the temperature hash, times
            // the factor plus the token hash, times the factor plus the topP hash.
            return ((unchecked(793060020 * -1521134295) + System.Collections.Generic.EqualityComparer<TTemperature>.Default.GetHashCode(mTemperature)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TMaxOutputTokens>.Default.GetHashCode(mMaxOutputTokens)) * -1521134295 + System.Collections.Generic.EqualityComparer<TTopP>.Default.GetHashCode(mTopP)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            // Values go through their own parameterless ToString, so a double temperature prints
            // in the current culture; for example, 0.5 may appear as "0,5".
            return string.Format((System.IFormatProvider)null, "{{ temperature = {0}, maxOutputTokens = {1}, topP = {2} }}", new object[3]
            {
                mTemperature != null ? mTemperature.ToString() : (string)null,
                mMaxOutputTokens != null ? mMaxOutputTokens.ToString() : (string)null,
                mTopP != null ? mTopP.ToString() : (string)null
            }
            );
        }
    }
}
