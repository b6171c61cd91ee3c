/*
 * Wraps a single message value in an immutable object with value equality, a matching hash and a
 * labelled string form.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class MessageBox2<TMessage>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TMessage mMessage;
        public TMessage message
        {
            get
            {
                return this.mMessage;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public MessageBox2(TMessage message)
        {
            mMessage = message;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            MessageBox2<TMessage> other = value as MessageBox2<TMessage>;
            // The same reference or an equal wrapped message means equal. For example, a
            // MessageBox2<string> holding "hi" equals another holding "hi" but not one holding
            // null.
            return (object)this == (object)other || other != null && System.Collections.Generic.EqualityComparer<TMessage>.Default.Equals(mMessage, other.mMessage)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            return unchecked(-1401644745 * -1521134295) + System.Collections.Generic.EqualityComparer<TMessage>.Default.GetHashCode(mMessage)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            // A null message gives "{ message =  }", since string.Format prints a null argument as
            // empty text.
            return string.Format((System.IFormatProvider)null, "{{ message = {0} }}", new object[1]
            {
                mMessage != null ? mMessage.ToString() : (string)null
            }
            );
        }
    }
}
