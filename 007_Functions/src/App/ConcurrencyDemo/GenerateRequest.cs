/*
 * Bundles request contents with a generation configuration in one immutable value object. The
 * constructor stores both, and Equals, GetHashCode and ToString read contents before
 * generationConfig. Two requests with equal contents and equal configs therefore behave as the
 * same key in a dictionary or set.
 */
namespace App.ConcurrencyDemo
{
    internal sealed class GenerateRequest<TContents, TGenerationConfig>
    {
        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TContents mContents;

        [System.Diagnostics.DebuggerBrowsableAttribute(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly TGenerationConfig mGenerationConfig;

        public TContents contents
        {
            get
            {
                return this.mContents;
            }
        }

        public TGenerationConfig generationConfig
        {
            get
            {
                return this.mGenerationConfig;
            }
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public GenerateRequest(TContents contents, TGenerationConfig generationConfig)
        {
            mContents = contents;
            mGenerationConfig = generationConfig;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override bool Equals(object value)
        {
            GenerateRequest<TContents, TGenerationConfig> other = value as GenerateRequest<TContents, TGenerationConfig>;
            // If TGenerationConfig is a type that overrides Equals, such as GenerationConfig,
            // configs compare by their fields. A list of contents, however, compares by reference.
            return (object)this == (object)other
            || other != null
                && System.Collections.Generic.EqualityComparer<TContents>.Default.Equals(mContents, other.mContents)
                && System.Collections.Generic.EqualityComparer<TGenerationConfig>.Default.Equals(mGenerationConfig, other.mGenerationConfig)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override int GetHashCode()
        {
            // Mixes the two hashes in order with a fixed seed and factor. Equal requests always
            // yield equal hashes because GetHashCode uses the same default comparers as Equals.
            return (unchecked(-1084802298 * -1521134295) + System.Collections.Generic.EqualityComparer<TContents>.Default.GetHashCode(mContents)) * -1521134295
            + System.Collections.Generic.EqualityComparer<TGenerationConfig>.Default.GetHashCode(mGenerationConfig)
            ;
        }

        [System.Diagnostics.DebuggerHiddenAttribute]
        public override string ToString()
        {
            // Nested wrapper values print through their own ToString, giving text such as "{
            // contents = ..., generationConfig = { temperature = ... } }".
            return string.Format((System.IFormatProvider)null, "{{ contents = {0}, generationConfig = {1} }}", new object[2]
            {
                mContents != null ? mContents.ToString() : (string)null,
                mGenerationConfig != null ? mGenerationConfig.ToString() : (string)null
            }
            );
        }
    }
}
