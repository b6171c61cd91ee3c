/*
 * Groups a role with its parts into one immutable value. The constructor stores both, and the
 * three overrides treat two turns with an equal role and equal parts as the same value.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class ContentTurn<TRole, TParts>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TRole mRole;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TParts mParts;

        public TRole Role
        {
            get
            {
                return this.mRole;
            }
        }

        public TParts parts
        {
            get
            {
                return this.mParts;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public ContentTurn(TRole role, TParts parts)
        {
            // Stores the arguments as given. When TParts is a reference type such as a list, the
            // caller's instance is shared, so later edits to it change what Equals and GetHashCode
            // see.
            mRole = role;
            mParts = parts;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            ContentTurn<TRole, TParts> other = value as ContentTurn<TRole, TParts>;
            // If TParts is an array or a List, the default comparer checks reference identity. Two
            // turns built from separate but identical part lists are therefore not equal.
            return (object)this == (object)other
            || other != null
                && System.Collections.Generic.EqualityComparer<TRole>.Default.Equals(mRole, other.mRole)
                && System.Collections.Generic.EqualityComparer<TParts>.Default.Equals(mParts, other.mParts)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            return (unchecked(607315664 * -1521134295) + System.Collections.Generic.EqualityComparer<TRole>.Default.GetHashCode(mRole)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TParts>.Default.GetHashCode(mParts)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            return string.Format((System.IFormatProvider)null, "{{ Role = {0}, parts = {1} }}", new object[2]
            {
                mRole != null ? mRole.ToString() : (string)null,
                mParts != null ? mParts.ToString() : (string)null
            }
            );
        }
    }
}
