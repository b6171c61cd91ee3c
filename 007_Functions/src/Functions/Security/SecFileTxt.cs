using System.Globalization;

namespace Functions.Security
{
    /// <summary>Texts of the SecFiles screens: a localized string, or a fallback when the resource has none.</summary>
    public static class SecFileTxt
    {
        /// <summary>The localized text, or <paramref name="fallback"/> when it is null or empty.</summary>
        public static string S(string localized, string fallback) => string.IsNullOrEmpty(localized) ? fallback : localized;

        /// <summary>Same as <see cref="S"/>, for control texts.</summary>
        public static string TextOrFallback(string localized, string fallback) => S(localized, fallback);

        /// <summary>string.Format over the localized pattern; with no pattern the arguments are joined, so nothing is lost.</summary>
        public static string Format(string pattern, params object[] args)
        {
            if (string.IsNullOrEmpty(pattern)) return string.Join(" ", args ?? new object[0]);
            try { return string.Format(CultureInfo.CurrentCulture, pattern, args ?? new object[0]); }
            catch (System.FormatException) { return pattern + " " + string.Join(" ", args ?? new object[0]); }
        }
    }
}
