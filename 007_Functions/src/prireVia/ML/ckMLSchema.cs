/*
 * Names and describes a schema; the other ML records refer to it by SCHEMA_ID.
 */
namespace prireVia.ML
{
    public class ckMLSchema
    {
        public string SCHEMA_ID { get; set; }
        public string SCHEMA_NAME { get; set; }
        public string SCHEMA_DESCRIPTION { get; set; }
    }
}
