/*
 * One stored experience for a classification in a schema: its text, barcodes, fingerprint, prior
 * and next values and date, all kept as strings.
 */
namespace prireVia.ML
{
    public class ckMLExperience
    {
        public string SCHEMA_ID { get; set; }
        public string CLASSIFICATION_ID { get; set; }
        public string EXPERIENCE_ID { get; set; }
        public string EXPERIENCE_TEXT { get; set; }
        public string EXPERIENCE_BARCODES { get; set; }
        public string EXPERIENCE_FINGERPRINT { get; set; }
        public string EXPERIENCE_PRIOR { get; set; }
        public string EXPERIENCE_NEXT { get; set; }
        public string EXPERIENCE_DATE { get; set; }
    }
}
