using System.Collections.Generic;
using System.Linq;
using Utility.DataStructures;

namespace Utility
{
    /// <summary>
    /// Small class that lets the user specify the amount of each
    /// element in a provided list
    /// </summary>
    public class IntStats
    {
        /// <summary>
        /// Keyed on the data type, key being a location index in the original
        /// data, and value being the location in another list
        /// </summary>
        public SortedDictionary<int, int> InstanceCount;

        /// <summary>
        /// Offers the frequency of occurance of
        ///  each element in InstanceCount
        /// </summary>
        public TranslatedList<int, float> InstanceFrequency;

        /// <summary>
        /// Cumulative count of the entire dataset
        /// </summary>
        public int TotalCount;

        /// <summary>
        /// Keys are the distinct values seen and each count is how often that value occurs. The
        /// frequency delegates capture this instance, so they also reflect data added later.
        /// </summary>
        public IntStats()
        {
            InstanceCount = new SortedDictionary<int, int>();
            InstanceFrequency = new TranslatedList<int, float>(
                    () => InstanceCount.Keys.ToList(),
                    (k) => (float)InstanceCount[k] / (float)TotalCount);
        }

        public static IntStats Compute(IList<int> data)
        {
            var stats = new IntStats();
            stats.AddData(data);
            return stats;
        }

        /// <summary>
        /// Add to the dataset in memory (append)
        /// </summary>
        /// <param name="data"></param>
        public void AddData(IList<int> data)
        {
            // TotalCount includes duplicates, so the frequencies sum to 1. For {3, 3, 5}, the
            // value 3 maps to 2/3 and 5 maps to 1/3.
            this.TotalCount += data.Count;
            for (int i = 0; i < data.Count; i++)
            {
                var idx = data[i];

                int val;
                if (InstanceCount.TryGetValue(idx, out val))
                {
                    InstanceCount[idx] = val + 1;
                }
                else
                {
                    InstanceCount[idx] = 1;
                }
            }
        }
    }
}
