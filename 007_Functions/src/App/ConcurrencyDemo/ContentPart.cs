/*
 * Pairs a content type with a content value in an immutable object whose equality is by value
 * rather than by reference. Both fields are set once in the constructor. Equals compares them
 * pairwise, GetHashCode mixes their hashes and ToString prints them, each in the order content
 * type then content.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class ContentPart<TContentType, TContent>
    {
        /// <summary>
        /// Hidden from the debugger's variable view so that only the contentType property shows;
        /// mContent below is hidden the same way.
        /// </summary>
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TContentType mContentType;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TContent mContent;

        public TContentType contentType
        {
            get
            {
                return this.mContentType;
            }
        }

        public TContent content
        {
            get
            {
                return this.mContent;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public ContentPart(TContentType contentType, TContent content)
        {
            mContentType = contentType;
            mContent = content;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            ContentPart<TContentType, TContent> other = value as ContentPart<TContentType, TContent>;
            return (object)this == (object)other
            || other != null
                && System.Collections.Generic.EqualityComparer<TContentType>.Default.Equals(mContentType, other.mContentType)
                && System.Collections.Generic.EqualityComparer<TContent>.Default.Equals(mContent, other.mContent)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            // Starts from a fixed seed, adds the content type's hash, multiplies by a fixed factor
            // and adds the content's hash; a null field contributes 0. The seed product is wrapped
            // in unchecked because it overflows Int32 as a constant expression.
            return (unchecked(605309402 * -1521134295) + System.Collections.Generic.EqualityComparer<TContentType>.Default.GetHashCode(mContentType)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TContent>.Default.GetHashCode(mContent)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            return string.Format((System.IFormatProvider)null, "{{ contentType = {0}, content = {1} }}", new object[2]
            {
                mContentType != null ? mContentType.ToString() : (string)null,
                mContent != null ? mContent.ToString() : (string)null
            }
            );
        }
    }
}
