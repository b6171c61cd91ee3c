using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

namespace alreTra
{
    /// <summary>
    /// VB Like-style extraction utilities.
    /// 
    /// Design goals:
    ///  - Deterministic first-match behavior (Regex.Match).
    ///  - High performance via pattern conversion + Regex caching.
    ///  - Safe against catastrophic backtracking via timeout.
    /// </summary>
    public static class VbLikeExtractor
    {
        // Regex cache: (ignoreCase|timeoutMs|pattern) -> Regex
        private static readonly ConcurrentDictionary<string, Regex> _regexCache
            = new ConcurrentDictionary<string, Regex>(StringComparer.Ordinal);

        // Default execution timeout per match attempt (safety against long-running nested quantifiers)
        private static readonly TimeSpan _defaultTimeout = TimeSpan.FromSeconds(2);

        #region Main Migrated Methods

        /// <summary>
        /// Keeps only the first fragment of the stream that matches the Like pattern.
        /// Clears the stream and returns false if nothing matches.
        /// Matching ignores case and uses the default timeout.
        /// </summary>
        public static bool StringKeepPatternLike(ref string textStream, string likePattern)
        {
            return StringKeepPatternLike(ref textStream, likePattern, true, _defaultTimeout);
        }

        /// <summary>
        /// Overload with explicit case mode and timeout. On every failure path the stream is
        /// cleared, so callers never see the original text after a false return.
        /// </summary>
        public static bool StringKeepPatternLike(
            ref string textStream,
            string likePattern,
            bool ignoreCase,
            TimeSpan timeout)
        {
            if (textStream == null)
            {
                textStream = string.Empty;
                return false;
            }

            if (string.IsNullOrEmpty(likePattern))
            {
                textStream = string.Empty;
                return false;
            }

            try
            {
                // Pattern conversion and Regex construction can throw for a malformed set; the
                // bare catch turns that into a cleared stream and false.
                Regex regex = GetOrCreateRegex(likePattern, ignoreCase, timeout);

                Match m = regex.Match(textStream);

                if (m.Success)
                {
                    // Keep ONLY the matching fragment
                    textStream = m.Value;
                    return true;
                }

                textStream = string.Empty;
                return false;
            }
            catch (RegexMatchTimeoutException)
            {
                textStream = string.Empty;
                return false;
            }
            catch
            {
                textStream = string.Empty;
                return false;
            }
        }

        /// <summary>
        /// Returns true if the Like pattern matches the given text; the first match is returned.
        /// </summary>
        public static bool TryExtractFirstMatch(
           string textStream,
           string likePattern,
           out string matchValue,
           bool ignoreCase = true,
           TimeSpan? timeout = null)
        {
            matchValue = string.Empty;

            // Empty text returns false here, even for a pattern like "*" that would match empty.
            if (string.IsNullOrEmpty(textStream) || string.IsNullOrEmpty(likePattern))
                return false;

            try
            {
                Regex regex = GetOrCreateRegex(likePattern, ignoreCase, timeout ?? _defaultTimeout);
                Match m = regex.Match(textStream);

                if (!m.Success)
                    return false;

                matchValue = m.Value;
                return true;
            }
            catch (RegexMatchTimeoutException)
            {
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Extracts the most repeated match of a Like pattern.
        /// 
        /// - Applies VB Like wildcard conversion (*, ?, #, [set]).
        /// - Counts repetitions of each match (case-insensitive).
        /// - Returns the match with the highest count (earliest match wins on ties).
        /// 
        /// Note:
        /// If no match is found, the function returns false and the result remains string.Empty.
        /// </summary>
        public static bool TryExtractMostRepeatedMatch(
            string textStream,
            string likePattern,
            out string mostRepeatedMatch)
        {
            bool ignoreCase = true;
            mostRepeatedMatch = string.Empty;

            if (string.IsNullOrEmpty(textStream) || string.IsNullOrEmpty(likePattern))
                return false;

            try
            {
                Regex regex = GetOrCreateRegex(likePattern, ignoreCase, _defaultTimeout);

                // Count occurrences
                var counts = new Dictionary<string, int>(ignoreCase ? StringComparer.OrdinalIgnoreCase : StringComparer.Ordinal);

                // Track winner by max count; tie-breaker: earliest index in text
                string best = null;
                int bestCount = 0;
                int bestIndex = int.MaxValue;

                foreach (Match m in regex.Matches(textStream))
                {
                    if (!m.Success) continue;
                    // A pattern made only of '*' becomes ".*?", which matches empty at every
                    // position; skipping these keeps such a pattern from ever winning.
                    if (m.Length == 0) continue; // avoid counting empty matches

                    string val = m.Value;

                    int c;
                    if (counts.TryGetValue(val, out c))
                    {
                        c = c + 1;
                        counts[val] = c;
                    }
                    else
                    {
                        c = 1;
                        counts[val] = 1;
                    }

                    // Winner selection:
                    // 1) higher count
                    // 2) if tie -> earliest index
                    if (c > bestCount || (c == bestCount && m.Index < bestIndex))
                    {
                        bestCount = c;
                        best = val;
                        bestIndex = m.Index;
                    }
                }

                // bestCount stays 0 only when every match was empty or none was found.
                if (bestCount == 0)
                    return false;

                mostRepeatedMatch = best;
                return true;
            }
            catch (RegexMatchTimeoutException)
            {
                return false;
            }
            catch
            {
                return false;
            }
        }

        #endregion

        #region Pattern Conversion

        /// <summary>
        /// Builds (or retrieves from cache) a compiled Regex corresponding to
        /// a VB Like pattern.
        /// </summary>
        private static Regex GetOrCreateRegex(string likePattern, bool ignoreCase, TimeSpan timeout)
        {
            // TotalMilliseconds is formatted with the current culture, so the same timeout can
            // yield different keys under different cultures; this only adds cache entries.
            string cacheKey =
                (ignoreCase ? "1" : "0") + "||" +
                timeout.TotalMilliseconds.ToString() + "||" +
                likePattern;

            // The cache key holds every input that shapes the Regex, so two calls that differ only
            // in case mode or timeout get separate instances. Under a race the factory may run
            // twice and one result is dropped, which only costs time.
            return _regexCache.GetOrAdd(cacheKey, delegate (string _)
            {
                string regexPattern = ConvertVbLikeToRegex(likePattern);

                // Singleline lets '.' from '*' and '?' cross line breaks, so a pattern can span
                // several lines of the document.
                RegexOptions options =
                    RegexOptions.Compiled |
                    RegexOptions.Singleline |
                    RegexOptions.CultureInvariant;

                if (ignoreCase)
                    options |= RegexOptions.IgnoreCase;

                return new Regex(regexPattern, options, timeout);
            });
        }

        /// <summary>
        /// Converts VB Like syntax into .NET Regex syntax.
        /// 
        /// Supported tokens:
        ///  - *    → .*?
        ///  - ?    → .
        ///  - #    → \d
        ///  - [set]  → regex character class
        ///  - any other char → escaped literal
        /// </summary>
        private static string ConvertVbLikeToRegex(string likePattern)
        {
            var sb = new StringBuilder(likePattern.Length * 2);

            for (int i = 0; i < likePattern.Length; i++)
            {
                char c = likePattern[i];

                switch (c)
                {
                    case '*':
                        // The lazy form makes "A*B" on "AxBxB" match "AxB" rather than "AxBxB", so
                        // the first and shortest fragment is kept.
                        sb.Append(".*?");   // lazy: shortest match
                        break;

                    case '?':
                        sb.Append('.');
                        break;

                    case '#':
                        sb.Append("\\d");
                        break;

                    case '[':
                        AppendVbCharClass(likePattern, ref i, sb);
                        break;

                    default:
                        sb.Append(Regex.Escape(c.ToString()));
                        break;
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Converts a VB-style bracket expression [list] or [!list] into a regex class.
        /// 
        /// Examples:
        ///  VB:     [ABC]      → [ABC]
        ///  VB:     [!ABC]     → [^ABC]
        ///  VB:     [A-Z]      → [A-Z]
        ///  VB:     [!A-Z]     → [^A-Z]
        /// </summary>
        private static void AppendVbCharClass(string pattern, ref int index, StringBuilder regex)
        {
            int start = index;
            // The first ']' after '[' closes the set, so a ']' can never be a member; in "[a]b]"
            // the set is "a" and "b]" stays literal.
            int end = pattern.IndexOf(']', start + 1);

            if (end < 0)
            {
                // No closing bracket → treat as literal '['
                regex.Append("\\[");
                return;
            }

            string inner = pattern.Substring(start + 1, end - start - 1);

            if (inner.Length == 0)
            {
                // Empty set -> literal "[]"
                regex.Append("\\[\\]");
                index = end;
                return;
            }

            regex.Append('[');

            int idx = 0;
            // Only a leading '!' negates; a '!' later in the set is a plain member, e.g. "[a!]"
            // becomes "[a!]".
            if (inner[0] == '!')
            {
                regex.Append('^');
                idx = 1;
            }

            for (; idx < inner.Length; idx++)
            {
                char ch = inner[idx];

                switch (ch)
                {
                    case '\\':
                        regex.Append("\\\\");
                        break;

                    // Escaped so a '^' in the set stays a member instead of negating the regex
                    // class, e.g. "[^a]" matches '^' or 'a'.
                    case '^':
                        regex.Append("\\^");
                        break;

                    case ']':
                        regex.Append("\\]");
                        break;

                    default:
                        // '-' passes through unchanged, so ranges like "A-Z" carry over; a
                        // reversed range such as "[Z-A]" makes the Regex constructor throw, and
                        // callers turn that into a false return.
                        regex.Append(ch);
                        break;
                }
            }

            regex.Append(']');

            // index lands on the closing ']'; the caller's loop increment then steps past it.
            index = end;
        }

        #endregion

        #region Cache Management

        /// <summary>
        /// Clears the internal Regex cache.
        /// 
        /// Use only when:
        ///  - many unique patterns are processed,
        ///  - or runs require memory isolation / reset between batch jobs.
        /// </summary>
        public static void ClearCache()
        {
            // Regex objects already handed out stay usable; only later calls rebuild.
            _regexCache.Clear();
        }

        #endregion
    }
}
