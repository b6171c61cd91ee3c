/*
 * Links one DralanexFeaturesStandard row to its schema and classification IDs.
 */
namespace prireVia.ML
{
    public class ckMLExperienceStandard
    {
        public string SCHEMA_ID { get; set; }
        public string CLASSIFICATION_ID { get; set; }
        public DralanexFeaturesStandard EXPERIENCE { get; set; }
    }
}
