/*
 * Scores how alike two strings are and breaks text into lowercase word tokens. FuzzyMatcher.Score
 * derives its value from an edit distance built in a full dynamic-programming table.
 * Tokenizer.Tokenize splits camel-case words, lowercases the text and cuts it on spaces, tabs,
 * braces, parentheses, colons and semicolons. The two classes share no state.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace FuzzyMatching {
    internal class FuzzyMatcher : App.Twain.IStringSimilarity {
        /// <summary>
        /// The result is the longer length minus the edit distance, not a ratio: for "kitten" and
        /// "sitting" the distance is 3 and the longer length 7, so the score is 4; for "" and
        /// "abcde" it is 5 - 5 = 0.
        /// </summary>
        public float Score(string first, string second) {
            float distance = this.LevenshteinDistance(first, second);
            float maxLength = first.Length;
            if (maxLength < second.Length) {
                maxLength = second.Length;
            }
            // Only reached when both strings are empty, which scores 1.
            if (maxLength == 0f) {
                return 1f;
            }
            return maxLength - distance;
        }

        private int Min3(int first, int second, int third) {
            return Math.Min(Math.Min(first, second), third);
        }

        /// <summary>
        /// matrix[r, c] holds the edit distance between the first r characters of first and the
        /// first c characters of second, so the bottom-right cell is the full answer.
        /// </summary>
        private int LevenshteinDistance(string first, string second) {
            int firstLength = first.Length;
            int secondLength = second.Length;
            int[,] matrix = new int[firstLength + 1, secondLength + 1];
            int cost = 0;

            if (firstLength == 0) {
                return secondLength;
            }

            if (secondLength == 0) {
                return firstLength;
            }
            {
                // Row 0 and column 0 hold the cost of building a prefix from nothing by insertions
                // alone: 0, 1, 2, ...
                int row = 0;
                while (row <= firstLength) {
                    matrix[row, 0] = row++;
                }
            }
            {
                int column = 0;
                while (column <= secondLength) {
                    matrix[0, column] = column++;
                }
            }
            for (int row = 1; row <= firstLength; row++) {
                for (int column = 1; column <= secondLength; column++) {
                    // Characters are compared as one-character strings with ordinal equality, so a
                    // match costs 0 and a mismatch costs 1.
                    cost = ((!(second.Substring(column - 1, 1) == first.Substring(row - 1, 1))) ? 1 : 0);
                    matrix[row, column] = this.Min3(matrix[row - 1, column] + 1, matrix[row, column - 1] + 1, matrix[row - 1, column - 1] + cost);
                }
            }
            return matrix[firstLength, secondLength];
        }
    }
}

namespace App.Twain
{
    internal class Tokenizer
    {
        /// <summary>
        /// Skips one leading whitespace character, then cuts at the nearest CR, LF, tab, space or
        /// no-break space; for "a  b" the parts are "a", "" and "b".
        /// </summary>
        private System.Collections.ArrayList SplitOnWhitespace(string text) {
			System.Collections.ArrayList parts = new System.Collections.ArrayList(10);
			int end;
			for (int start = 0; start < text.Length; start = end)
			{
				if (char.IsWhiteSpace(text[start]))
				{
					start++;
				}
				end = text.Length;
				for (int n = 0; n < "\r\n\t \u00a0".Length; n++)
				{
					int index = text.IndexOf("\r\n\t \u00a0"[n], start);
					if (index < end & index != -1)
					{
						end = index;
					}
				}
				string part = text.Substring(start, end - start);
				parts.Add(part);
			}
			return parts;
		}

		private void SplitCamelCase(ref string text) {
			for (int i = 0; i < text.Length; i++)
			{
				if (char.IsSeparator(text[i]))
				{
					text = text.Replace(text[i].ToString(), " ");
				}
			}
			// Index 2 is the first index tested, and the last is text.Length - 2, so that text[num
			// + 1] stays in range; an upper-case letter at index 0 or 1 is never split off.
			int num = 1;
			while (num < text.Length - 2)
			{
				num++;
				if (char.IsUpper(text[num]) && char.IsLower(text[num + 1]))
				{
					if (!char.IsWhiteSpace(text[num - 1]) && !char.IsSeparator(text[num - 1]))
					{
						text = text.Insert(num, " ");
						// Steps past the inserted space so that the same capital is not tested
						// again; "MyFieldName" becomes "My Field Name".
						num++;
					}
				}
			}
		}

		public string[] Tokenize(string text) {
			// The capture group makes Split also return each delimiter as its own element, so
			// those elements must be filtered out below.
			Regex delimiters = new Regex("([ \\t{}():;])", RegexOptions.None, TimeSpan.FromSeconds(10.0));
			this.SplitCamelCase(ref text);
			text = text.ToLower();
			string[] tokens = delimiters.Split(text);
			System.Collections.ArrayList kept = new System.Collections.ArrayList();
			for (int m = 0; m < tokens.Length; m++)
			{
				// For "GetValue(x);" the split gives "get", " ", "value", "(", "x", ")", "", ";",
				// "", and only "get", "value" and "x" pass this test.
				if (delimiters.Matches(tokens[m]).Count <= 0 && tokens[m].Trim().Length > 0)
				{
					kept.Add(tokens[m]);
				}
			}
			tokens = new string[kept.Count];
			for (int n = 0; n < kept.Count; n++)
			{
				tokens[n] = (string)kept[n];
			}
			return tokens;
		}
    }
}
