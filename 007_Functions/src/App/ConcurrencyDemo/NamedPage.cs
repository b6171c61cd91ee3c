/*
 * Pairs a field name with a field page as one immutable value, read back through FieldName and
 * FieldPage. The overrides compare, hash and print the name first and the page second.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class NamedPage<TFieldName, TFieldPage>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TFieldName mFieldName;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TFieldPage mFieldPage;

        public TFieldName FieldName
        {
            get
            {
                return this.mFieldName;
            }
        }

        public TFieldPage FieldPage
        {
            get
            {
                return this.mFieldPage;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public NamedPage(TFieldName fieldName, TFieldPage fieldPage)
        {
            // Both values are stored without checks, so a null name or page is allowed and later
            // compares equal to another null.
            mFieldName = fieldName;
            mFieldPage = fieldPage;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            NamedPage<TFieldName, TFieldPage> other = value as NamedPage<TFieldName, TFieldPage>;
            return (object)this == (object)other
            || other != null
                && System.Collections.Generic.EqualityComparer<TFieldName>.Default.Equals(mFieldName, other.mFieldName)
                && System.Collections.Generic.EqualityComparer<TFieldPage>.Default.Equals(mFieldPage, other.mFieldPage)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            // Field order matters. NamedPage("a","b") and NamedPage("b","a") are unequal, and
            // because the name is mixed in before the multiplication, they usually hash
            // differently too.
            return (unchecked(-924899362 * -1521134295) + System.Collections.Generic.EqualityComparer<TFieldName>.Default.GetHashCode(mFieldName)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TFieldPage>.Default.GetHashCode(mFieldPage)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            // Prints as "{ FieldName = x, FieldPage = y }", using each value's own ToString.
            return string.Format((System.IFormatProvider)null, "{{ FieldName = {0}, FieldPage = {1} }}", new object[2]
            {
                mFieldName != null ? mFieldName.ToString() : (string)null,
                mFieldPage != null ? mFieldPage.ToString() : (string)null
            }
            );
        }
    }
}
