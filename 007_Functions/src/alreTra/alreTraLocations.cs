using System;
using System.Drawing;
using DraviVo;
using DocumentFormat.OpenXml;

namespace alreTra
{
    public static class alreTraLocations
    {


        /// <summary>
        /// Calculates the new location of a point after an affine transformation 
        /// defined by three original and three transformed points.
        /// </summary>
        /// <param name="originalPoint">The point to predict new location</param>
        /// <param name="originalPoints">The three original points used for transformation</param>
        /// <param name="transformedPoints">The three transformed points used for transformation</param>
        /// <returns>The predicted new location of the point</returns>
        public static PointF PredictNewLocation(PointF originalPoint,
                                              PointF[] originalPoints,
                                              PointF[] transformedPoints)
        {
            // The affine map has six unknowns, three per axis, so exactly three point pairs fix
            // it; any other count is rejected before indexing.
            if (originalPoints.Length != 3 || transformedPoints.Length != 3)
            {
                throw new ArgumentException("Both originalPoints and transformedPoints must contain exactly 3 points each.");
            }

            // Matrices to solve for transformation coefficients
            float[,] matrixA = new float[3, 3] {
        { originalPoints[0].X, originalPoints[0].Y, 1 },
        { originalPoints[1].X, originalPoints[1].Y, 1 },
        { originalPoints[2].X, originalPoints[2].Y, 1 }
    };

            // The same matrix serves both axes; only the right-hand side differs, so X and Y are
            // solved as two separate 3x3 systems.
            float[] vectorX = { transformedPoints[0].X, transformedPoints[1].X, transformedPoints[2].X };
            float[] vectorY = { transformedPoints[0].Y, transformedPoints[1].Y, transformedPoints[2].Y };

            // Solve for transformation coefficients using Gaussian elimination
            float[] coeffX = Solve(matrixA, vectorX);
            // If the three original points are collinear the matrix is singular and the division
            // by a zero pivot yields NaN or infinity rather than an exception.
            float[] coeffY = Solve(matrixA, vectorY);

            // Predict new location using transformation coefficients
            float predictedX = coeffX[0] * originalPoint.X + coeffX[1] * originalPoint.Y + coeffX[2];
            // Each axis is a*x + b*y + c. For a pure shift of +5 in X the solve gives coeffX = (1,
            // 0, 5), so (2,3) maps to X = 7.
            float predictedY = coeffY[0] * originalPoint.X + coeffY[1] * originalPoint.Y + coeffY[2];

            return new PointF(predictedX, predictedY);
        }

        /// <summary>
        /// Solves a linear system of equations using Gaussian elimination.
        /// </summary>
        private static float[] Solve(float[,] matrixA, float[] vectorB)
        {
            int size = vectorB.Length;
            // Works on a copy so matrixA stays unchanged for the second solve on the Y vector.
            float[,] augmentedMatrix = new float[size, size + 1];

            // Augment matrixA with vectorB
            for (int i = 0; i < size; i++)
            {
                for (int j = 0; j < size; j++)
                {
                    augmentedMatrix[i, j] = matrixA[i, j];
                }
                augmentedMatrix[i, size] = vectorB[i];
            }

            // Perform Gaussian elimination
            for (int i = 0; i < size; i++)
            {
                // Find pivot row
                int pivotRow = i;
                for (int j = i + 1; j < size; j++)
                {
                    // Partial pivoting picks the largest absolute value in the column to limit
                    // float rounding when dividing by the pivot.
                    if (Math.Abs(augmentedMatrix[j, i]) > Math.Abs(augmentedMatrix[pivotRow, i]))
                    {
                        pivotRow = j;
                    }
                }

                // Swap rows
                for (int k = i; k <= size; k++)
                {
                    float temp = augmentedMatrix[pivotRow, k];
                    augmentedMatrix[pivotRow, k] = augmentedMatrix[i, k];
                    augmentedMatrix[i, k] = temp;
                }

                // Eliminate below the pivot
                for (int j = i + 1; j < size; j++)
                {
                    // A zero pivot here means the system has no unique solution; float division
                    // then produces infinity or NaN.
                    float factor = augmentedMatrix[j, i] / augmentedMatrix[i, i];
                    for (int k = i; k <= size; k++)
                    {
                        augmentedMatrix[j, k] -= factor * augmentedMatrix[i, k];
                    }
                }
            }

            // Back-substitution
            float[] result = new float[size];
            // Solves from the last row upward; each solved value is folded into the right-hand
            // side of the rows above it.
            for (int i = size - 1; i >= 0; i--)
            {
                result[i] = augmentedMatrix[i, size] / augmentedMatrix[i, i];
                for (int j = i - 1; j >= 0; j--)
                {
                    augmentedMatrix[j, size] -= augmentedMatrix[j, i] * result[i];
                }
            }

            return result;
        }
    }
}
