/*
 * Wraps a MIME type and a data payload as an immutable pair with value semantics. The constructor
 * sets both fields once, and Equals, GetHashCode and ToString each read them in the same order, so
 * equal pairs hash alike and print alike.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class BlobPart<TMimeType, TData>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TMimeType mMimeType;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TData mData;

        public TMimeType mimeType
        {
            get
            {
                return this.mMimeType;
            }
        }

        public TData Data
        {
            get
            {
                return this.mData;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public BlobPart(TMimeType mimeType, TData data)
        {
            mMimeType = mimeType;
            mData = data;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            BlobPart<TMimeType, TData> other = value as BlobPart<TMimeType, TData>;
            // Identical references return true at once. Otherwise `other` is null for a null
            // argument, another type or a BlobPart with other type arguments, and the check fails.
            // For example, ("a","x") equals a separate ("a","x") but not ("a","y").
            return (object)this == (object)other
            || other != null
                && System.Collections.Generic.EqualityComparer<TMimeType>.Default.Equals(mMimeType, other.mMimeType)
                && System.Collections.Generic.EqualityComparer<TData>.Default.Equals(mData, other.mData)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            return (unchecked(1878135520 * -1521134295) + System.Collections.Generic.EqualityComparer<TMimeType>.Default.GetHashCode(mMimeType)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TData>.Default.GetHashCode(mData)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            // Each null field becomes a null argument, which string.Format prints as empty text,
            // so ("a", null) yields "{ mimeType = a, Data =  }".
            return string.Format((System.IFormatProvider)null, "{{ mimeType = {0}, Data = {1} }}", new object[2]
            {
                mMimeType != null ? mMimeType.ToString() : (string)null,
                mData != null ? mData.ToString() : (string)null
            }
            );
        }
    }
}
