/*
 * Defines two single-field immutable wrappers, one around an email address and one around an
 * address. Each gives value equality, a hash and a readable string built from its one field. They
 * are separate types, so an EmailAddressBox never equals an AddressBox even when the wrapped
 * values match.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class EmailAddressBox<TEmailAddress>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TEmailAddress mEmailAddress;
        public TEmailAddress emailAddress
        {
            get
            {
                return this.mEmailAddress;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public EmailAddressBox(TEmailAddress emailAddress)
        {
            mEmailAddress = emailAddress;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            EmailAddressBox<TEmailAddress> other = value as EmailAddressBox<TEmailAddress>;
            // The `as` cast also rejects EmailAddressBox with other type arguments. For example, a
            // box of string never equals a box of object holding the same text.
            return (object)this == (object)other || other != null && System.Collections.Generic.EqualityComparer<TEmailAddress>.Default.Equals(mEmailAddress, other.mEmailAddress)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            // With one field, the hash is the wrapped value's hash offset by a fixed constant
            // product. A null address adds 0, so it hashes to that constant alone.
            return unchecked(1354729280 * -1521134295) + System.Collections.Generic.EqualityComparer<TEmailAddress>.Default.GetHashCode(mEmailAddress)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            return string.Format((System.IFormatProvider)null, "{{ emailAddress = {0} }}", new object[1]
            {
                mEmailAddress != null ? mEmailAddress.ToString() : (string)null
            }
            );
        }
    }

    /// <summary>
    /// Same shape as EmailAddressBox around a field named address. If a field is added, keep
    /// Equals, GetHashCode and ToString in step.
    /// </summary>
    internal sealed class AddressBox<TAddress>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TAddress mAddress;
        public TAddress address
        {
            get
            {
                return this.mAddress;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public AddressBox(TAddress address)
        {
            mAddress = address;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            AddressBox<TAddress> other = value as AddressBox<TAddress>;
            return (object)this == (object)other || other != null && System.Collections.Generic.EqualityComparer<TAddress>.Default.Equals(mAddress, other.mAddress)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            return unchecked(2121321582 * -1521134295) + System.Collections.Generic.EqualityComparer<TAddress>.Default.GetHashCode(mAddress)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            // A null address prints as "{ address =  }".
            return string.Format((System.IFormatProvider)null, "{{ address = {0} }}", new object[1]
            {
                mAddress != null ? mAddress.ToString() : (string)null
            }
            );
        }
    }
}
