/*
 * Wraps one inline data value in an immutable object that compares, hashes and prints by that
 * value.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class InlineDataPart<TInlineData>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TInlineData mInlineData;
        public TInlineData inlineData
        {
            get
            {
                return this.mInlineData;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public InlineDataPart(TInlineData inlineData)
        {
            mInlineData = inlineData;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            InlineDataPart<TInlineData> other = value as InlineDataPart<TInlineData>;
            // Two parts are equal when they are the same object or both wrap values the default
            // comparer calls equal. A null argument or another type gives false.
            return (object)this == (object)other || other != null && System.Collections.Generic.EqualityComparer<TInlineData>.Default.Equals(mInlineData, other.mInlineData)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            // The hash is the wrapped value's hash plus a fixed constant product, so parts with
            // equal data hash alike. A null value adds 0.
            return unchecked(-1320220649 * -1521134295) + System.Collections.Generic.EqualityComparer<TInlineData>.Default.GetHashCode(mInlineData)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            return string.Format((System.IFormatProvider)null, "{{ inlineData = {0} }}", new object[1]
            {
                mInlineData != null ? mInlineData.ToString() : (string)null
            }
            );
        }
    }
}
