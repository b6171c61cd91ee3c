/*
 * Represents a mail message as six immutable values: subject, body, to, cc and bcc recipients, and
 * attachments. The constructor assigns each field once, and Equals, GetHashCode and ToString each
 * walk the six fields in that same order. A new field must therefore be added to all four members,
 * in matching positions, to keep equal messages hashing alike.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class MailMessage<TSubject, TBody, TToRecipients, TCcRecipients, TBccRecipients, TAttachments>
    {
        /// <summary>
        /// Fields are readonly but not deep-frozen: a recipient list passed in can still be
        /// modified through any other reference to it.
        /// </summary>
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TSubject mSubject;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TBody mBody;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TToRecipients mToRecipients;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TCcRecipients mCcRecipients;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TBccRecipients mBccRecipients;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TAttachments mAttachments;

        public TSubject subject
        {
            get
            {
                return this.mSubject;
            }
        }

        public TBody Body
        {
            get
            {
                return this.mBody;
            }
        }

        public TToRecipients toRecipients
        {
            get
            {
                return this.mToRecipients;
            }
        }

        public TCcRecipients ccRecipients
        {
            get
            {
                return this.mCcRecipients;
            }
        }

        public TBccRecipients bccRecipients
        {
            get
            {
                return this.mBccRecipients;
            }
        }

        public TAttachments attachments
        {
            get
            {
                return this.mAttachments;
            }
        }

        /// <summary>
        /// Parameters are positional, and several may share a type, such as the three recipient
        /// lists. Swapping toRecipients and bccRecipients still compiles but stores the values in
        /// the wrong fields.
        /// </summary>
        [System.Diagnostics.DebuggerHiddenAttribute]
        public MailMessage(TSubject subject, TBody body, TToRecipients toRecipients, TCcRecipients ccRecipients, TBccRecipients bccRecipients, TAttachments attachments)
        {
            mSubject = subject;
            mBody = body;
            mToRecipients = toRecipients;
            mCcRecipients = ccRecipients;
            mBccRecipients = bccRecipients;
            mAttachments = attachments;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            MailMessage<TSubject, TBody, TToRecipients, TCcRecipients, TBccRecipients, TAttachments> other = value as MailMessage<TSubject, TBody, TToRecipients, TCcRecipients, TBccRecipients, TAttachments>;
            // Comparison checks subject first and stops at the first field that differs. Recipient
            // and attachment collections compare by reference under the default comparer unless
            // their type overrides Equals, so two messages built from separate but identical lists
            // are not equal.
            return (object)this == (object)other
            || other != null
                && System.Collections.Generic.EqualityComparer<TSubject>.Default.Equals(mSubject, other.mSubject)
                && System.Collections.Generic.EqualityComparer<TBody>.Default.Equals(mBody, other.mBody)
                && System.Collections.Generic.EqualityComparer<TToRecipients>.Default.Equals(mToRecipients, other.mToRecipients)
                && System.Collections.Generic.EqualityComparer<TCcRecipients>.Default.Equals(mCcRecipients, other.mCcRecipients)
                && System.Collections.Generic.EqualityComparer<TBccRecipients>.Default.Equals(mBccRecipients, other.mBccRecipients)
                && System.Collections.Generic.EqualityComparer<TAttachments>.Default.Equals(mAttachments, other.mAttachments)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            // Five rounds of multiply-by-factor then add-next-hash fold the six field hashes
            // together, starting from a fixed seed. Moving a value from ccRecipients to
            // bccRecipients therefore usually changes the hash, even though the set of values is
            // the same.
            return (((((unchecked(940002341 * -1521134295) + System.Collections.Generic.EqualityComparer<TSubject>.Default.GetHashCode(mSubject)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TBody>.Default.GetHashCode(mBody)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TToRecipients>.Default.GetHashCode(mToRecipients)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TCcRecipients>.Default.GetHashCode(mCcRecipients)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TBccRecipients>.Default.GetHashCode(mBccRecipients)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TAttachments>.Default.GetHashCode(mAttachments)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            // Recipient and attachment fields print through their own ToString, so a List prints
            // its type name rather than its items. Null fields print as empty text between the
            // separators.
            return string.Format((System.IFormatProvider)null, "{{ subject = {0}, Body = {1}, toRecipients = {2}, ccRecipients = {3}, bccRecipients = {4}, attachments = {5} }}", new object[6]
            {
                mSubject != null ? mSubject.ToString() : (string)null,
                mBody != null ? mBody.ToString() : (string)null,
                mToRecipients != null ? mToRecipients.ToString() : (string)null,
                mCcRecipients != null ? mCcRecipients.ToString() : (string)null,
                mBccRecipients != null ? mBccRecipients.ToString() : (string)null,
                mAttachments != null ? mAttachments.ToString() : (string)null
            }
            );
        }
    }
}
