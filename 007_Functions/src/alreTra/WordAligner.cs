/*
 * Maps recognized words from one set of page coordinates onto another's. Words are paired across
 * the two sets by nearby position and near-identical text. Pairs whose offsets stray more than two
 * standard deviations from the mean are dropped, and the rest are averaged into one width/height
 * scale and one left/top offset. That transform is copied onto new word or line objects, and the
 * inputs are left as they were. The offset moves positions, while the scale resizes only widths
 * and heights.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DraviVo;

namespace alreTra
{
   
    

        public static class WordAligner
    {
        /// <summary>
        /// Compared inclusively and separately against the left and the top difference, so a
        /// candidate must lie inside this square around the source word.
        /// </summary>
        private const int POSITION_TOLERANCE = 1000; // pixels
        private const double OUTLIER_THRESHOLD = 2.0; // standard deviations

        /// <summary>
        /// The transform is estimated from the words of every line, flattened into one list. It is
        /// then applied to the aligned page's lines, so each returned line and its words are
        /// shifted and resized alike.
        /// </summary>
        public static List<CkRecoLine> AlignLines(CkRecoPage sourcePage, CkRecoPage alignedPage)
        {
            // Get all words from both pages
            var sourceWords = new List<CkRecoWord>();
            var alignedWords = new List<CkRecoWord>();


            foreach (CkRecoLine line in sourcePage.PageLines)
                foreach (var word in line.Words)
                    sourceWords.Add(word);

            foreach (CkRecoLine line in alignedPage.PageLines)
                foreach (var word in line.Words)
                    alignedWords.Add(word);

            // Find word pairs that match by content and similar position
            var wordPairs = RemoveOffsetOutliers(FindMatchingWordPairs(sourceWords, alignedWords));

            // Calculate scale and offset
            var (scaleX, scaleY, offsetX, offsetY) = CalculateTransformParameters(wordPairs);

            // Apply transformation to all words in alignedPage
            

            return ApplyTransformation(alignedPage.PageLines, (scaleX, scaleY, offsetX, offsetY));
        }


        /// <summary>
        /// Same pipeline as AlignLines, over flat lists: the result holds one new word per entry in
        /// wordsToAlign, in the same order.
        /// </summary>
        public static List <CkRecoWord> AlignWords(List<CkRecoWord> sourceWords, List<CkRecoWord> wordsToAlign)
        {
            // Find word pairs that match by content and similar position
            var wordPairs = RemoveOffsetOutliers(FindMatchingWordPairs(sourceWords, wordsToAlign));

            // Calculate scale and offset
            var (scaleX, scaleY, offsetX, offsetY) = CalculateTransformParameters(wordPairs);

            // Apply transformation to all words to align


            return ApplyTransformation(wordsToAlign, (scaleX, scaleY, offsetX, offsetY));
        }





        private static List<(CkRecoWord source, CkRecoWord aligned)> FindMatchingWordPairs(
                List<CkRecoWord> sourceWords, List<CkRecoWord> alignedWords)
        {
            var pairs = new List<(CkRecoWord, CkRecoWord)>();
            
            // Each source word yields at most one pair, but a used candidate is not removed, so
            // one aligned word can pair with several source words.
            foreach (var srcWord in sourceWords)
            {
                // Look for word with same text and similar position
                var match = alignedWords
                    .Where(w => Math.Abs(srcWord.Left - w.Left) <= POSITION_TOLERANCE &&
                               Math.Abs(srcWord.Top - w.Top) <= POSITION_TOLERANCE)
                    .OrderByDescending(w => srcWord.ReadString == w.ReadString)
                    .ThenBy(w => LevenshteinDistance(srcWord.ReadString, w.ReadString))
                    .ThenBy(w => 
                        Math.Abs(srcWord.Left - w.Left) +
                             Math.Abs(srcWord.Top - w.Top))
                    .FirstOrDefault();
               
                // Candidates are ranked exact text first (true sorts after false, hence
                // descending), then by edit distance, then by summed left and top distance. The
                // winner is kept only within two edits: 'Total' against 'Tota1' is 1 and pairs.
                if (match != null && LevenshteinDistance(srcWord.ReadString, match.ReadString) <= 2)
                    pairs.Add((srcWord, match));
            }


            return pairs;
        }


        private static List<(CkRecoWord source, CkRecoWord aligned)> RemoveOffsetOutliers(
            List<(CkRecoWord source, CkRecoWord aligned)> pairs)
        {

            // An empty list would make Average throw, so it is returned as is.
            if (!pairs.Any()) return pairs;

            // Calculate initial statistics
            double avgOffsetX = pairs.Average(p => p.source.Left - p.aligned.Left);
            double avgOffsetY = pairs.Average(p => p.source.Top - p.aligned.Top);

            // Population standard deviation, with outliers still inside the mean, filtered in one
            // pass. Equal offsets give 0 and every pair passes. With five or fewer pairs no value
            // can lie beyond two deviations, so nothing is dropped: X offsets 10,10,10,40 give
            // mean 17.5 and deviation about 13, and 40 is 22.5 away, under 26.
            double stdDevX = Math.Sqrt(pairs.Average(p => Math.Pow(p.source.Left - p.aligned.Left - avgOffsetX, 2)));
            double stdDevY = Math.Sqrt(pairs.Average(p => Math.Pow(p.source.Top - p.aligned.Top - avgOffsetY, 2)));

            // Filter out outliers (more than 2 standard deviations from the mean)
            return pairs.Where(p =>
                Math.Abs(p.source.Left - p.aligned.Left - avgOffsetX) <= OUTLIER_THRESHOLD * stdDevX &&
                Math.Abs(p.source.Top - p.aligned.Top - avgOffsetY) <= OUTLIER_THRESHOLD * stdDevY)
                .ToList();
        }


        private static (double scaleX, double scaleY, double offsetX, double offsetY) CalculateTransformParameters(
            List<(CkRecoWord source, CkRecoWord aligned)> pairs)
        {
            // No pairs yields the identity transform: scale 1 and offset 0.
            if (!pairs.Any())
                return (1.0, 1.0, 0, 0);

            double sumScaleX = 0, sumScaleY = 0;
            double sumOffsetX = 0, sumOffsetY = 0;
            int count = pairs.Count;

            // Scale is the mean of the per-pair width and height ratios, and offset is the mean of
            // source minus aligned position; widths 100/50 and 90/60 give scaleX 1.75.
            foreach (var (src, aligned) in pairs)
            {
                // Calculate scale ratios
                sumScaleX += (double)src.Width / aligned.Width;
                sumScaleY += (double)src.Height / aligned.Height;

                // Calculate offset
                sumOffsetX += src.Left - aligned.Left;
                sumOffsetY += src.Top - aligned.Top;
            }

            return (
                sumScaleX / count,
                sumScaleY / count,
                sumOffsetX / count,
                sumOffsetY / count
            );
        }




        private static List<CkRecoWord> ApplyTransformation(List<CkRecoWord> originalWords,
            (double scaleX, double scaleY, double offsetX, double offsetY) transform)
        {
            var transformedWords = new List<CkRecoWord>();
            foreach (var word in originalWords)
            {
                // Offsets are added to positions and scales multiply sizes, each cast to int with
                // truncation toward zero: Left 100 with offsetX 12.7 becomes 112.
                transformedWords.Add(new CkRecoWord
                {
                    ReadString = word.ReadString,
                    Left = (int)(word.Left + transform.offsetX),
                    Top = (int)(word.Top + transform.offsetY),
                    Width = (int)(word.Width * transform.scaleX),
                    Height = (int)(word.Height * transform.scaleY)
                });
            }

            return transformedWords;

        }


        private static List<CkRecoLine> ApplyTransformation(List<CkRecoLine> originalLines,
            (double scaleX, double scaleY, double offsetX, double offsetY) transform)
        {
            var transformedLines = new List<CkRecoLine>();
            foreach (var line in originalLines)
            {
                // The line box and each of its words get the same transform; ReadString is copied
                // and the source lines are not modified.
                var content = new CkRecoLine
                {
                    ReadString = line.ReadString,
                    Left = (int)(line.Left + transform.offsetX),
                    Top = (int)(line.Top + transform.offsetY),
                    Width = (int)(line.Width * transform.scaleX),
                    Height = (int)(line.Height * transform.scaleY)
                };
                
                foreach (var word in line.Words)
                {
                    content.Words.Add(new CkRecoWord
                    {
                        ReadString = word.ReadString,
                        Left = (int)(word.Left + transform.offsetX),
                        Top = (int)(word.Top + transform.offsetY),
                        Width = (int)(word.Width * transform.scaleX),
                        Height = (int)(word.Height * transform.scaleY)
                    });
                }
                transformedLines.Add(content);
            }

                return transformedLines;

        }


        // Helper method to calculate Levenshtein distance between two strings
        private static int LevenshteinDistance(string source, string target)
        {
            // A null or empty side gives the other string's length, or 0 when both are null or
            // empty.
            if (string.IsNullOrEmpty(source))
                return target?.Length ?? 0;

            if (string.IsNullOrEmpty(target))
                return source.Length;

            // distance[i, j] holds the edits needed to turn the first i characters of source into
            // the first j of target; row and column 0 are the cost of deleting or inserting
            // everything.
            int[,] distance = new int[source.Length + 1, target.Length + 1];

            for (int i = 0; i <= source.Length; i++)
                distance[i, 0] = i;

            for (int j = 0; j <= target.Length; j++)
                distance[0, j] = j;

            for (int i = 1; i <= source.Length; i++)
            {
                for (int j = 1; j <= target.Length; j++)
                {
                    int cost = (source[i - 1] == target[j - 1]) ? 0 : 1;

                    distance[i, j] = Math.Min(
                        Math.Min(
                            distance[i - 1, j] + 1,     // deletion
                            distance[i, j - 1] + 1),    // insertion
                        distance[i - 1, j - 1] + cost    // substitution
                    );
                }
            }

            // The bottom-right cell is the full distance; 'cat' to 'cut' is 1.
            return distance[source.Length, target.Length];
        }
    }
}
