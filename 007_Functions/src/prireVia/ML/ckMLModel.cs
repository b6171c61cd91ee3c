/*
 * A trained model within a schema, with its name, type, state and micro and macro accuracy, all
 * kept as strings.
 */
namespace prireVia.ML
{
    public class ckMLModel
    {
        public string SCHEMA_ID { get; set; }
        public string MODEL_ID { get; set; }
        public string MODEL_NAME { get; set; }
        public string MODEL_TYPE { get; set; }
        public string MODEL_STATE { get; set; }
        public string MODEL_MICRO_ACCURACY { get; set; }
        public string MODEL_MACRO_ACCURACY { get; set; }
    }
}
