/*
 * Holds a predicted label plus a label-to-score dictionary and turns them into a string according
 * to a filter mode. Scores are fractions, multiplied by 100 and compared with matchingLvl as
 * percentages.
 */
using Microsoft.ML.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace prireVia.ML
{
    public class DralanexPredictionLabeled
    {
        [ColumnName("PredictedLabel")]
        public string CLASSIFICATION_ID;
        public Dictionary<string, float> Score;

        /// <summary>
        /// Thresholds are strict: with matchingLvl 80, a score of 0.85 gives 85 and passes, while
        /// 0.80 gives 80 and is left out.
        /// </summary>
        public string getResult(string filterCriteria, float matchingLvl)
        {
            try
            {
                string result = "";

                // Empty text falls back to First; a null filter matches no case and takes the
                // default branch.
                if (filterCriteria == "")
                {
                    filterCriteria = "First";
                }

                switch (filterCriteria)
                {
                    case "First":
                        // Only the first entry the dictionary enumerates is checked, and a
                        // matchingLvl of 0 or less always returns an empty string. An empty Score
                        // makes First throw.
                        if (matchingLvl > 0)
                        {
                            if (matchingLvl < (Score.First().Value * 100))
                            {
                                result = Score.First().Key;
                            }
                        }
                        break;
                    case "ListAll":
                        foreach (KeyValuePair<string, float> tmpScore in Score)
                        {
                            // Each line reads like "key:   85%" followed by a newline. The percent
                            // uses default float formatting, so it may show decimals.
                            result = result + tmpScore.Key + ":   " + (tmpScore.Value * 100) + "%\n";
                        }
                        break;
                    case "ListAllComma":
                        // Keys only, joined by commas without spaces, whatever their score.
                        foreach (KeyValuePair<string, float> tmpScore in Score)
                        {
                            if (result == "")
                            {
                                result = tmpScore.Key;
                            }
                            else
                            {
                                result = result + "," + tmpScore.Key;
                            }
                        }
                        break;
                    // Same line format as ListAll, but only entries above matchingLvl are
                    // included; the result is empty when none pass.
                    case "ListMatched":
                        foreach (KeyValuePair<string, float> tmpScore in Score)
                        {
                            if (matchingLvl < (tmpScore.Value * 100))
                            {
                                result = result + tmpScore.Key + ":   " + (tmpScore.Value * 100) + "%\n";
                            }
                        }
                        break;
                    case "ListMatchedComma":
                        foreach (KeyValuePair<string, float> tmpScore in Score)
                        {
                            if (matchingLvl < (tmpScore.Value * 100))
                            {
                                if (result == "")
                                {
                                    result = tmpScore.Key;
                                }
                                else
                                {
                                    result = result + "," + tmpScore.Key;
                                }
                            }
                        }
                        break;
                    // Unknown mode names fall through to the full ListAll output.
                    default:
                        foreach (KeyValuePair<string, float> tmpScore in Score)
                        {
                            result = result + tmpScore.Key + ":   " + (tmpScore.Value * 100) + "%\n";
                        }
                        break;
                }

                return result;
            }
            catch (Exception ex)
            {
                string errorMessage = ex.Message;
                // A bare throw rethrows the original exception with its stack trace intact.
                throw;
            }
        }
    }
}
