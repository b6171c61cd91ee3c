/*
 * A classification within a schema; both IDs are BigInteger, so values beyond the long range fit.
 */
using System.Numerics;

namespace prireVia.ML
{
    public class ckMLClassification
    {
        public BigInteger SCHEMA_ID { get; set; }
        public BigInteger CLASSIFICATION_ID { get; set; }
        public string CLASSIFICATION_NAME { get; set; }
        public string CLASSIFICATION_DESCRIPTION { get; set; }
    }
}
