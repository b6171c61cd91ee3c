/*
 * Loader row for text classification: column 0 is the label, followed by raw and processed text,
 * then raw and processed barcode values.
 */
using Microsoft.ML.Data;

namespace prireVia.ML
{
    public class DralanexFeaturesText
    {
        [LoadColumn(0)]
        public string CLASSIFICATION_ID { get; set; }

        [LoadColumn(1)]
        public string FEATURE_TEXT { get; set; }

        [LoadColumn(2)]
        public string FEATURE_TEXT_PROCESSED { get; set; }

        [LoadColumn(3)]
        public string FEATURE_BARCODE { get; set; }

        [LoadColumn(4)]
        public string FEATURE_BARCODE_PROCESSED { get; set; }
    }
}
