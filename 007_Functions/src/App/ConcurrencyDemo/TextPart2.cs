/*
 * Wraps one text value in an immutable part whose equality, hash and string form all come from
 * that text.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class TextPart2<TText>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TText mText;
        public TText Text
        {
            get
            {
                return this.mText;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public TextPart2(TText text)
        {
            mText = text;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            TextPart2<TText> other = value as TextPart2<TText>;
            // For string text, the default comparer is ordinal and case-sensitive, so "Hi" and
            // "hi" make unequal parts.
            return (object)this == (object)other || other != null && System.Collections.Generic.EqualityComparer<TText>.Default.Equals(mText, other.mText)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            // A fixed constant product plus the text's hash. A null text adds 0, leaving the
            // constant alone.
            return unchecked(1096074325 * -1521134295) + System.Collections.Generic.EqualityComparer<TText>.Default.GetHashCode(mText)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            // Prints the text inside braces, for example "{ Text = hello }".
            return string.Format((System.IFormatProvider)null, "{{ Text = {0} }}", new object[1]
            {
                mText != null ? mText.ToString() : (string)null
            }
            );
        }
    }
}
