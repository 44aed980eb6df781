/*
 * Builds arrays of pseudo-random values in [0, 1) from a Random seeded with 0, so every call with
 * the same size returns the same sequence.
 */
using System;

namespace Utility
{
    public static class RandomHelpers
    {
        public static float[] GenerateSingle(int arraySize)
        {            
            Random rand = new Random(0);

            var data = new float[arraySize];
            for(int i = 0; i < arraySize; i++)
            {
                data[i] = (float)rand.NextDouble();
            }
            return data;
        }

        /// <summary>
        /// Double counterpart of GenerateSingle; with the same seed, its values match
        /// GenerateSingle's before narrowing to float.
        /// </summary>
        public static double[] GenerateDouble(int arraySize)
        {
            Random rand = new Random(0);

            var data = new double[arraySize];
            for (int i = 0; i < arraySize; i++)
            {
                data[i] = rand.NextDouble();
            }
            return data;
        }
    }
}
