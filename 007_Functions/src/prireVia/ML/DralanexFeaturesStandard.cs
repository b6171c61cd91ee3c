/*
 * Input row for ML.NET text loading, where LoadColumn binds each property to a column position.
 * Column 0 is the classification label, columns 1 to 5 are text features and columns 6 to 10 are
 * numeric features.
 */
using Microsoft.ML.Data;

namespace prireVia.ML
{
    public class DralanexFeaturesStandard
    {
        [LoadColumn(0)]
        public string CLASSIFICATION_ID { get; set; }

        [LoadColumn(1)]
        public string FEATURE_TEXT1 { get; set; }

        [LoadColumn(2)]
        public string FEATURE_TEXT2 { get; set; }

        [LoadColumn(3)]
        public string FEATURE_TEXT3 { get; set; }

        [LoadColumn(4)]
        public string FEATURE_TEXT4 { get; set; }

        [LoadColumn(5)]
        public string FEATURE_TEXT5 { get; set; }

        /// <summary>
        /// Declared as float despite the INT names, because float is the numeric type ML.NET uses
        /// for features.
        /// </summary>
        [LoadColumn(6)]
        public float FEATURE_INT1 { get; set; }

        [LoadColumn(7)]
        public float FEATURE_INT2 { get; set; }

        [LoadColumn(8)]
        public float FEATURE_INT3 { get; set; }

        [LoadColumn(9)]
        public float FEATURE_INT4 { get; set; }

        [LoadColumn(10)]
        public float FEATURE_INT5 { get; set; }
    }
}
