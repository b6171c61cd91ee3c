/*
 * Dispatches named text clean-up rules by reflection and splits conditional sentences into two
 * operands and an operator. FillBox fills a shared static name-to-type table once, keyed by the
 * upper-cased public method names of ckCleanUpRuleCustom. ExecuteRule calls FillBox before each
 * lookup, creates an instance, fills arguments by parameter name, invokes the method and copies
 * the text and error message back. RuleConditionaStrip finds operators in a lower-cased sentence;
 * when several appear, it calls nextValue to pick the one followed by a known field keyword.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml.XPath;
using System.Text.Json;
using Functions;
using DraviVo;

namespace alreTra
{
    public static class boxOfRules
    {
        /// <summary>
        /// Shared by all callers. Every value is the same rule type, so the keys only decide which
        /// names count as rules.
        /// </summary>
        private static Dictionary<string, System.Type> theBox = new Dictionary<string, Type> { };


        public static bool FillBox()
        {

            try
            {
                // The unlocked check skips locking once the table is filled, and the second check
                // inside the lock stops a concurrent caller from filling it twice.
                if (theBox.Count == 0)
                {
                    
                    var r = new ckCleanUpRuleCustom();
                    Type typeInstance = r.GetType();

                    // Get all public methods of the rule type
                    var publicMethods = typeInstance.GetMethods().Where(m => m.IsPublic);

                    // Lock to prevent simultaneous adds to theBox
                    lock (theBox)
                    {
                        // Check again inside lock
                        if (theBox.Count > 0)
                        {
                            return true;
                        }

                        // GetMethods also returns inherited public members, so names such as
                        // TOSTRING or EQUALS become keys too.
                        foreach (var method in publicMethods)
                            theBox[method.Name.ToUpper()] = typeInstance;
                    }
                }

                return true;

            }
            catch (Exception ex)
            {

                // Any failure is logged and reported as false, leaving theBox as it stood.
                ckConfig.TrackLog("boxOfRules", ckConfig.LogError, string.Format("Failed to initialize rules: {0}", ex));
                return false;

            }

        }


        public static bool ExecuteRule(string ruleName, string[] parameters, ref string textStream, rulesContext rulesContext, bool bHalt, ref string errMsg)
        {
            // The FillBox result is ignored; after a failed fill, the lookup below reports the
            // rule as not found.
            FillBox();

            Type typeInstance = null;

            if (theBox.TryGetValue(ruleName.ToUpper(), out typeInstance))
            {

                // Create an instance of the class
                object classInstance = Activator.CreateInstance(typeInstance)!;
                typeInstance = classInstance.GetType();


                // Get the method information for the rule method
                var declaredMethods = typeInstance.GetMethods().Where(m => m.DeclaringType == typeInstance);

                // A type that declares no methods of its own gives the '(2)' not-found message.
                if (declaredMethods.Count() == 0)
                {
                    errMsg = ruleName + " not found(2)!";
                    return false;
                }
                MethodInfo methodInfo;

                // Only methods declared on the rule type itself are searched. A key that came from
                // an inherited method, such as TOSTRING, is absent here and falls back to the
                // first declared method.
                if (declaredMethods.FirstOrDefault(t => t.Name.ToString().ToUpper() == ruleName.ToString().ToUpper()) is not null)
                    methodInfo = declaredMethods.FirstOrDefault(t => t.Name.ToString().ToUpper() == ruleName.ToString().ToUpper())!;
                else
                    methodInfo = declaredMethods.First();  


                // Prepare parameters for the method call
                object[] methodParameters = new object[methodInfo.GetParameters().Length];
                int paramIndex = 0;


                // Arguments are matched by parameter name, not by position. Parameters with other
                // names stay null, and a null textStream is passed as an empty string.
                foreach (var param in methodInfo.GetParameters())
                {
                    switch (param.Name)
                    {
                        case "parameters":
                            methodParameters[paramIndex] = parameters;
                            break;
                        case "textStream":
                            methodParameters[paramIndex] = textStream == null ? "" : textStream;
                            break;
                        case "rulesContext":
                            methodParameters[paramIndex] = rulesContext;
                            break;
                        case "errMsg":
                            methodParameters[paramIndex] = errMsg;
                            break;



                        default:
                            break;
                    }
                    paramIndex++;
                }
                // Invoke the rule method dynamically

                var result = methodInfo.Invoke(classInstance, methodParameters);

                // A null return counts as failure; any other return must be a bool or the cast
                // below throws.
                if (result == null)
                    result = false;



                // Invoke copies ref values back into methodParameters. Reading indexes 1 and 3
                // relies on the rule declaring textStream second and errMsg fourth.
                if ((bool)result)
                {

                    textStream = methodParameters[1] == null ? "" : (string)methodParameters[1];
                    errMsg = (string)methodParameters[3];

                    return true;
                }
                else
                {
                    errMsg = (string)methodParameters[3];
                    return false;
                }


            }
            else
            {

                // Lookup is by upper-cased name, and an unknown name leaves textStream untouched.
                errMsg = ruleName + " not found!";
                return false;
            }

        }




        public static bool RuleConditionaStrip(string conditionalSentence, ref string condition1, ref string conditonalOperator
            , ref string condition2, ref string errMsg)
        {



            try
            {
                // Lower-casing makes operators and keywords case-insensitive, and the returned
                // conditions are lower-cased. A 200 ms regex timeout, like any exception here,
                // ends in errMsg and false.
                conditionalSentence = conditionalSentence.ToLower();
                // Create a regex with valid operator pattern
                Regex regex = new Regex(@"\|\|startwith\|\||\|\|!startwith\|\||\|\|contains\|\||\|\|!contains\|\||<>|=",
                                       RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(200));
                MatchCollection matches = regex.Matches(conditionalSentence);

                // No matches found
                if (matches.Count == 0)
                {
                    errMsg = "RuleConditionaStrip: No valid operator found in IfClause from " + conditionalSentence; 
                    return false;
                }

                // Check for singlematch
                if (matches.Count == 1)
                {
                    // With one operator the text is split around it: 'campovalor<>abc' gives
                    // 'campovalor', '<>' and 'abc', without trimming.
                    conditonalOperator = matches[0].Value;
                    string[] operands = conditionalSentence.Split(conditonalOperator);
                    condition1 = operands[0];
                    condition2 = operands[1];
                    return true;
                }

                // Rrefne based on keywords
                List<string> keywords = new List<string>();
                // Field names that may follow an operator. When several operators appear, the one
                // chosen is the first whose right side begins with one of these.
                keywords.Add("campopaginarecuperar");
                keywords.Add("campovalor");
                keywords.Add("fieldvalue");

                keywords.Add("largo");
                keywords.Add("length");
                keywords.Add("valor");
                keywords.Add("value");
                keywords.Add("textstream");
                keywords.Add("textoreconocido");
                keywords.Add("textstreamlenght");
                keywords.Add("largotextoreconocido");

                foreach (Match match in matches)
                {
                    int start = 0;
                    int end = 0;

                    List<string> values = new List<string>();
                    foreach (var value in keywords)
                    {
                        values.Add(match.Value + value);  //evalúa a una sola palabar adelante
                    }
                    // Only blanks are skipped while reading past the operator. For 'x=1 = valor'
                    // the first '=' fails and the second matches '=valor', giving the trimmed
                    // operands 'x=1' and 'valor'.
                    if (nextValue(conditionalSentence, match.Index, 1, values, ref start, ref end,ref errMsg))
                    {
                        conditonalOperator = match.Value;
                        string[] operands = conditionalSentence.Split(conditonalOperator);
                        condition1 = conditionalSentence.Substring(0, match.Index).Trim();
                        condition2 = conditionalSentence.Substring(match.Index + match.Value.Length).Trim();

                        return true;
                    }

                }

                // Several operators were found, but none was followed by a keyword.
                errMsg = "RuleConditionaStrip: operator could not be extracted from " + conditionalSentence;
                    return false;

            }
            catch (Exception ex)
            {
                errMsg = "RuleConditionaStrip: " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Reads characters from `from` in steps of direction, skipping whitespace, and reports
        /// whether the collected non-blank characters form one of values. On a forward match, start
        /// is `from` and end is the index of the last matched character; without a match, neither
        /// is set.
        /// </summary>
        public static bool nextValue(string originalText, int from, int direction, List<string> values, ref int start, ref int end, ref string errMsg)
        {

            // The two lengths bound the scan: comparison starts at the shortest value's length,
            // and the scan gives up once the longest is reached. An empty list leaves both at 0,
            // so the first character ends the scan with false.
            int maxValueLen = 0;
            int minValueLen = 0;
            int blanks = 0;
            string strValueX = "";

            foreach (var value in values)
            {
                if (maxValueLen < value.Length)
                    maxValueLen = value.Length;

                if (minValueLen == 0 || minValueLen > value.Length)
                    minValueLen = value.Length;

            }



            for (int i = from; i < originalText.Length; i = i + direction)
            {


                if (!string.IsNullOrEmpty(originalText.Substring(i, 1)) && string.IsNullOrWhiteSpace(originalText.Substring(i, 1)) || originalText.Substring(i, 1) == " ")
                    blanks = blanks + 1;
                else
                    strValueX = strValueX + originalText.Substring(i, 1);

                if (minValueLen <= strValueX.Length)
                    foreach (var value in values)
                    {
                        // Checks run as each character is added, so the first value equal to the
                        // collected prefix wins: '=valorx' matches '=valor'.
                        if (value.Length == strValueX.Length && value == strValueX.Substring(0, value.Length))
                        {
                            if (direction == 1)
                            {
                                start = from;
                                end = i;
                            }
                            else
                            {
                                start = i;
                                // For a backward scan, end adds the collected length and the
                                // skipped blanks to the stop index.
                                end = i + strValueX.Length + blanks;
                            }


                            return true;

                        }
                    }

                if (maxValueLen <= strValueX.Length)
                    return false;




            } // for (int i = from; i < originalText.Length; i=i+direction)


            // Reached when the text runs out before a match, including when `from` is already past
            // the end.
            return false;
        }

    }
}
