/*
 * Describes a file attachment as three immutable values: an odata_typeReplaceCaptika587 value, a
 * name and the content bytes, all set once by the constructor. Equality, hashing and the string
 * form each cover the three fields in that order.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class FileAttachment<TODataType, TName, TContentBytes>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TODataType mODataType;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TName mName;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TContentBytes mContentBytes;

        /// <summary>
        /// The property name is used as it stands; the constructor fills it from the odataType
        /// parameter.
        /// </summary>
        public TODataType odata_typeReplaceCaptika587
        {
            get
            {
                return this.mODataType;
            }
        }

        public TName Name
        {
            get
            {
                return this.mName;
            }
        }

        public TContentBytes contentBytes
        {
            get
            {
                return this.mContentBytes;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public FileAttachment(TODataType odataType, TName name, TContentBytes contentBytes)
        {
            mODataType = odataType;
            mName = name;
            mContentBytes = contentBytes;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            FileAttachment<TODataType, TName, TContentBytes> other = value as FileAttachment<TODataType, TName, TContentBytes>;
            // Fields are compared in order, and comparison stops at the first mismatch. If
            // TContentBytes is byte[], the default comparer compares array references, so two
            // attachments holding copies of the same bytes are not equal.
            return (object)this == (object)other
            || other != null
                && System.Collections.Generic.EqualityComparer<TODataType>.Default.Equals(mODataType, other.mODataType)
                && System.Collections.Generic.EqualityComparer<TName>.Default.Equals(mName, other.mName)
                && System.Collections.Generic.EqualityComparer<TContentBytes>.Default.Equals(mContentBytes, other.mContentBytes)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            // Chains the three hashes as ((seed + h1) * f + h2) * f + h3 with the same fixed
            // factor f, so the result depends on which field holds which value.
            return ((unchecked(277974410 * -1521134295) + System.Collections.Generic.EqualityComparer<TODataType>.Default.GetHashCode(mODataType)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TName>.Default.GetHashCode(mName)) * -1521134295 + System.Collections.Generic.EqualityComparer<TContentBytes>.Default.GetHashCode(mContentBytes)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            // If contentBytes is an array, it prints as its type name, not its contents, since
            // ToString is called on it directly.
            return string.Format((System.IFormatProvider)null, "{{ odata_typeReplaceCaptika587 = {0}, Name = {1}, contentBytes = {2} }}", new object[3]
            {
                mODataType != null ? mODataType.ToString() : (string)null,
                mName != null ? mName.ToString() : (string)null,
                mContentBytes != null ? mContentBytes.ToString() : (string)null
            }
            );
        }
    }
}
