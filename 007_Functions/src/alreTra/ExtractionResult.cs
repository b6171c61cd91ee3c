/*
 * Plain data holder for one extraction result: a type, an integer start, original and solved text,
 * two timex strings and an integer confidence.
 */
using System;

namespace alreTra
{
    public class ExtractionResult
    {

        public string Type { get; set; }
        public int Start { get; set; }
        public string TextOriginal { get; set; }
        public string TextSolved { get; set; }
        public string Timex { get; set; }
        public string Timextype { get; set; }
        public int Confidence { get; set; }
    }
}
