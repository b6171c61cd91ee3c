using System;

namespace MelnoRo.Extraction;

public class FuzzySearchFirst
{
    /// <summary>
    /// Find the FIRST fuzzy match of textToSearch inside biggerText, allowing up to (1 - toleranceLvl%) edit distance.
    /// </summary>
    /// <param name="biggerText">The text you search in.</param>
    /// <param name="textToSearch">The text you search for (the pattern).</param>
    /// <param name="toleranceLvl">Similarity threshold in percent (0..100). Example: 85 means up to 15% edit distance.</param>
    /// <param name="caseInsensitive">If true, matching ignores case.</param>
    /// <returns>A Match with Start, Length, EditDistance, SimilarityPercent. Null if not found.</returns>
    public static Match FuzzyFindFirst(string biggerText, string textToSearch, int toleranceLvl, bool caseInsensitive = true)
    {
        if (string.IsNullOrEmpty(biggerText) || string.IsNullOrEmpty(textToSearch))
            return null;
        if (toleranceLvl < 0 || toleranceLvl > 100)
            throw new ArgumentOutOfRangeException(nameof(toleranceLvl));

        ReadOnlySpan<char> bigger = caseInsensitive ? biggerText.ToLowerInvariant().AsSpan() : biggerText.AsSpan();
        ReadOnlySpan<char> pattern = caseInsensitive ? textToSearch.ToLowerInvariant().AsSpan() : textToSearch.AsSpan();

        int patLen = pattern.Length;
        // Tolerance 85 on a 20-char pattern gives floor(0.15*20)=3 allowed edits; tolerance 100
        // allows none, so only exact matches are found.
        int maxEdits = (int)Math.Floor(((100 - toleranceLvl) / 100.0) * patLen);
        if (maxEdits < 0) maxEdits = 0;

        // Candidate windows span patLen-maxEdits to patLen+maxEdits characters, never shorter than
        // one.
        int minLen = Math.Max(1, patLen - maxEdits);
        int maxLen = patLen + maxEdits;

        for (int start = 0; start < bigger.Length; start++)
        {
            int remaining = bigger.Length - start;
            // Once fewer characters remain than the shortest allowed window, no later start can
            // match either.
            if (remaining < minLen) break;

            int windowMaxAllowed = Math.Min(maxLen, remaining);

            // Try candidate lengths closest to the pattern length first: patLen, patLen-1, patLen+1, ...
            for (int delta = 0; ; delta++)
            {
                int shorterLen = patLen - delta;
                if (shorterLen >= minLen && shorterLen <= windowMaxAllowed)
                {
                    int dist = BoundedEditDistance(bigger.Slice(start, shorterLen), pattern, maxEdits);
                    if (dist >= 0)
                    {
                        // Similarity divides by the longer of the two lengths, so a match with 2
                        // edits on a 10-char window against an 8-char pattern reports 80%.
                        int denom = Math.Max(patLen, shorterLen);
                        double sim = 100.0 * (1.0 - (dist / (double)denom));

                        return new Match
                        {
                            Start = start,
                            Length = shorterLen,
                            EditDistance = dist,
                            SimilarityPercent = sim
                        };
                    }
                }

                // At delta 0 both lengths equal patLen, so the longer side is skipped to avoid
                // testing the same window twice.
                if (delta > 0)
                {
                    int longerLen = patLen + delta;
                    if (longerLen >= minLen && longerLen <= windowMaxAllowed)
                    {
                        int dist = BoundedEditDistance(bigger.Slice(start, longerLen), pattern, maxEdits);
                        if (dist >= 0)
                        {
                            int denom = Math.Max(patLen, longerLen);
                            double sim = 100.0 * (1.0 - (dist / (double)denom));

                            return new Match
                            {
                                Start = start,
                                Length = longerLen,
                                EditDistance = dist,
                                SimilarityPercent = sim
                            };
                        }
                    }
                }

                // Beyond maxEdits the length difference alone exceeds the budget, so no wider
                // delta can succeed.
                if (delta >= maxEdits) break;
            }
        }

        return null;
    }

    /// <summary>
    /// Banded Levenshtein distance between text and pattern.
    /// Returns -1 if it exceeds maxEdits.
    /// </summary>
    private static int BoundedEditDistance(ReadOnlySpan<char> text, ReadOnlySpan<char> pattern, int maxEdits)
    {
        int n = text.Length;
        int m = pattern.Length;

        // Quick length filter (if length differs more than maxEdits, can't be within maxEdits)
        if (Math.Abs(n - m) > maxEdits) return -1;

        // Two rolling rows keep memory at O(m) instead of a full n by m table.
        int[] prev = new int[m + 1];
        int[] cur = new int[m + 1];

        for (int j = 0; j <= m; j++) prev[j] = j;

        for (int i = 1; i <= n; i++)
        {
            // Bound band (classic trick): we only care about values <= maxEdits
            // So we can limit j range around i.
            int jMin = Math.Max(1, i - maxEdits);
            int jMax = Math.Min(m, i + maxEdits);

            // Cells outside the band are reset to a large value each row, so stale values from the
            // swapped row never leak into the minimum.
            cur[0] = i;
            for (int j = 1; j <= m; j++)
                cur[j] = 1000000; // "infinity-ish"

            for (int j = jMin; j <= jMax; j++)
            {
                int cost = (text[i - 1] == pattern[j - 1]) ? 0 : 1;

                int del = prev[j] + 1;
                int ins = cur[j - 1] + 1;
                int sub = prev[j - 1] + cost;

                int best = del;
                if (ins < best) best = ins;
                if (sub < best) best = sub;
                cur[j] = best;
            }

            // Early exit: if every value in the band is already > maxEdits, no point continuing.
            int rowMin = 1000000;
            for (int j = jMin; j <= jMax; j++)
                if (cur[j] < rowMin) rowMin = cur[j];

            // Row minima never decrease from one row to the next, so once all exceed maxEdits the
            // final distance must too.
            if (rowMin > maxEdits) return -1;

            (prev, cur) = (cur, prev);
        }

        // After the last swap the final row sits in prev, not cur.
        int dist = prev[m];
        if (dist > maxEdits) return -1;
        return dist;
    }

    public sealed class Match
    {
        public int Start { get; init; }          // index in biggerText (0-based)
        public int Length { get; init; }         // length of matched text (in characters)
        public int EditDistance { get; init; }   // edits vs pattern
        public double SimilarityPercent { get; init; } // heuristic similarity

        public override string ToString()
            => $"[{Start},{Length}] d={EditDistance} sim={SimilarityPercent:0.0}%";
    }
}
