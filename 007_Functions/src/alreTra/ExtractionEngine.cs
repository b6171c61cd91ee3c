/*
 * Turns free text into lists of ExtractionResult items with the Microsoft.Recognizers.Text
 * recognizers, then narrows and reduces those lists to a single string. ExtractData is the entry
 * point. Text longer than 2010 characters is cut by SliceText into overlapping chunks, and
 * ExtractDataSplitText runs ExtractData on each chunk and shifts every Start back to a position in
 * the whole text. FilterData returns a filtered copy of such a list, and SelectData can call
 * FilterData first and then picks or joins TextSolved values. The table helpers parse bracketed
 * cell lines into a 2-D array and use FilterData's Multi mode to find a cell by column and row
 * names, while the remaining helpers trim text to its last lines or words, collect the words
 * before a position, and test the final character of an RFC string against a weighted mod-11 sum.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Recognizers.Text;
using Microsoft.Recognizers.Text.DateTime;
using Microsoft.Recognizers.Text.Number;
using Microsoft.Recognizers.Text.NumberWithUnit;
using Microsoft.Recognizers.Text.Sequence;
using DocumentFormat.OpenXml;
using DraviVo;
using DraviVo.ThImgOps;
using Microsoft.Identity.Client;
using Microsoft.SharePoint.Client;
using System.Data.SqlClient;

namespace alreTra
{
    /// <summary>
    /// All members are static and the class has no fields, so every call works only on its
    /// arguments. The methods with a catch block report failures through their ref error message,
    /// together with a null or false return.
    /// </summary>
    public static class ExtractionEngine
    {

        /// <summary>
        /// Runs ExtractData on each overlapping chunk from SliceText and merges the results in
        /// chunk order. The same chunkSize and chunkOffSet both slice the text and rebuild each
        /// chunk's start position below, and chunkSize must be positive. A chunk whose extraction
        /// fails returns null and is skipped, but errorMsg keeps that chunk's message.
        /// </summary>
        public static List<ExtractionResult> ExtractDataSplitText(string culture, string Text, string extractType, int chunkSize, int chunkOffSet, ref string errorMsg)
        {
            List<ExtractionResult> extractionResultMergedList = new List<ExtractionResult>();

            List<string> splittedText = SliceText(Text, chunkSize, chunkOffSet);
            List<ExtractionResult> oExtractionList;

            // segment is 1-based. It counts chunks so that the shift below can recompute where
            // each chunk began in the full text.
            int segment = 0;
            foreach (string textSegment in splittedText)
            {
                segment++;
                // When called from ExtractData with 2000 and 10, a full middle chunk is 2000 + 2 ×
                // 10 = 2020 characters. That is above ExtractData's 2010 limit, so such a chunk is
                // split once more into 2010- and 30-character pieces. The Start values that come
                // back are still relative to this chunk.
                oExtractionList = ExtractData(culture, textSegment, extractType, ref errorMsg);
                if (oExtractionList != null)
                {
                    // Worked shift for chunkSize 2000 and chunkOffSet 10: segment 1 adds max(0 -
                    // 10, 0) = 0, segment 2 adds 2000 - 10 = 1990, and segment 3 adds 3990. These
                    // are exactly the start indexes SliceText used for those chunks.
                    foreach (ExtractionResult extractionResult in oExtractionList)
                    {
                        // Start is moved from a chunk-relative position to a position based on the
                        // chunk's index, the chunk size and the overlap.
                        extractionResult.Start = extractionResult.Start + Math.Max(((segment - 1) * chunkSize) - chunkOffSet, 0);
                        // Start is shifted before this check, so a match that lies in the overlap
                        // of two chunks gets the same absolute Start in both. Contains relies on
                        // ExtractionResult's equality, so such a repeat is dropped only if that
                        // equality treats the two objects as equal.
                        if (!extractionResultMergedList.Contains(extractionResult))
                        {
                            extractionResultMergedList.Add(extractionResult);
                        }
                    }
                }
            }
            return extractionResultMergedList;
        }
        /// <summary>
        /// Returns an empty list for null or empty Text and the chunked result for long Text.
        /// Otherwise it returns one ExtractionResult per recognizer match, in the order the
        /// recognizer reports them. An extractType outside the switch yields an empty list. Any
        /// exception yields null, with errorMsg set and the message logged, so callers must handle
        /// both empty and null.
        /// </summary>
        public static List<ExtractionResult> ExtractData(string culture, string Text, string extractType, ref string errorMsg)
        {

            try
            {
                if ((Text == "") || (Text == null))
                {
                    return new List<ExtractionResult>();
                }
                // 2000 is the chunk size and 10 the overlap on each side. Splitting starts only
                // when Text is longer than their sum, 2010 characters.
                int maxExtractionLen = 2000;
                int maxExtractionOffSet = 10;

                if (Text.Length > maxExtractionLen + maxExtractionOffSet)
                {
                    return ExtractDataSplitText(culture, Text, extractType, maxExtractionLen, maxExtractionOffSet, ref errorMsg);
                }
                else
                {
                    List<ModelResult>? modelResultsList;

                    // culture2 is used only by the date recognizer; the number, age and sequence
                    // recognizers below get the caller's culture unchanged. Codes outside the
                    // switch, including full codes such as "es-mx", fall back to en-us for dates.
                    string culture2 = "en-us";
                    switch (culture)
                    {
                        case "es":
                            culture2 = "es-es";
                            break;
                        case "spa":
                            culture2 = "es-es";
                            break;
                        case "fr":
                            culture2 = "fr-fr";
                            break;
                        case "en":
                            culture2 = "en-us";
                            break;
                        case "pt":
                            culture2 = "pt-br";
                            break;
                    }
                    switch (extractType)
                    {
                        // The four date kinds run the same recognizer with the same options.
                        // extractType does not narrow the result types here, so the types returned
                        // are whatever the recognizer reports for the text. FilterData's TypeIn or
                        // TypeNotIn can narrow them afterwards.
                        case "date":
                        case "duration":
                        case "daterange":
                            modelResultsList = DateTimeRecognizer.RecognizeDateTime(Text, culture2, DateTimeOptions.None, null, true);
                            break;
                        case "dateAll":
                            modelResultsList = DateTimeRecognizer.RecognizeDateTime(Text, culture2, DateTimeOptions.None, null, true);
                            break;
                        case "number":
                            modelResultsList = NumberRecognizer.RecognizeNumber(Text, culture, NumberOptions.None, true);
                            break;
                        case "ordinal":
                            modelResultsList = NumberRecognizer.RecognizeOrdinal(Text, culture, NumberOptions.None, true);
                            break;
                        case "age":
                            modelResultsList = NumberWithUnitRecognizer.RecognizeAge(Text, culture, NumberWithUnitOptions.None, true);
                            break;
                        case "email":
                            modelResultsList = SequenceRecognizer.RecognizeEmail(Text, culture, SequenceOptions.None, true);
                            break;
                        case "IPAddress":
                            modelResultsList = SequenceRecognizer.RecognizeIpAddress(Text, culture, SequenceOptions.None, true);
                            break;
                        case "phoneNo":
                            modelResultsList = SequenceRecognizer.RecognizePhoneNumber(Text, culture, SequenceOptions.None, true);
                            break;
                        case "URL":
                            modelResultsList = SequenceRecognizer.RecognizeURL(Text, culture, SequenceOptions.None, true);
                            break;
                        default:
                            modelResultsList = null;
                            break;
                    }
                    // An unknown extractType leaves modelResultsList null and gives an empty list.
                    // A null return is kept for the exception path only.
                    List<ExtractionResult> extractionResults = new List<ExtractionResult>();
                    if (modelResultsList == null)
                    {
                        return extractionResults;
                    }
                    foreach (ModelResult res in modelResultsList)
                    {
                        ExtractionResult po = new ExtractionResult();
                        po.TextOriginal = res.Text;
                        po.Type = res.TypeName;
                        // Start is the recognizer's index into the Text passed to this call. When
                        // this call comes from ExtractDataSplitText, that Text is a chunk.
                        po.Start = res.Start;
                        var resolution = res.Resolution;
                        if (resolution != null)
                        {
                            // Every resolution key goes through the type switch, so for url, email
                            // and number the value of the last key enumerated ends up in
                            // TextSolved. po.Type is also the switch value, and the date branch
                            // below rewrites it. A later key is therefore switched on the
                            // rewritten type and falls through when that type has no case.
                            foreach (KeyValuePair<string, object> keyValue in resolution)
                            {
                                switch (po.Type)
                                {
                                    case "url":
                                        po.TextSolved = keyValue.Value.ToString();
                                        break;
                                    case "email":
                                        po.TextSolved = keyValue.Value.ToString();
                                        break;
                                    case "number":
                                        po.TextSolved = keyValue.Value.ToString();
                                        break;
                                    case "datetimeV2.daterange":
                                        // Whatever key the outer loop is on, this branch reads
                                        // only the "values" entry of the resolution, so its result
                                        // does not depend on key order.
                                        if ((res.TypeName == "datetimeV2.daterange") && (res.Resolution != null))
                                        {
                                            if (resolution.TryGetValue("values", out object valuesObj))
                                            {
                                                // Iterate the values list
                                                if (valuesObj is IEnumerable<object> valuesList)
                                                {
                                                    foreach (var valueObj in valuesList)
                                                    {
                                                        if (valueObj is IDictionary<string, string> valueDict)
                                                        {
                                                            valueDict.TryGetValue("start", out string start);
                                                            valueDict.TryGetValue("end", out string end);
                                                            valueDict.TryGetValue("timex", out string timex);

                                                            // TextSolved becomes "start,end". If one side is
                                                            // missing, the comma stays, so an open-ended range
                                                            // gives "start," or ",end".
                                                            if (!string.IsNullOrEmpty(start) || !string.IsNullOrEmpty(end))
                                                            {
                                                                po.TextSolved = start + "," + end;
                                                                break; // only the first range is kept
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        break;
                                    case "datetimeV2.date":
                                    case "datetimeV2.datetime":
                                    case "datetimeV2.duration":
                                        // The value must be a sequence of
                                        // Dictionary<string,string>; any other shape throws
                                        // InvalidCastException, and the catch returns null. When
                                        // there are several values, each one overwrites TextSolved
                                        // and Type, so the last one is kept.
                                        foreach (Dictionary<string, string> keyValue2 in ((IEnumerable<object>)keyValue.Value))
                                        {
                                            string timex = "";
                                            string value = "";
                                            string type = "";
                                            // Only the "value" and "type" entries are read; all
                                            // other keys in the dictionary are ignored.
                                            foreach (KeyValuePair<string, string> keyValue3 in keyValue2)
                                            {
                                                switch (keyValue3.Key)
                                                {
                                                    case "value":
                                                        value = keyValue3.Value;
                                                        break;
                                                    case "type":
                                                        type = keyValue3.Value;
                                                        break;
                                                }
                                            }
                                            po.Timex = timex;
                                            // A datetime value shaped "yyyy-MM-dd HH:mm:ss" is cut
                                            // at its first space to "yyyy-MM-dd" and relabelled
                                            // "date". That is the shape FilterData's date filters
                                            // parse with ParseExact. The test IndexOf(" ") > 0
                                            // leaves a value unchanged when it has no space or
                                            // starts with one.
                                            if (type == "datetime")
                                            {
                                                if (value.IndexOf(" ") > 0)
                                                {
                                                    value = value.Substring(0, value.IndexOf(" ")).Trim();
                                                }
                                                type = "date";
                                            }
                                            po.TextSolved = value;
                                            // po.Type is replaced by the resolution's own short
                                            // type, with datetime turned into "date", instead of
                                            // the "datetimeV2.*" name. TypeIn and TypeNotIn
                                            // filters must use these short names for such results,
                                            // while ranges keep "datetimeV2.daterange".
                                            po.Type = type;
                                        }
                                        break;
                                }
                            }
                        }
                        extractionResults.Add(po);
                    }
                    return extractionResults;
                }
            }
            catch (Exception exc)
            {
                // The exception message replaces errorMsg and is logged. Returning null separates
                // this failure from a run that simply found nothing, which returns an empty list.
                errorMsg = exc.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "alreTras.ExtractData", 1, 1, errorMsg);
                return null;
            }
        }
        /// <summary>
        /// Cuts text into pieces that each cover chunkSize characters plus up to offSet extra
        /// characters on both sides, clamped to the text bounds. For 4500 characters, chunkSize
        /// 2000 and offSet 10, the pieces are [0,2010), [1990,4010) and [3990,4500), so
        /// neighbouring pieces share 20 characters. Empty text gives an empty list. chunkSize must
        /// be positive, since at 0 the loop never advances.
        /// </summary>
        public static List<string> SliceText(string text, int chunkSize, int offSet)
        {
            List<string> chunks = new List<string>();
            for (int i = 0; i < text.Length; i += chunkSize)
            {
                // Calculate the number of characters remaining from the current position
                int remaining = text.Length - i;
                // Determine the actual number of characters to take for the current chunk
                int count = Math.Min(chunkSize, remaining);
                // Calculate the correct start and end positions with offset
                int start = Math.Max(i - offSet, 0);
                // end is built from count, not chunkSize, so the last piece stops at the text end.
                // For example, i = 4000 with 500 characters left gives end = min(4510, 4500) =
                // 4500.
                int end = Math.Min(i + count + offSet, text.Length);
                // Ensure end doesn't exceed the string length
                int length = end - start;
                string chunk = text.Substring(start, length);
                chunks.Add(chunk);
            }
            return chunks;
        }
        /// <summary>
        ///  Filter data Method (Unsolved, RegEx, In , MultiRegEx, MultiIn, NotIn, MinDate)
        /// </summary>
        public static List<ExtractionResult> FilterData(List<ExtractionResult> extractionList, string filterCriteria, string filterValue, ref string errMsg)
        {
            // Works on a shallow copy of the list, so removing items never changes the caller's
            // list. Filters that write TextSolved (Unsolved, NotIn, TypeIn, TypeNotIn) do change
            // the caller's objects. The list must not be null. Any exception, including a regex
            // timeout or a failed date parse, returns null with errMsg set and logged.
            try
            {
                List<ExtractionResult> oExtractionList = new List<ExtractionResult>();                          // result extractionList
                List<ExtractionResult> oExtractionListIn = extractionList.ToList();                             // txtOriginal of extractionList

                DateTime minDate;
                ExtractionResult minExtractionResult;
                DateTime maxDate;
                ExtractionResult maxExtractionResult;

                switch (filterCriteria)
                {
                    case "Unsolved":                                                                            // If value is not solved then use original value          
                        // Keeps every item. Only null or empty TextSolved values are filled from
                        // TextOriginal, and this is done in place.
                        foreach (ExtractionResult extractionResult in oExtractionListIn)
                            if (extractionResult.TextSolved == null || extractionResult.TextSolved == "") extractionResult.TextSolved = extractionResult.TextOriginal;
                        break;

                    case "RegEx":                                                                               // filterValue = "+52[0-9]{3}[0-9]{3}[0-9]{4}"
                        // Iterates over a snapshot (ToList) because items are removed from
                        // oExtractionListIn inside the loop. TextSolved is upper-cased and
                        // trimmed, and IgnoreCase is set, so the pattern's letter case does not
                        // matter. The pattern is not anchored, so it may match anywhere unless it
                        // uses ^ and $. An empty pattern drops every item, and a match running
                        // past 5 seconds throws and makes the method return null.
                        foreach (ExtractionResult extractionResult in oExtractionListIn.ToList())
                        {
                            if ((string.IsNullOrEmpty(extractionResult.TextSolved)) || (string.IsNullOrEmpty(filterValue))
                                    || (!Regex.IsMatch(extractionResult.TextSolved.ToUpper().Trim(), filterValue.Trim(), RegexOptions.IgnoreCase, TimeSpan.FromSeconds(5))))
                            {
                                oExtractionListIn.Remove(extractionResult);
                            }
                        }
                        break;

                    case "In":
                        // Wrapping in pipes makes membership whole-entry. With filterValue
                        // "+52|+529" the test string is "|+52|+529|", so a TextSolved of " +529"
                        // (trimmed to "+529") is kept, while "+5" is dropped. Entries inside
                        // filterValue are not trimmed, so "+52| +529" does not match "+529". A
                        // null TextSolved is always dropped.
                        filterValue = "|" + filterValue + "|";
                        foreach (ExtractionResult extractionResult in oExtractionListIn.ToList())            // filterValue = "+52|+529"
                            if ((extractionResult.TextSolved == null) ||
                                (!((filterValue).Trim()).ToUpper().Contains("|" + (extractionResult.TextSolved.Trim()).ToUpper() + "|")))
                                oExtractionListIn.Remove(extractionResult);
                        break;

                    case "Multi":                                                                              // filterValue = "+52[0-9]{10}|+529[0-9]{10}"
                        string[] candidateFilters;
                        // Candidates are tried left to right. Because the string is split on every
                        // "|", a %%REGEX%% pattern cannot contain its own alternation bar, and an
                        // empty candidate matches nothing.
                        candidateFilters = filterValue.Split("|");

                        // Each special token adds at most one item and ends the loop with break. A
                        // plain or %%FORCETO%% candidate's break only leaves the inner foreach, so
                        // the loop goes on and later candidates can add more items, possibly the
                        // same one again. TableExtractCell uses only the first item, so there
                        // candidate order sets the priority.
                        for (var index = 0; index < candidateFilters.Length; index++)
                        {
                            string candidate = candidateFilters[index];
                            // Tokens are recognised on the upper-cased candidate, so "%%mindate%%"
                            // works too. Anything written after a %%MINDATE%%, %%MAXDATE%% or
                            // %%ORDINALLAST%% token is ignored.
                            string filterValue1 = candidate.ToUpper().Trim();
                            if (filterValue1.StartsWith("%%MINDATE%%"))
                            {
                                // Delegates to the MinDate filter on the full input list. If no
                                // item holds a recognisable date, the loop moves on to the next
                                // candidate.
                                List<ExtractionResult> extractionResultListMinDate = FilterData(oExtractionListIn, "MinDate", "", ref errMsg);
                                if (extractionResultListMinDate.Count > 0)
                                {
                                    oExtractionList.Add(extractionResultListMinDate[0]);
                                    break;
                                }
                            }
                            else if (filterValue1.StartsWith("%%MAXDATE%%"))
                            {
                                List<ExtractionResult> extractionResultListMaxDate = FilterData(oExtractionListIn, "MaxDate", "", ref errMsg);
                                if (extractionResultListMaxDate.Count > 0)
                                { oExtractionList.Add(extractionResultListMaxDate[0]); break; }
                            }
                            else if (filterValue1.StartsWith("%%REGEX%%"))
                            {
                                // The pattern keeps its case here, and RegEx matching ignores
                                // case.
                                filterValue1 = Regex.Replace(candidate, "%%REGEX%%", string.Empty, RegexOptions.IgnoreCase, TimeSpan.FromSeconds(5)).Trim();
                                List<ExtractionResult> extractionResultList = FilterData(oExtractionListIn, "RegEx", filterValue1, ref errMsg);
                                if (extractionResultList.Count > 0) { oExtractionList.Add(extractionResultList[0]); break; }
                            }
                            else if (filterValue1.StartsWith("%%ORDINALLAST%%"))
                            {
                                // Takes the last item of the input. On an empty input the index is
                                // -1, which throws, and the method returns null.
                                oExtractionList.Add(oExtractionListIn[oExtractionListIn.Count - 1]);
                                break;
                            }
                            else if (filterValue1.StartsWith("%%ORDINAL"))
                            {
                                // %%ORDINAL2%% selects index 2, the third item, counting from
                                // zero. A token without digits, or with an index at or past the
                                // end, skips to the next candidate instead of failing. This branch
                                // must stay after the %%ORDINALLAST%% test, because that token
                                // also starts with "%%ORDINAL".
                                int picked = 0;
                                Match match = Regex.Match(filterValue1, @"%%ORDINAL(\d+)%%", RegexOptions.IgnoreCase, TimeSpan.FromSeconds(5));
                                if (!match.Success) { continue; }
                                // Digits too large for an int make TryParse fail and leave picked
                                // at 0, so the first item is taken.
                                int.TryParse(match.Groups[1].Value, NumberStyles.Number, CultureInfo.CurrentCulture, out picked);
                                if (picked >= oExtractionListIn.Count) { continue; }
                                oExtractionList.Add(oExtractionListIn[picked]);
                                break;
                            }
                            else
                            {
                                decimal extractedForceToValue = 0;
                                // "%%FORCETO80%%INVOICE" reads 80 as the similarity percent and
                                // leaves "INVOICE" as the text to find. The Replace works on the
                                // original candidate, and its result is upper-cased again. Without
                                // a FORCETO token the percent stays 0, which limits FuzzyContains
                                // to a plain substring test.
                                if (filterValue1.StartsWith("%%FORCETO"))
                                {
                                    Match match = Regex.Match(filterValue1, @"%%FORCETO(\d+)%%", RegexOptions.IgnoreCase, TimeSpan.FromSeconds(5));
                                    if (match.Success)
                                    {
                                        decimal.TryParse(match.Groups[1].Value, NumberStyles.Number, CultureInfo.CurrentCulture, out extractedForceToValue);
                                    }
                                    filterValue1 = Regex.Replace(candidate, @"%%ForceTo.*?%%", string.Empty, RegexOptions.IgnoreCase, TimeSpan.FromSeconds(5)).ToUpper().Trim();
                                }

                                decimal outForceToValue = 0;
                                string outputLog = "";
                                // Only the first item in list order that matches this candidate is
                                // taken. Items with empty TextSolved are skipped.
                                foreach (ExtractionResult extractionResult in oExtractionListIn.ToList())
                                {
                                    if ((!string.IsNullOrEmpty(filterValue1)) && (!string.IsNullOrEmpty(extractionResult.TextSolved))
                                        && (FuzzyContains(extractionResult.TextSolved.ToUpper().Trim(), filterValue1, extractedForceToValue, out outForceToValue, out outputLog)))
                                    {
                                        oExtractionList.Add(extractionResult);
                                        break;
                                    }
                                }
                            }
                        }
                        // Multi replaces the input with the items gathered per candidate, in
                        // candidate order rather than list order.
                        oExtractionListIn = oExtractionList;
                        break;
                    case "NotIn":
                        // NotIn compares TextSolved exactly, with no trimming and
                        // case-sensitively, unlike In. A null TextSolved is replaced by "" on the
                        // caller's object.
                        foreach (ExtractionResult extractionResult in oExtractionListIn.ToList())            // filterValue = "+52|+529"
                        {
                            if (extractionResult.TextSolved == null) extractionResult.TextSolved = "";
                            filterValue = "|" + filterValue + "|";
                            if (filterValue.Contains("|" + extractionResult.TextSolved + "|"))
                                oExtractionListIn.Remove(extractionResult);
                        }
                        break;

                    case "TypeIn":
                        // Keeps items whose Type appears in the pipe-separated filterValue. Type
                        // is compared case-sensitively, and for date, datetime and duration
                        // results it is the short type ExtractData wrote.
                        foreach (ExtractionResult extractionResult in oExtractionListIn.ToList())            // filterValue = "+52|+529"
                        {
                            if (extractionResult.TextSolved == null) extractionResult.TextSolved = "";
                            filterValue = "|" + filterValue + "|";
                            if (!filterValue.Contains("|" + extractionResult.Type + "|"))
                                oExtractionListIn.Remove(extractionResult);
                        }
                        break;
                    case "TypeNotIn":
                        // The reverse of TypeIn: it removes the items whose Type is listed.
                        foreach (ExtractionResult extractionResult in oExtractionListIn.ToList())
                        {
                            if (extractionResult.TextSolved == null) extractionResult.TextSolved = "";
                            filterValue = "|" + filterValue + "|";
                            if (filterValue.Contains("|" + extractionResult.Type + "|"))
                                oExtractionListIn.Remove(extractionResult);
                        }
                        break;

                    // Each TextSolved is recognised again as a date with the "es" culture, and the
                    // first result is parsed as yyyy-MM-dd. The item with the latest date is kept;
                    // on a tie the earlier item stays, because the comparison is strict. The
                    // result holds at most one item. A first result whose TextSolved is not
                    // exactly yyyy-MM-dd makes ParseExact throw and the method return null.
                    case "MaxDate":
                        // new DateTime() is only a placeholder. The null check on
                        // maxExtractionResult makes the first dated item win regardless of this
                        // value.
                        maxDate = new DateTime();
                        maxExtractionResult = null;
                        foreach (ExtractionResult extractionResult in oExtractionListIn)
                        {
                            if (extractionResult.TextSolved != null)
                            {
                                List<ExtractionResult> extractionResultDateList = ExtractData("es", extractionResult.TextSolved, "date", ref errMsg);
                                if (extractionResultDateList.Count > 0)
                                {
                                    if ((maxExtractionResult == null) || (maxDate < DateTime.ParseExact(extractionResultDateList[0].TextSolved, "yyyy-MM-dd", null)))
                                    {
                                        maxDate = DateTime.ParseExact(extractionResultDateList[0].TextSolved, "yyyy-MM-dd", null);
                                        maxExtractionResult = extractionResult;
                                    }
                                }
                            }
                        }
                        if (maxExtractionResult != null)
                        {
                            oExtractionList.Add(maxExtractionResult);
                        }
                        oExtractionListIn = oExtractionList;
                        break;

                    case "MinDate":
                        // Mirrors MaxDate with the comparison reversed: the earliest date wins,
                        // and ties keep the earlier item.
                        minDate = new DateTime();
                        minExtractionResult = null;
                        foreach (ExtractionResult extractionResult in oExtractionListIn)
                        {
                            if (extractionResult.TextSolved != null)
                            {
                                List<ExtractionResult> extractionResultDateList = ExtractData("es", extractionResult.TextSolved, "date", ref errMsg);
                                if (extractionResultDateList.Count > 0)
                                {
                                    if ((minExtractionResult == null) || (minDate > DateTime.ParseExact(extractionResultDateList[0].TextSolved, "yyyy-MM-dd", null)))
                                    {
                                        minDate = DateTime.ParseExact(extractionResultDateList[0].TextSolved, "yyyy-MM-dd", null);
                                        minExtractionResult = extractionResult;
                                    }
                                }
                            }
                        }
                        if (minExtractionResult != null)
                        {
                            oExtractionList.Add(minExtractionResult);
                        }
                        oExtractionListIn = oExtractionList;
                        break;
                    case "FutureDates":
                        // Keeps items whose recognised date is earlier than DateTime.Now. Dates
                        // are parsed at midnight, so an item dated today counts as earlier than
                        // now. Items with null TextSolved are dropped. Every other item must yield
                        // at least one date, because the first result is indexed without a count
                        // check; an empty list throws and the method returns null.
                        foreach (ExtractionResult extractionResult in oExtractionListIn.ToList())
                        {
                            if (extractionResult.TextSolved != null)
                            {
                                List<ExtractionResult> extractionResultDateList = ExtractData("es", extractionResult.TextSolved, "date", ref errMsg);
                                DateTime extractedDate = DateTime.ParseExact(extractionResultDateList[0].TextSolved, "yyyy-MM-dd", null);
                                if (DateTime.Now > extractedDate)
                                {
                                    oExtractionList.Add(extractionResult);
                                }
                            }
                        }
                        oExtractionListIn = oExtractionList;
                        break;

                    case "PastDates":
                        // Keeps items whose recognised date is later than DateTime.Now. The same
                        // null and must-yield-a-date rules as the branch above apply.
                        foreach (ExtractionResult extractionResult in oExtractionListIn.ToList())
                        {
                            if (extractionResult.TextSolved != null)
                            {
                                List<ExtractionResult> extractionResultDateList = ExtractData("es", extractionResult.TextSolved, "date", ref errMsg);
                                DateTime futureDate = DateTime.ParseExact(extractionResultDateList[0].TextSolved, "yyyy-MM-dd", null);
                                if (DateTime.Now < futureDate)
                                {
                                    oExtractionList.Add(extractionResult);
                                }
                            }
                        }
                        oExtractionListIn = oExtractionList;
                        break;

                    case "Solved":                                                                          // If there is a solved value then do nothing
                        break;

                    // An unknown criterion returns an empty list, not null, with errMsg set and
                    // logged. Callers that only check for null will simply see no results.
                    default:
                        oExtractionListIn = oExtractionList;
                        errMsg = "Unexpected filter";
                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "alreTras.FilterData", 1, 1, errMsg);
                        break;
                }
                // Every branch leaves its result in oExtractionListIn, either the trimmed copy or
                // the list of picked items.
                oExtractionList = oExtractionListIn;
                return oExtractionList;
            }
            catch (Exception exc)
            {
                errMsg = exc.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "alreTras.FilterData", 1, 1, errMsg);
                return null;
            }
        }
        /// <summary>
        ///  Extraction data from original text (ExtractDataDates, ExtractDataNumbers, ExtractDataSSN, ExtractDataURL)
        /// </summary>
        public static string SelectData(List<ExtractionResult> oExtractionList, string Text, string selectionCriteria, string filterCriteria, string filterValue, ref string errorMsg)
        {
            // Filtering runs first only when filterCriteria is non-empty; then selectionCriteria
            // reduces the list to one string. A null list, a null selectionCriteria or an unknown
            // criterion gives "". Text is read only by NearText. If FilterData fails and returns
            // null, the loops below throw and this method returns null with errorMsg set.
            try
            {
                // Filtering data
                if (oExtractionList == null)
                {
                    return "";
                }
                if ((filterCriteria != null) && (filterCriteria != ""))
                {
                    oExtractionList = FilterData(oExtractionList, filterCriteria, filterValue, ref errorMsg);
                };

                // selecting data
                string aux = "";
                if (selectionCriteria != null)
                {
                    switch (selectionCriteria)
                    {
                        case ("Min"):
                            // Min and Max compare strings case-insensitively with the invariant
                            // culture, not as numbers. For "9" and "10", Min returns "10". Dates
                            // written as yyyy-MM-dd do sort in time order this way. Empty values
                            // are skipped, and on equal values the later item wins for Min.
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                if ((extractionResult.TextSolved != null) && (extractionResult.TextSolved != ""))
                                {
                                    if ((string.Compare(aux, extractionResult.TextSolved, true, CultureInfo.InvariantCulture) != -1) || aux == "")
                                    {
                                        aux = extractionResult.TextSolved;
                                    }
                                }
                            }
                            break;
                        case ("Max"):
                            // Max takes a value only when the current one sorts strictly lower, so
                            // on equal values the first item stays.
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                if ((extractionResult.TextSolved != null) && (extractionResult.TextSolved != ""))
                                {
                                    if ((string.Compare(aux, extractionResult.TextSolved, true, CultureInfo.InvariantCulture) == -1) || aux == "")
                                    {
                                        aux = extractionResult.TextSolved;
                                    }
                                }
                            }
                            break;
                        case ("All"):
                            // Joins every item with a newline, falling back to TextOriginal where
                            // TextSolved is empty, so unresolved matches still appear. If the
                            // first collected text is empty, the next one starts the string
                            // instead of leaving a blank line.
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                string textCollected = extractionResult.TextSolved;
                                if ((textCollected == null) || (textCollected == ""))
                                {
                                    textCollected = extractionResult.TextOriginal;
                                }
                                if (aux == "")
                                {
                                    aux = textCollected;
                                }
                                else
                                {
                                    aux = aux + Environment.NewLine + textCollected;
                                }
                            }
                            break;
                        case ("AllSolved"):
                            // Unlike All, there is no fallback. A null TextSolved adds an empty
                            // line. If the first value is null, aux becomes null and the result
                            // begins with a newline, and a single null item returns null.
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                string textCollected = extractionResult.TextSolved;
                                if (aux == "")
                                {
                                    aux = textCollected;
                                }
                                else
                                {
                                    aux = aux + Environment.NewLine + textCollected;
                                }
                            }
                            break;
                        case ("All|"):
                            // Same as All, but joined with "|".
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                string textCollected = extractionResult.TextSolved;
                                if ((textCollected == null) || (textCollected == ""))
                                {
                                    textCollected = extractionResult.TextOriginal;
                                }
                                if (aux == "")
                                {
                                    aux = textCollected;
                                }
                                else
                                {
                                    aux = aux + "|" + textCollected;
                                }
                            }
                            break;
                        case ("AllComma"):
                            // Same as All, but joined with commas. A value that itself holds a
                            // comma, such as a range "start,end", is not escaped.
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                string textCollected = extractionResult.TextSolved;
                                if ((textCollected == null) || (textCollected == ""))
                                {
                                    textCollected = extractionResult.TextOriginal;
                                }
                                if (aux == "")
                                {
                                    aux = textCollected;
                                }
                                else
                                {
                                    aux = aux + "," + textCollected;
                                }
                            }
                            break;
                        case ("First"):
                            // Picks the solved item with the smallest Start; for chunked text,
                            // Start is already the position in the whole text. OrderBy is stable,
                            // so equal Starts keep list order. The method returns at once, and
                            // with no solved item the break leads to "".
                            ExtractionResult resultPrior = (from p in oExtractionList where p.TextSolved != null && p.TextSolved != "" orderby p.Start select p).FirstOrDefault();
                            if (resultPrior != null)
                            {
                                return aux + resultPrior.TextSolved;
                            }
                            break;
                        case ("MostRepeated"):
                            // Counts each distinct TextSolved exactly and case-sensitively. The
                            // later loop keeps a key only when its count is strictly higher, so
                            // with a tie the key the dictionary enumerates first wins.
                            Dictionary<string, int> dictMostRepeated = new Dictionary<string, int>();
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                if ((extractionResult.TextSolved != null) && (extractionResult.TextSolved != ""))
                                {
                                    if (dictMostRepeated.ContainsKey(extractionResult.TextSolved))
                                    {
                                        dictMostRepeated[extractionResult.TextSolved] = dictMostRepeated[extractionResult.TextSolved] + 1;
                                    }
                                    else
                                    {
                                        dictMostRepeated.Add(extractionResult.TextSolved, 1);
                                    }
                                }
                            }
                            var maxRepeated = 0;
                            foreach (KeyValuePair<string, int> keyValue in dictMostRepeated)
                            {
                                if (keyValue.Value > maxRepeated)
                                {
                                    aux = keyValue.Key;
                                    maxRepeated = keyValue.Value;
                                }
                            }
                            break;
                        case ("TxtShorter"):
                            // Returns the shortest non-empty TextSolved; the first of equal length
                            // wins.
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                if ((extractionResult.TextSolved != null) && (extractionResult.TextSolved != ""))
                                {
                                    if ((extractionResult.TextSolved.Length < aux.Length) || (aux == ""))
                                    {
                                        aux = extractionResult.TextSolved;
                                    }
                                }
                            }
                            break;
                        case ("TxtLarger"):
                            // Returns the longest non-empty TextSolved. Since aux starts empty,
                            // any non-empty value beats it, and the first of equal length wins.
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                if ((extractionResult.TextSolved != null) && (extractionResult.TextSolved != ""))
                                {
                                    if (extractionResult.TextSolved.Length > aux.Length)
                                    {
                                        aux = extractionResult.TextSolved;
                                    }
                                }
                            }
                            break;
                        case ("Detail"):
                            // Builds one line per item with all its fields. Null fields appear as
                            // empty text because string concatenation treats null as "".
                            foreach (ExtractionResult extractionResult in oExtractionList)
                            {
                                string textCollected = "Type: " + extractionResult.Type + " TextOriginal: " + extractionResult.TextOriginal + " TextSolved: " + extractionResult.TextSolved + " Timex: " + extractionResult.Timex + " StartsIn: " + extractionResult.Start;
                                if (aux == "")
                                {
                                    aux = textCollected;
                                }
                                else
                                {
                                    aux = aux + Environment.NewLine + textCollected;
                                }
                            }
                            break;

                        default:
                            // "NearText:<text>" picks the solved value whose TextOriginal lies
                            // closest to the first occurrence of <text> in Text. Nothing is chosen
                            // if <text> is missing or sits at index 0, because the test is > 0.
                            if (selectionCriteria.StartsWith("NearText:"))
                            {
                                Dictionary<string, int> minDistanceDictionary = new Dictionary<string, int>();
                                string textLookup = selectionCriteria.Substring(9);
                                int originTextIndex = Text.IndexOf(textLookup, 0);
                                if (originTextIndex > 0)
                                {
                                    foreach (ExtractionResult extractionResult in oExtractionList)
                                    {
                                        if (extractionResult.TextSolved != null && extractionResult.TextSolved != "")
                                        {
                                            // The distance uses the first occurrence of
                                            // TextOriginal in Text, not the item's Start, so a
                                            // repeated phrase is measured at its first place. A
                                            // TextOriginal that is not found gives -1, which lands
                                            // in the else branch.
                                            int foundLocation = Text.IndexOf(extractionResult.TextOriginal, 0);
                                            int distance = 0;
                                            // Matches after the lookup are measured from its
                                            // start, and earlier ones from its end. With the
                                            // lookup at 50 and 5 characters long, a match at 70
                                            // scores 20, and one at 30 scores 50 + 5 - 30 = 25. A
                                            // match at the same index as the lookup scores the
                                            // lookup length.
                                            if (foundLocation > originTextIndex)
                                            {
                                                distance = Math.Abs(originTextIndex - foundLocation);
                                            }
                                            else
                                            {
                                                distance = Math.Abs(originTextIndex + textLookup.Length - foundLocation);
                                            }
                                            // Each TextSolved keeps its smallest distance over all
                                            // items that carry it.
                                            if (minDistanceDictionary.ContainsKey(extractionResult.TextSolved))
                                            {
                                                int currentDistance = 0;
                                                minDistanceDictionary.TryGetValue(extractionResult.TextSolved, out currentDistance);
                                                if (distance < currentDistance)
                                                {
                                                    minDistanceDictionary[extractionResult.TextSolved] = distance;
                                                }
                                            }
                                            else
                                            {
                                                minDistanceDictionary.Add(extractionResult.TextSolved, distance);
                                            }
                                        }
                                    }
                                    // Starts at Text.Length and needs a strictly smaller distance.
                                    // The first key in enumeration order wins ties, and a distance
                                    // at Text.Length or beyond is never chosen.
                                    var minDistance = Text.Length;
                                    foreach (KeyValuePair<string, int> keyValue in minDistanceDictionary)
                                    {
                                        if (keyValue.Value < minDistance)
                                        {
                                            aux = keyValue.Key;
                                            minDistance = keyValue.Value;
                                        }
                                    }
                                }
                            }
                            break;
                    }
                }
                return aux;
            }
            catch (Exception exc)
            {
                // Any exception, such as a null Text reaching NearText, returns null instead of
                // "", with errorMsg set and logged.
                errorMsg = exc.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "alreTras.SelectData", 1, 1, errorMsg);
                return null;
            }
        }
        // Validation of Mexican RFC Data
        public static bool checkMexicanRfc(string rfc, ref string errMsg)
        {
            // Computes a check character from every character except the last and compares it with
            // the last one. Each base character adds its index in chrTest times a weight that
            // falls from the base length + 1 down to 2. The result is 11 - (sum mod 11), with 11
            // written as "0" and 10 as "A". The test is case-sensitive, and chrTest holds only
            // upper-case letters. Empty or null input throws inside the try and returns false with
            // errMsg set.
            try
            {
                string left = rfc.Substring(0, rfc.Length - 1);
                int length = left.Length;
                char chrControl = rfc[rfc.Length - 1];
                // A character not in this table has IndexOf -1, so it lowers the sum by its weight
                // instead of failing.
                string chrTest = ("0123456789" + "ABCDEFGHIJKLMN" + "&" + "OPQRSTUVWXYZ" + " " + "Ñ");
                int n = length + 1;

                string ctrl;
                int sum = 0;

                if (length == 12) { sum = 0; } else { sum = 481; } // A 12-character base starts at 0, otherwise at 481
                for (int i = 0; i < length; i++) // Weight each character of the base by its position
                {
                    sum += chrTest.IndexOf(left[i]) * (n - i);
                }

                // For a non-negative sum the remainder is 0 to 10, so the value is 1 to 11.
                // Remainder 0 gives 11 and the check "0", remainder 1 gives 10 and "A", and
                // remainder 5 gives "6".
                char lastChar = (char)(11 - (sum % 11)); // Get the remainder of the module operation and subtract it from eleven.

                ctrl = (11 - (sum % 11)).ToString(); // Special cases (eleven (11) and ten (10)), where eleven (11) is changed to zero (0) and ten (10) to letter "A".
                if (lastChar == 11) { ctrl = "0"; }
                else if (lastChar == 10) { ctrl = "A"; }

                // The last character of rfc is compared, as a one-character string, with ctrl.
                if (rfc.Substring(rfc.Length - 1) == ctrl)
                {
                    return true;
                }
                return false;
            }
            catch (Exception exc)
            {
                errMsg = exc.Message;
                return false;
            }
        }
        /// <summary>
        /// Splits on \r\n, \r or \n and rejoins with Environment.NewLine, so line endings may
        /// change. A trailing newline counts as an empty last line: "a\nb\nc\n" with N = 2 keeps
        /// "c" and "", returning "c" followed by a newline. N of 0 or less returns "".
        /// </summary>
        public static string KeepLastNLines(string text, int N)
        {
            string[] lines = text.Split(new[] { "\r\n", "\r", "\n" }, StringSplitOptions.None);
            var lastLines = lines.Skip(Math.Max(0, lines.Length - N));
            return string.Join(Environment.NewLine, lastLines);
        }
        /// <summary>
        /// Runs of spaces, tabs and line breaks collapse, so the result has single spaces and no
        /// line breaks. N of 0 or less gives "".
        /// </summary>
        public static string KeepLastNWords(string text, int N)
        {
            // Split the text into words using whitespace as separators
            string[] words = text.Split(new[] { ' ', '\t', '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries);
            // Determine starting index for the last N words
            int takeFrom = Math.Max(0, words.Length - N);
            // Take the last N words (or fewer if text has fewer words)
            string[] lastWords = words.Skip(takeFrom).ToArray();
            // Join the selected words back into a single string
            return string.Join(" ", lastWords);
        }
        /// <summary>
        /// Reads the block after a "Table" line that is followed by a "====" line, and fills
        /// tableArray with the text inside each [ ] pair, one array row per line. The header must
        /// use bare \n line ends to match. The method returns true whether or not a table is found;
        /// without one, tableArray is left as passed in. There is no try block, so exceptions reach
        /// the caller.
        /// </summary>
        public static bool TableGetFromAmazonTextractFormat(string textStream, ref string[,] tableArray, ref string errMsg)
        {
            Match match = Regex.Match(textStream, @"Table\n====\n([\s\S]*)", RegexOptions.IgnoreCase, TimeSpan.FromSeconds(5));
            // Get the expression following "Table", then check if there are more tables, then delete them
            if (match.Success)
            {
                string tableRow = match.Groups[1].Value;
                // When a later header exists, the greedy group keeps the text before it and drops
                // the rest. With more than one later header, the cut is made at the last one.
                match = Regex.Match(tableRow, @"([\s\S]*)Table\n====\n", RegexOptions.IgnoreCase, TimeSpan.FromSeconds(5));
                if (match.Success)
                {
                    tableRow = match.Groups[1].Value;
                }

                //Create tableArray and collect all columns
                string[] rw = tableRow.Split(new[] { '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries);
                List<string> rowString = new List<string>();
                int columnCount = 0;
                foreach (string row in rw)
                {
                    // Lines equal to "ROW" in any case, and "====" lines, are dropped. Every other
                    // line becomes a data row, including lines without brackets, which give rows
                    // of nulls.
                    if ((row.ToUpper() != "ROW") && (row != "===="))
                    {
                        rowString.Add(row);
                        // The column count comes from the bracket pairs in the first kept line
                        // only, so "[ Name ] [ Qty ]" gives 2 columns.
                        if (columnCount == 0)
                        {
                            // column identification
                            var colMatches = Regex.Matches(row, @"\[(.*?)\]", RegexOptions.None, TimeSpan.FromSeconds(5));
                            List<string> colString = new List<string>();
                            foreach (Match colMatch in colMatches)
                            {
                                columnCount++;
                            }
                        }
                    }
                }
                tableArray = new string[rowString.Count, columnCount];
                //Populate tableArray and count rows
                for (int indexRow = 0; indexRow < rowString.Count; indexRow++)
                {
                    var colMatches = Regex.Matches(rowString[indexRow], @"\[(.*?)\]", RegexOptions.None, TimeSpan.FromSeconds(5));
                    List<string> colString = new List<string>();
                    for (int indexColumn = 0; indexColumn < colMatches.Count; indexColumn++)
                    {
                        // Strips the surrounding brackets and trims, so "[ Qty ]" stores "Qty". A
                        // line with more bracket pairs than the first line throws
                        // IndexOutOfRangeException, and one with fewer leaves the remaining cells
                        // null.
                        string entry = colMatches[indexColumn].Value.Substring(1, colMatches[indexColumn].Value.Length - 2).Trim();
                        tableArray[indexRow, indexColumn] = entry;
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// Finds a cell by column header and row label, both given as Multi filter strings. The
        /// header is searched in rows 0 to columnLookupRow inclusive, and the label in column 0 of
        /// every row, header rows included. Returns false if either is not found, leaving
        /// matchedValue empty. columnLookupRow must be below the row count and both candidate
        /// strings non-null, since nothing here catches exceptions.
        /// </summary>
        public static bool TableExtractCell(string[,] tableArray, string columnCandidate, string rowCandidates, int columnLookupRow, ref string matchedValue, ref string errMsg)
        {
            matchedValue = "";
            var filterCriteria = "Multi";
            int winnerColumnIndex = 0;
            List<ExtractionResult> oExtractionList = new List<ExtractionResult>();
            List<ExtractionResult> candidatesColumnWinner = new List<ExtractionResult>();
            //Lookup column in the first rows
            for (var i = 0; i <= columnLookupRow; i++)
            {
                // The first row in which any header matches decides the column. The break leaves
                // oExtractionList holding that row's cells, which the FindIndex below searches.
                oExtractionList = new List<ExtractionResult>();
                for (var colIndex = 0; colIndex < tableArray.GetLength(1); colIndex++)
                {
                    oExtractionList.Add(new ExtractionResult { TextSolved = tableArray[i, colIndex] });
                }
                // call filter utility to find names in possible columns
                candidatesColumnWinner = FilterData(oExtractionList, filterCriteria, columnCandidate.Trim(), ref errMsg);
                // Multi returns items taken from the list it was given, so the winner is one of
                // this row's cell objects and FindIndex can locate its column.
                if (candidatesColumnWinner.Count != 0) { break; }
            }
            // if the column name is not found then exit
            if (candidatesColumnWinner.Count == 0) { return false; }
            //find in which index columns
            winnerColumnIndex = oExtractionList.FindIndex(p => p == candidatesColumnWinner[0]);

            // now find the row to look for a column value
            //put all row first column into a ExtractionResult list
            var oRowLeadingList = new List<ExtractionResult>();
            // Column 0 of each row forms the label list, and the item at list index k comes from
            // row k, so FindIndex yields the row index directly.
            for (var rowIndex = 0; rowIndex < tableArray.GetLength(0); rowIndex++)
            {
                oRowLeadingList.Add(new ExtractionResult() { TextSolved = tableArray[rowIndex, 0] });
            }
            //apply filter on rowcandidate
            List<ExtractionResult> candidatesRowWinner = new List<ExtractionResult>();
            candidatesRowWinner = FilterData(oRowLeadingList, filterCriteria, rowCandidates.Trim(), ref errMsg);

            if (candidatesRowWinner.Count == 0) { return false; }
            //find in which index rows candidate is located
            int winnerRowIndex = oRowLeadingList.FindIndex(p => p == candidatesRowWinner[0]);
            // Example: with columnCandidate "QTY|QUANTITY" and a header row "Item", "Quantity",
            // "QTY" is not a substring of "QUANTITY", but the second candidate matches, giving
            // column 1. The cell in that column on the matched row is returned trimmed, and a null
            // cell there throws.
            matchedValue = tableArray[winnerRowIndex, winnerColumnIndex].Trim();
            return true;
        }

        #region Przyvate
        /// <summary>
        /// Replaces each space-separated word whose Levenshtein distance to word is below
        /// tolerancePercent of word's length. For word "TOTAL" and a tolerance of 30, the limit is
        /// 1.5, so words at distance 0 or 1, such as "TOTAI", are replaced. The comparison is
        /// case-sensitive, and attached punctuation counts as edits.
        /// </summary>
        private static string ReplaceSimilarWords(string text, string word, string replacement, int tolerancePercent)
        {
            var words = text.Split(' ');
            for (var i = 0; i < words.Length; i++)
            {
                if (Fastenshtein.Levenshtein.Distance(words[i], word) < tolerancePercent / 100.0 * word.Length)
                {
                    words[i] = replacement;
                }
            }
            return string.Join(" ", words);
        }
        /// <summary>
        /// Returns true at once, with score 100, if pattern is a case-insensitive substring of
        /// text. Otherwise, and only when forceTo is positive, it slides a pattern-length window
        /// over text and accepts a window whose edit distance is below the allowance. For "INVOICE"
        /// (7) and forceTo 80: 80% of 7 is 5.6, cut to 5, so the allowance is 7 - 5 = 2 and a
        /// window may be at most 1 edit away, like "INVOISE". score and log are filled only on the
        /// exact path.
        /// </summary>
        private static bool FuzzyContains(string text, string pattern, decimal forceTo, out decimal score, out string log)
        {
            score = default(decimal);
            log = "";
            if ((text == pattern) || (text.Contains(pattern, StringComparison.OrdinalIgnoreCase)))
            { score = 100m; log += $"{Environment.NewLine}(100) {pattern}"; return true; }

            if (forceTo > 0m)
            {
                // A forceTo of 100 or more makes the allowance 0 or less, so no window can pass
                // and only the substring test can succeed.
                int string1Chars = pattern.Length - (int)(forceTo / 100m * pattern.Length);
                for (int i = 0; i < text.Length; i++)
                {
                    string newstr = "";
                    // Windows start at every position, so near the end of text they shrink to the
                    // remaining characters. An empty text runs no windows at all.
                    if (pattern.Length > text.Length - i) { newstr = text.Substring(i); } else { newstr = text.Substring(i, pattern.Length); }
                    if (Fastenshtein.Levenshtein.Distance(newstr, pattern) < string1Chars) { return true; };
                }
            }
            return false;
        }
        /// <summary>
        /// Collects up to iNumOfWords whitespace-separated words that end before the zero-based
        /// position iFrom. They are returned in reading order in wordsCollected and as one
        /// space-joined string. The character at iFrom is excluded, and a word cut by iFrom
        /// contributes only its part before iFrom. Always returns true; null or empty text and a
        /// non-positive count give empty outputs.
        /// </summary>
        public static bool StringGetPriorWordZeroBased(string sTextStream, int iFrom, int iNumOfWords, ref List<string> wordsCollected, ref string sWordsStream)
        {
            wordsCollected = new List<string>();
            sWordsStream = string.Empty;

            if (string.IsNullOrEmpty(sTextStream)) return true;
            if (iNumOfWords <= 0) return true;

            // Clamp iFrom into valid positions
            if (iFrom < 0) iFrom = 0;
            if (iFrom > sTextStream.Length) iFrom = sTextStream.Length;

            var prior = new List<string>();
            var currentChars = new StringBuilder();

            // iterate backwards from the character before iFrom
            for (int idx = iFrom - 1; idx >= 0; idx--)
            {
                // Trace for "alpha beta gamma" with iFrom 11 (the g) and 2 words. Index 10 is a
                // space with nothing pending. "beta" is gathered backwards and flushed at index 5,
                // then "alpha" is flushed after the loop. The list [beta, alpha] is reversed to
                // give "alpha beta".
                char ch = sTextStream[idx];
                if (char.IsWhiteSpace(ch))
                {
                    if (currentChars.Length > 0)
                    {
                        ValidateAddPrior(currentChars, prior, iNumOfWords);
                        if (prior.Count >= iNumOfWords)
                        {
                            break; // finished collecting
                        }
                    }
                    continue;
                }

                // document character — accumulate (will be reversed later)
                currentChars.Append(ch);
            }

            // if we reached start of string with an unfinished token
            if (currentChars.Length > 0 && prior.Count < iNumOfWords)
            {
                // A word that runs to the start of the string has no whitespace before it, so it
                // is flushed here.
                ValidateAddPrior(currentChars, prior, iNumOfWords);
            }

            // prior currently stored in reverse order of sentence (we added them as we found them),
            // so reverse them to produce natural order.
            prior.Reverse();

            wordsCollected.AddRange(prior);
            sWordsStream = string.Join(" ", prior);
            return true;
        }
        private static void ValidateAddPrior(StringBuilder current, List<string> prior, int iNumOfWords)
        {
            // Characters were appended while scanning backwards, so the builder is reversed to
            // restore the word. It is then cleared so the next word starts empty, and
            // whitespace-only text is not added.
            var word = ReverseString(current.ToString()).Trim();
            current.Clear();
            if (!string.IsNullOrWhiteSpace(word))
            {
                prior.Add(word);
            }
        }
        private static string ReverseString(string s)
        {
            // Null and empty strings are returned unchanged.
            if (string.IsNullOrEmpty(s)) return s;
            // This reversal operates on chars, not on Unicode grapheme clusters.
            var charsRev = s.ToCharArray();
            Array.Reverse(charsRev);
            return new string(charsRev);
        }

        #endregion
    }
}
