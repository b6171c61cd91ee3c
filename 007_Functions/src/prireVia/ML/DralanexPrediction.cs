/*
 * Model output: the PredictedLabel column fills CLASSIFICATION_ID, and the per-class scores go
 * into Score.
 */
using Microsoft.ML.Data;

namespace prireVia.ML
{
    public class DralanexPrediction
    {
        [ColumnName("PredictedLabel")]
        public string CLASSIFICATION_ID;
        public float[] Score;
    }
}
