namespace prireVia.ML
{
    /// <summary>
    /// Same fields as DralanexFeaturesText without the column-position attributes.
    /// </summary>
    public class ckMLTextFeatures
    {
        public string CLASSIFICATION_ID { get; set; }
        public string FEATURE_TEXT { get; set; }
        public string FEATURE_TEXT_PROCESSED { get; set; }
        public string FEATURE_BARCODE { get; set; }
        public string FEATURE_BARCODE_PROCESSED { get; set; }
    }
}
