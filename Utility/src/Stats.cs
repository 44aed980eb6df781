/*
 * Accumulates running statistics over float or double samples and treats any value equal to NoData
 * as missing. Insert, InsertRange and Remove update counts, min, max, sum and sum of squares in
 * place. Mean, StdDev and FractionNoData are derived from those on demand and cached until the
 * counts change. The static Compute overloads fill a new instance from 1D, row-strided or 2D
 * arrays, and Combine merges several instances by pooling their counts and sums.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility
{
    /// <summary>
    /// Plain statistics (dump the data right in here)
    /// 
    /// Cheap to insert (O(1)* memory constant), but temporary - Mean and SD computations are loops
    /// </summary>    
    /// <remarks>
    /// * Mean and Standard Deviations are temporary, are not readily available memebers. Call ComputeMeanAndSD
    /// to compute this
    /// 
    /// </remarks>    
    public class Stats
    {
        /// <summary>
        /// Mean, standard deviation and no-data fraction are only a cache here, while min and max
        /// are updated on every insert.
        /// </summary>
        private double _min, _max, _mean, _stdDev;
        /// <summary>
        /// Counts the cache was last computed against; -1 never equals a real count, so the first
        /// read always computes.
        /// </summary>
        private long _computedAgainstCountValid = -1;
        private long _computedAgainstCountTotal = -1;
        private long _countValid;
        private long _countTotal;
        private double _fractionNoData;
        /// <summary>
        /// Running sum and sum of squares of valid values only, which is enough to derive mean and
        /// variance without keeping the samples.
        /// </summary>
        private double _sum, _sqSum;

        /// <summary>
        /// Accessors for members
        /// </summary>
        public double Min
        {
            // With no valid values this is still double.MaxValue from the constructor, not NaN.
            get
            {
                return _min;
            }
        }

        public double Max
        {
            // Likewise, this stays double.MinValue until a valid value arrives.
            get
            {
                return _max;
            }
        }

        public double Mean
        {
            get
            {
                // No valid values gives NaN before the cache is consulted.
                if (this.CountValid == 0)
                    return double.NaN;
                ComputeStatsIfNecessary();
                return _mean;
            }
        }

        public double StdDev
        {
            get
            {
                if (this.CountValid == 0)
                    return double.NaN;
                ComputeStatsIfNecessary();
                return _stdDev;
            }
        }

        public double FractionNoData
        {
            get
            {
                // Only zero total input gives NaN here; input that is all NoData gives 1 through
                // ComputeMeanAndSD.
                if (this.CountTotal == 0)
                    return double.NaN;
                ComputeStatsIfNecessary();
                return _fractionNoData;
            }
        }

        public long CountValid
        {
            get
            {
                return _countValid;
            }
        }

        public long CountTotal
        {
            get
            {
                return _countTotal;
            }
        }

        public double Sum
        {
            get
            {
                return _sum;
            }
        }

        public double SqSum
        {
            get
            {
                return _sqSum;
            }
        }

        /// <summary>
        /// Sentinel compared with ==, so a NaN sentinel never matches any value.
        /// </summary>
        public double NoData { get; private set; }

        /// <summary>
        /// Used by Combine to build a result from pooled totals. Mean and SD are set directly, but
        /// the computed-against counts stay -1, so the first read recomputes them from sum and
        /// sqSum.
        /// </summary>
        private Stats(double min, double max, double mean, double stdDev, float fracNoData,
            long countValid, long countTotal, double sum, double sqSum, double noData)
        {
            this.NoData = noData;

            this._min = min;
            this._max = max;
            this._mean = mean;
            this._stdDev = stdDev;
            this._fractionNoData = fracNoData;
            this._countValid = countValid;
            this._countTotal = countTotal;
            this._sum = sum;
            this._sqSum = sqSum;
        }

        /// <summary>
        /// Copy constructor
        /// </summary>
        /// <param name="other"></param>
        public Stats(Stats other)
        {
            // Copies every field except the computed-against counts, which stay -1, so the copy
            // recomputes its derived values on first read.
            this.NoData = other.NoData;

            this._min = other._min;
            this._max = other._max;
            this._mean = other._mean;
            this._stdDev = other._stdDev;
            this._countValid = other._countValid;
            this._countTotal = other._countTotal;
            this._fractionNoData = other._fractionNoData;
            this._sum = other._sum;
            this._sqSum = other._sqSum;
        }

        /// <summary>
        /// Construct with single precision NoData
        /// </summary>
        /// <param name="NoData"></param>
        public Stats(float NoData)
        {
            this.NoData = NoData;

            // Min starts at the largest double and max at the smallest, so the first valid insert
            // replaces both.
            this._min = double.MaxValue;
            this._max = double.MinValue;

            this._mean = 0;
            this._stdDev = 0;

            this._countValid = 0;
            this._countTotal = 0;
            this._fractionNoData = 0;

            this._sum = 0;
            this._sqSum = 0;
        }

        /// <summary>
        /// Construct with double precision NoData
        /// </summary>
        /// <param name="NoData"></param>
        public Stats(double NoData)
        {
            this.NoData = NoData;

            // Same starting state as the float constructor.
            this._min = double.MaxValue;
            this._max = double.MinValue;

            this._mean = 0;
            this._stdDev = 0;

            this._countValid = 0;
            this._countTotal = 0;
            this._fractionNoData = 0;

            this._sum = 0;
            this._sqSum = 0;
        }

        /// <summary>
        /// Remove an element. Computation of stats is marked as invalid and will be recomputed on accessing
        /// </summary>
        /// <param name="value"></param>
        public void Remove(float value)
        {
            // Removing invalidates the cache outright; on an empty instance nothing else changes.
            _computedAgainstCountValid = -1;
            _computedAgainstCountTotal = -1;
            if (_countTotal == 0) return;

            _countTotal--;

            // A NoData value only reduces the total count, mirroring Insert.
            if (value == NoData) return;

            //okay, valid/real data
            _countValid--;

            //Min,max
            this._min = System.Math.Min(_min, value);
            this._max = System.Math.Max(_max, value);

            //Sums
            double d_value = value;
            // Subtracting the value and its square reverses that value's Insert contribution to
            // the sums.
            this._sum -= d_value;
            this._sqSum -= d_value * d_value;
        }

        /// <summary>
        /// Remove an element. Computation of stats is marked as invalid and will be recomputed on accessing
        /// </summary>
        /// <param name="value"></param>
        public void Remove(double value)
        {
            _computedAgainstCountValid = -1;
            _computedAgainstCountTotal = -1;
            if (_countTotal == 0) return;

            _countTotal--;

            if (value == NoData) return;

            //okay, valid/real data
            _countValid--;

            //Min,max
            this._min = System.Math.Min(_min, value);
            this._max = System.Math.Max(_max, value);

            //Sums
            double d_value = value;
            this._sum -= d_value;
            this._sqSum -= d_value * d_value;
        }

        /// <summary>
        /// Add an element. Computation of stats is marked as invalid and will be recomputed on accessing
        /// </summary>
        /// <param name="value"></param>
        public void Insert(float value)
        {
            // Every value counts toward the total, NoData included, which is what FractionNoData
            // measures.
            this._countTotal++;

            // The float is widened to double for this comparison, matching a NoData stored through
            // the float constructor.
            if (value == this.NoData) return;

            //okay, valid/real data
            this._countValid++;
            //Min,max
            this._min = System.Math.Min(_min, value);
            this._max = System.Math.Max(_max, value);

            //Sums
            double d_value = value;
            // The cache is not reset here; the changed counts alone make ComputeStatsIfNecessary
            // recompute.
            this._sum += d_value;
            this._sqSum += d_value * d_value;
        }

        /// <summary>
        /// Add an element. Computation of stats is marked as invalid and will be recomputed on accessing
        /// </summary>
        /// <param name="value"></param>
        public void Insert(double value)
        {
            this._countTotal++;

            if (value == this.NoData) return;

            //okay, valid/real data
            this._countValid++;
            //Min,max
            this._min = System.Math.Min(_min, value);
            this._max = System.Math.Max(_max, value);

            //Sums
            double d_value = value;
            this._sum += d_value;
            this._sqSum += d_value * d_value;
        }

        /// <summary>
        /// Inserts count values starting at startIndex; count -1 means to the end, e.g. 10 values
        /// with startIndex 3 gives count 7.
        /// </summary>
        public void InsertRange(IList<float> values, int startIndex = 0, int count = -1)
        {
            if (count == -1)
                count = values.Count - startIndex;

            // The whole range is added to the total up front, and the loop then counts only the
            // non-NoData entries as valid.
            this._countTotal += count;

            for (int i = startIndex; i < startIndex + count; i++)
            {
                if (values[i] == this.NoData) continue;

                //okay, valid/real data
                this._countValid++;
                //Min,max
                this._min = System.Math.Min(_min, values[i]);
                this._max = System.Math.Max(_max, values[i]);

                //Sums
                double d_value = values[i];
                this._sum += d_value;
                this._sqSum += d_value * d_value;
            }
        }

        /// <summary>
        /// Double counterpart of the float InsertRange, with the same count rules.
        /// </summary>
        public void InsertRange(IList<double> values, int startIndex = 0, int count = -1)
        {
            if (count == -1)
                count = values.Count - startIndex;

            this._countTotal += count;

            for (int i = startIndex; i < startIndex + count; i++)
            {
                if (values[i] == this.NoData) continue;

                //okay, valid/real data
                this._countValid++;
                //Min,max
                this._min = System.Math.Min(_min, values[i]);
                this._max = System.Math.Max(_max, values[i]);

                //Sums
                double d_value = values[i];
                this._sum += d_value;
                this._sqSum += d_value * d_value;
            }
        }

        /// <summary>
        /// Computes stats of the inserted data if it has not already been computed, is valid and can be computed
        /// </summary>
        private void ComputeStatsIfNecessary()
        {
            // Recompute only if either count has moved since the last computation.
            if ((_countTotal == _computedAgainstCountTotal) && (_countValid == _computedAgainstCountValid)) return;
            ComputeMeanAndSD();
        }

        /// <summary>
        /// Force compute stats against incremented internal data
        /// </summary>
        private void ComputeMeanAndSD()
        {
            // Valid values are a subset of all values, so a larger valid count means the counters
            // disagree.
            if (_countTotal < _countValid)
                throw new Exception("Input total count " + _countTotal + " should be at least as large as " +
                                    "the internal counter of VALID domain values: " + _countValid);

            // Recorded before the empty branch, so an all-NoData result is cached too.
            _computedAgainstCountValid = _countValid;
            _computedAgainstCountTotal = _countTotal;
            if (_countValid == 0)
            {
                // With no valid values everything is missing, and mean and SD are NaN.
                this._fractionNoData = 1;
                this._mean = float.NaN;
                this._stdDev = float.NaN;
                return;
            }
            else
            {   
                _mean = _sum / _countValid;
                // Variance is the mean of squares minus the square of the mean; for 2 and 4, sum 6
                // and sqSum 20 give mean 3, variance 20/2 - 9 = 1 and SD 1.
                double var = _sqSum / _countValid - _mean * _mean;
                _stdDev = System.Math.Sqrt(var);
                // With one NoData among three values this gives 1 - 2/3, about 0.333.
                this._fractionNoData = 1 - (float)_countValid / (float)_countTotal;
            }            
        }

        //... static functions

        public static Stats Compute(float[] data, float noDataValue, int validWidth, int validHeight, int actualWidth, int actualHeight)
        {
            // Reads a row-major buffer whose rows are actualWidth apart, taking only the first
            // validWidth values of each of the first validHeight rows; actualHeight is not used.
            Stats stats = new Stats(noDataValue);

            for (int y = 0; y < validHeight; y++)
            {
                // Row y starts at y * actualWidth; with actualWidth 8 and validWidth 5, row 1
                // covers indices 8 to 12.
                stats.InsertRange(data, y * actualWidth, validWidth);
            }

            return stats;
        }

        /// <summary>
        /// The 2D array is indexed [y, x], and only the top-left validHeight by validWidth block is
        /// read.
        /// </summary>
        public static Stats Compute(float[,] Data, float NoDataValue, int validWidth, int validHeight)
        {
            Stats stats = new Stats(NoDataValue);

            for (int y = 0; y < validHeight; y++)
            {
                for (int x = 0; x < validWidth; x++)
                {
                    stats.Insert(Data[y, x]);
                }
            }

            return stats;
        }

        public static Stats Compute(double[,] Data, double NoDataValue, int validWidth, int validHeight)
        {
            Stats stats = new Stats(NoDataValue);

            for (int y = 0; y < validHeight; y++)
            {
                for (int x = 0; x < validWidth; x++)
                {
                    stats.Insert(Data[y, x]);
                }
            }

            return stats;
        }

        /// <summary>
        /// Whole-array overload: each element is inserted, and noDataValue marks the missing ones.
        /// </summary>
        public static Stats Compute(double[] data, double noDataValue)
        {
            Stats stats = new Stats(noDataValue);
            for (int y = 0; y < data.Length; y++)
            {
                stats.Insert(data[y]);
            }
            return stats;
        }

        public static Stats Compute(float[] data, float noDataValue)
        {
            Stats stats = new Stats(noDataValue);
            for (int y = 0; y < data.Length; y++)
            {
                stats.Insert(data[y]);
            }
            return stats;
        }

        /// <summary>
        /// Merges instances by adding their counts and sums, so the result matches the stats of all
        /// their input pooled, without revisiting the data.
        /// </summary>
        public static Stats Combine(IList<Stats> Statistics)
        {
            // Null input throws; an empty list returns a fresh instance whose NoData is -9999.
            if (Statistics == null) throw new NullReferenceException();

            if (Statistics.Count() == 0)
                return new Stats(-9999);

            double total_SqSum = 0, total_sum = 0, noData;
            double min, max;
            min = double.MaxValue;
            max = double.MinValue;

            double mean, std, fracNoData;
            long total_ValidCount = 0, total_Count = 0;


            foreach (var stats in Statistics)
            {
                // Each sum and extreme is skipped when it equals that instance's own NoData.
                if (stats._sum != stats.NoData)
                    total_sum += stats._sum;

                if (stats._sqSum != stats.NoData)
                    total_SqSum += stats._sqSum;

                if (stats._min != stats.NoData)
                    min = System.Math.Min(min, stats._min);

                if (stats._max != stats.NoData)
                    max = System.Math.Max(max, stats._max);

                total_ValidCount += stats._countValid;
                total_Count += stats._countTotal;
            }

            // The result takes its NoData from the first instance.
            noData = Statistics[0].NoData;

            if (total_Count == 0)
            {
                // With no input at all, every statistic is set to NoData and the no-data fraction
                // to 1.
                return new Stats(noData, noData, noData, noData, 1.0f, 0, 0, 0, 0, noData);
            }
            if (total_Count < total_ValidCount)
                throw new Exception("More data has been entered than exist in the domain.");

            //mean, std, fracNoData
            fracNoData = 1 - (float)total_ValidCount / (float)total_Count;
            // If all input was NoData, total_ValidCount is 0, and 0/0 makes mean and SD NaN.
            mean = total_sum / total_ValidCount;
            // Pooled example: {2, 4} and {6} give sum 12, sqSum 56 and 3 values, so mean 4 and SD
            // sqrt(56/3 - 16), about 1.63.
            std = System.Math.Sqrt(total_SqSum / total_ValidCount - mean * mean);

            return new Stats(min, max, mean, std, (float)fracNoData, total_ValidCount, total_Count, total_sum, total_SqSum, noData);
        }
    }
}
