using System;
using System.Collections.Generic;
using System.Linq;

namespace alreTra.ckTextSimilarity
{
    /// <summary>
    /// Similarity of two texts from 0 (nothing in common) to 1 (same words). Both texts are split into
    /// words (App.Twain.Tokenizer), every word pair is scored by edit distance (FuzzyMatching.FuzzyMatcher,
    /// turned into a 0..1 fraction of the longer word), the best pairs are matched one to one, and the score
    /// is twice the matched total over the word count of both texts.
    /// </summary>
    public class MatchsMaker
    {
        public float Score { get; }

        public MatchsMaker(string left, string right)
        {
            var tokenizer = new App.Twain.Tokenizer();
            var a = tokenizer.Tokenize(left ?? "");
            var b = tokenizer.Tokenize(right ?? "");
            if (a.Length == 0 && b.Length == 0) { Score = (left ?? "") == (right ?? "") ? 1f : 0f; return; }
            if (a.Length == 0 || b.Length == 0) { Score = 0f; return; }

            var matcher = new FuzzyMatching.FuzzyMatcher();
            var pairs = new List<(int i, int j, float s)>();
            for (int i = 0; i < a.Length; i++)
                for (int j = 0; j < b.Length; j++)
                {
                    int max = Math.Max(a[i].Length, b[j].Length);
                    pairs.Add((i, j, max == 0 ? 1f : matcher.Score(a[i], b[j]) / max));
                }
            var usedA = new bool[a.Length];
            var usedB = new bool[b.Length];
            float total = 0;
            foreach (var p in pairs.OrderByDescending(p => p.s))
            {
                if (usedA[p.i] || usedB[p.j]) continue;
                usedA[p.i] = usedB[p.j] = true;
                total += p.s;
            }
            Score = 2 * total / (a.Length + b.Length);
        }

        public float GetScore() => Score;
    }
}
