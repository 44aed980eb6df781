/*
 * Numeric, array and byte-order helpers for the static Math class: a bit-level float square root,
 * hash combining, min/max scans, an index-map quicksort, rounding, small linear solvers, Gaussian
 * quadrature tables and element-wise array arithmetic. Several array routines run a plain loop
 * below 1024 elements and otherwise hand inclusive index ranges to Parallel.SmartFor, whose
 * callback writes only the indices of the range it is given. The copy and arithmetic routines
 * resize their ref output arrays through EnsureArraySize before writing. Sorting never moves the
 * data while it runs; QuickSort permutes an int map of indices, which Sort then applies in one
 * pass.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Utility.DataStructures;

namespace Utility
{
    public static partial class Math
    {
        /// <summary>
        /// Overlays a float and an int so the bits can be adjusted for a fast approximate square root.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        public struct FastSqrtStruct
        {
            /// <summary>
            /// FloatValue and IntValue both start at byte 0, so they share the same four bytes.
            /// Writing one and reading the other reinterprets the IEEE 754 single's bit pattern as
            /// an int and back, with no numeric conversion.
            /// </summary>
            [FieldOffset(0)]
            public float FloatValue;

            [FieldOffset(0)]
            public int IntValue;

            /// <summary>
            /// Approximates the root by halving the float's biased exponent in integer form:
            /// subtracting 1 &lt;&lt; 23 takes one unit off the exponent field, the arithmetic
            /// shift halves the whole pattern, and adding 1 &lt;&lt; 29 (64 &lt;&lt; 23) restores
            /// half the bias plus that unit. Trace for 4.0f: bits 1082130432, minus 8388608 is
            /// 1073741824, shifted is 536870912, plus 536870912 is 1073741824, the bits of 2.0f.
            /// Most other inputs come out approximate, because the mantissa bits are halved
            /// linearly as well.
            /// </summary>
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            public static float Sqrt(float value)
            {
                var fast = new FastSqrtStruct {FloatValue = value};
                fast.IntValue -= 1 << 23; /* Subtract 2^m. */
                fast.IntValue >>= 1;      /* Divide by 2; */
                fast.IntValue += 1 << 29; /* Add ((b + 1) / 2) * 2^m. */
                return fast.FloatValue;
            }
        }

        /// <summary>
        /// Same bit manipulation as FastSqrtStruct.Sqrt, callable without naming the struct; see
        /// that method for the trace of 4.0f to 2.0f.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static float FastSqrt(float value)
        {
            var fast = new FastSqrtStruct {FloatValue = value};
            fast.IntValue -= 1 << 23; /* Subtract 2^m. */
            fast.IntValue >>= 1;      /* Divide by 2; */
            fast.IntValue += 1 << 29; /* Add ((b + 1) / 2) * 2^m. */
            return fast.FloatValue;
        }

        /// <summary>
        /// Combines two hashcodes to produce a hashcode.
        /// </summary>
        /// <param name="h1">The first hashcode to combine.</param>
        /// <param name="h2">The second hashcode to combine.</param>
        /// <returns>
        /// A hashcode that is a mix of the two input codes.
        /// </returns>
        public static int CombineHashCodes(int h1, int h2)
        {
            // (h1 << 5) + h1 is h1 * 33; the high bits shift out and the addition wraps in the
            // default unchecked context, so any pair of ints is accepted. Example: h1 = 1, h2 = 2
            // gives 33 ^ 2 = 35, while swapping them gives 66 ^ 1 = 67, so argument order matters.
            return ((h1 << 5) + h1) ^ h2;
        }

        /// <summary>
        /// Combines a number of input objects into a single hashcode.
        /// </summary>
        /// <typeparam name="T">The type of the object.</typeparam>
        /// <param name="inputs">The set of input objects to calculate hash codes for.</param>
        /// <returns>
        /// The combined hashcode.
        /// </returns>
        /// <remarks>
        /// Based on the hash algorithm described here: http://stackoverflow.com/a/163760/20358
        /// </remarks>
        public static int CombineHashCodes<T>(params T[] inputs)
        {
            // Running seed; an empty inputs array returns 5381 unchanged.
            var hash = 5381;

            foreach (var o in inputs)
            {
                var oHash = o.GetHashCode();
                // Each step multiplies the running hash by 33 and XORs in the next element's code,
                // so element order changes the result. One input whose hash code is 0 gives 5381 *
                // 33 = 177573. Every element must be non-null, as GetHashCode is called on each.
                hash = ((hash << 5) + hash) ^ oHash;
            }
            return hash;
        }

        /// <summary>
        /// Gets the maximum and minimum of the array, skipping values equal to noData.
        /// </summary>
        public static void GetMinMax<T>(T[] arr, T noData, out T max, out T min)
            where T : struct, IComparable<T>
        {
            // max starts at the type's MinValue constant and min at its MaxValue, so the first
            // data value replaces both. If arr is empty or every element equals noData, the
            // outputs come back still inverted: max = MinValue and min = MaxValue.
            max = MinValue<T>(typeof(T));
            min = MaxValue<T>(typeof(T));
            // Arrays under 1024 elements are scanned serially; larger ones are split into ranges
            // for Parallel.SmartFor.
            if (arr.Length < 1024)
            {
                for (var i = 0; i < arr.Length; i++)
                {
                    // The skip is decided by CompareTo, not ==; for float and double, CompareTo
                    // returns 0 for two NaNs, so a NaN noData does match NaN elements.
                    if (arr[i].CompareTo(noData) == 0) continue;
                    if (arr[i].CompareTo(max) > 0)
                        max = arr[i];
                    if (arr[i].CompareTo(min) < 0)
                        min = arr[i];
                }
                return;
            }
            // Each range reduces to one local min and max and adds them to these bags, so the
            // range callbacks never write the shared outputs; ConcurrentBag accepts Add calls from
            // several threads at once.
            var mins = new ConcurrentBag<T>();
            var maxes = new ConcurrentBag<T>();
            // The callback receives inclusive start and end indices, as the <= end loop shows.
            Parallel.SmartFor(arr.Length, (int start, int end) =>
            {
                // Local extremes start from the same inverted sentinels, so a range holding only
                // noData contributes MinValue to maxes and MaxValue to mins, and those can only
                // survive the final fold if no range held data.
                var localMax = MinValue<T>(typeof(T));
                var localMin = MaxValue<T>(typeof(T));
                for (var i = start; i <= end; i++)
                {
                    if (arr[i].CompareTo(noData) == 0) continue;
                    if (arr[i].CompareTo(localMax) > 0)
                        localMax = arr[i];
                    if (arr[i].CompareTo(localMin) < 0)
                        localMin = arr[i];
                }
                mins.Add(localMin);
                maxes.Add(localMax);
            }, 4000);
            // Folds the partial results into the outputs; taking a min or max does not depend on
            // order, so the bag's enumeration order does not matter.
            foreach (var m in mins)
            {
                if (m.CompareTo(min) < 0)
                    min = m;
            }
            foreach (var m in maxes)
            {
                if (m.CompareTo(max) > 0)
                    max = m;
            }
        }

        /// <summary>
        /// Gets the maximum and minimum of the array.
        /// </summary>
        public static void GetMinMax<T>(T[] arr, out T max, out T min)
            where T : struct, IComparable<T>
        {
            // Same scheme as the noData overload without the skip; an empty array yields max =
            // MinValue and min = MaxValue.
            max = MinValue<T>(typeof(T));
            min = MaxValue<T>(typeof(T));
            if (arr.Length < 1024)
            {
                for (var i = 0; i < arr.Length; i++)
                {
                    if (arr[i].CompareTo(max) > 0)
                        max = arr[i];
                    if (arr[i].CompareTo(min) < 0)
                        min = arr[i];
                }
                return;
            }
            var mins = new ConcurrentBag<T>();
            var maxes = new ConcurrentBag<T>();
            // Each range computes its own extremes from the sentinels and adds one value to each
            // bag, as in the noData overload.
            Parallel.SmartFor(arr.Length, (int start, int end) =>
            {
                var localMax = MinValue<T>(typeof(T));
                var localMin = MaxValue<T>(typeof(T));
                for (var i = start; i <= end; i++)
                {
                    if (arr[i].CompareTo(localMax) > 0)
                        localMax = arr[i];
                    if (arr[i].CompareTo(localMin) < 0)
                        localMin = arr[i];
                }
                mins.Add(localMin);
                maxes.Add(localMax);
            }, 4000);
            foreach (var m in mins)
            {
                if (m.CompareTo(min) < 0)
                    min = m;
            }
            foreach (var m in maxes)
            {
                if (m.CompareTo(max) > 0)
                    max = m;
            }
        }

        /// <summary>
        /// Reads the public constant field named MinValue from the given type through reflection,
        /// then unboxes it, so T must be exactly that type. GetRawConstantValue works only on
        /// literal const fields, so T must expose MinValue as a public const, as int, float and
        /// double do.
        /// </summary>
        private static T MinValue<T>(this Type self)
        {
            return (T)self.GetField("MinValue").GetRawConstantValue();
        }

        /// <summary>
        /// Mirror of MinValue for the MaxValue constant, used as the starting point of every
        /// minimum search above.
        /// </summary>
        private static T MaxValue<T>(this Type self)
        {
            return (T)self.GetField("MaxValue").GetRawConstantValue();
        }

        /// <summary>
        /// Sorts the buffer in ascending order.
        /// </summary>
        public static void Sort(IList<float> buffer)
        {
            // map starts as the identity permutation; QuickSort reorders only map, so buffer is
            // read but not written while sorting.
            var map = new int[buffer.Count];
            var sorted = new float[buffer.Count];
            for (var i = 0; i < buffer.Count; i++)
                map[i] = i;
            // buffer.Count - 1 is an inclusive right bound; for an empty buffer it is -1 and
            // QuickSort's loop does not run.
            QuickSort(buffer, map, 0, buffer.Count - 1);
            // Gathers into a separate array because writing straight into buffer would overwrite
            // values that later map entries still point to. Example: buffer {3, 1, 2} gives map
            // {1, 2, 0} and sorted {1, 2, 3}.
            for (var i = 0; i < buffer.Count; i++)
                sorted[i] = buffer[map[i]];
            // A float[] gets a single copy; Buffer.BlockCopy counts bytes, hence Length *
            // sizeof(float). Any other IList is written back element by element.
            var arr = buffer as float[];
            if (arr != null)
            {
                Buffer.BlockCopy(sorted, 0, arr, 0, arr.Length * sizeof(float));
                return;
            }
            for (var i = 0; i < buffer.Count; i++)
                buffer[i] = sorted[i];
        }

        /// <summary>
        /// Returns the indices of arr in sorted order, leaving arr untouched.
        /// </summary>
        public static int[] GetQuickSortMap<T>(IList<T> arr)
            where T : IComparable<T>
        {
            // Builds the identity map and sorts it, so arr[map[0]] is the smallest item and arr
            // itself is never written. Example: arr {3, 1, 2} returns {1, 2, 0}.
            var map = new int[arr.Count];
            for (var i = 0; i < arr.Count; i++)
                map[i] = i;
            QuickSort(arr, map, 0, arr.Count - 1);
            return map;
        }

        /// <summary>
        /// Quicksort over the index map: values are compared through map, but only map entries are
        /// swapped. left and right are inclusive. After each partition it recurses into the shorter
        /// side and keeps looping on the longer one by moving left or right, which keeps recursion
        /// depth logarithmic in the range size.
        /// </summary>
        private static void QuickSort<T>(IList<T> arr, int[] map, int left, int right)
            where T : IComparable<T>
        {
            while (left < right)
            {
                var i = left;
                var j = right;
                // pivot is an index into arr, not a map position, so later swaps inside map do not
                // change the pivot value being compared. The midpoint is written as i + ((j - i)
                // >> 1) so i + j is never formed and cannot overflow.
                var pivot = map[i + ((j - i) >> 1)];
                do
                {
                    // i moves right past items smaller than the pivot and j moves left past larger
                    // ones; items equal to the pivot stop both scans, so runs of equal keys still
                    // get split between the sides. The Count and zero checks keep both scans
                    // inside arr.
                    while (i < arr.Count && arr[pivot].CompareTo(arr[map[i]]) > 0)
                        i++;
                    while (j >= 0 && arr[pivot].CompareTo(arr[map[j]]) < 0)
                        j--;
                    // Crossed scans end the partition. When i == j the item equals the pivot, so
                    // no swap is needed, but both indices still step past it.
                    if (i > j) break;
                    if (i < j)
                    {
                        var temp = map[i];
                        map[i] = map[j];
                        map[j] = temp;
                    }
                    i++;
                    j--;
                } while (i <= j);
                // Recurse into the shorter of [left, j] and [i, right], then narrow the loop to
                // the longer one.
                if (j - left <= right - i)
                {
                    if (left < j)
                        QuickSort(arr, map, left, j);
                    left = i;
                }
                else
                {
                    if (i < right)
                        QuickSort(arr, map, i, right);
                    right = j;
                }
            }
        }

        /// <summary>
        /// With AllowMaxMinValues false, double.MaxValue and double.MinValue count as missing and
        /// become NaN. A NaN side is ignored: GetMinValue(double.MaxValue, 3, false) returns 3 and
        /// GetMinValue(double.NaN, 5, true) returns 5. If both sides are missing, v1 comes back as
        /// NaN.
        /// </summary>
        public static double GetMinValue(double v0, double v1, bool AllowMaxMinValues)
        {
            if (!AllowMaxMinValues)
            {
                if (v0 == double.MaxValue || v0 == double.MinValue) v0 = double.NaN;
                if (v1 == double.MaxValue || v1 == double.MinValue) v1 = double.NaN;
            }
            if (double.IsNaN(v0)) return v1;
            if (double.IsNaN(v1)) return v0;
            return v0 < v1 ? v0 : v1;
        }

        /// <summary>
        /// Returns the max value out of the two doubles, ignoring double.Nan.
        /// Use In Min/Max implementations for double arrays.
        /// </summary>
        public static double GetMaxValue(double v0, double v1, bool AllowMaxMinValues)
        {
            // Same missing-value rules as GetMinValue with the larger side chosen:
            // GetMaxValue(double.MaxValue, 4, false) returns 4, while with true it returns
            // double.MaxValue.
            if (!AllowMaxMinValues)
            {
                if (v0 == double.MaxValue || v0 == double.MinValue) v0 = double.NaN;
                if (v1 == double.MaxValue || v1 == double.MinValue) v1 = double.NaN;
            }
            if (double.IsNaN(v0)) return v1;
            if (double.IsNaN(v1)) return v0;
            return v0 > v1 ? v0 : v1;
        }

        /// <summary>
        /// Computes the fractions t0 and t1 along v0..v1 where the segment enters and leaves [rangeLo, rangeHi].
        /// Returns false when the segment lies entirely outside the range.
        /// </summary>
        public static bool ParametricFractions(double v0, double v1, double rangeHi, double rangeLo, out double t0,
            out double t1)
        {
            // draw0First records whether v0 is the lower end, because t0 and t1 are measured from
            // v0 toward v1, while the range tests work on the sorted lo and hi.
            bool draw0First;
            double lo;
            double hi;
            if (v0 <= v1)
            {
                lo = v0;
                hi = v1;
                draw0First = true;
            }
            else
            {
                lo = v1;
                hi = v0;
                draw0First = false;
            }
            // Note the parameter order: rangeHi comes before rangeLo. A segment wholly above or
            // below the range returns false with NaN fractions.
            if (hi < rangeLo || lo > rangeHi)
            {
                t0 = double.NaN;
                t1 = double.NaN;
                return false;
            }
            // A segment wholly inside the range is kept end to end. With rangeLo <= rangeHi, every
            // zero-length segment that passed the test above lands here, so extent below is never
            // zero.
            if (lo >= rangeLo && hi <= rangeHi)
            {
                t0 = 0.0;
                t1 = 1.0;
                return true;
            }
            var extent = hi - lo;
            // compute t values
            if (draw0First)
            {
                // A rising segment enters through rangeLo and leaves through rangeHi. Example: v0
                // = 0, v1 = 10 and range [2, 5] give extent 10, t0 = 0.2 and t1 = 0.5.
                if (rangeLo <= lo) t0 = 0.0;
                else t0 = (rangeLo - lo)/extent;
                if (rangeHi >= hi) t1 = 1.0;
                else t1 = (rangeHi - lo)/extent;
            }
            else
            {
                // A falling segment enters through rangeHi and leaves through rangeLo, both
                // measured down from hi. Example: v0 = 10, v1 = 0 and range [2, 5] give t0 = (10 -
                // 5) / 10 = 0.5 and t1 = (10 - 2) / 10 = 0.8; at those fractions the value is 5
                // and 2.
                if (rangeHi >= hi) t0 = 0.0;
                else t0 = (hi - rangeHi)/extent;
                if (rangeLo <= lo) t1 = 1.0;
                else t1 = (hi - rangeLo)/extent;
            }
            return true;
        }

        /// <summary>
        /// Gets the maximum value of the three numbers.
        /// </summary>
        public static double Max3(double d1, double d2, double d3)
        {
            // Strict > sends ties to the later argument: Max3(5, 5, 1) takes the d2 > d3 branch
            // and returns d2, and Max3(5, 1, 5) returns d3.
            if (d1 > d2)
            {
                if (d1 > d3)
                    return d1;
                return d3;
            }
            if (d2 > d3)
                return d2;
            return d3;
        }

        /// <summary>
        /// Gets the maximum value of the three numbers.
        /// </summary>
        public static float Max3(float d1, float d2, float d3)
        {
            // Float form of the double version, with the same tie handling.
            if (d1 > d2)
            {
                if (d1 > d3)
                    return d1;
                return d3;
            }
            if (d2 > d3)
                return d2;
            return d3;
        }

        /// <summary>
        /// Gets the maximum value of the three values.
        /// </summary>
        public static int Max3(int d1, int d2, int d3)
        {
            // Int form of the double version, with the same tie handling.
            if (d1 > d2)
            {
                if (d1 > d3)
                    return d1;
                return d3;
            }
            if (d2 > d3)
                return d2;
            return d3;
        }

        /// <summary>
        /// Gets the index of the minimum value of the three numbers.
        /// </summary>
        public static int Min3Index(double d0, double d1, double d2)
        {
            // Ties go to the higher index: Min3Index(1, 1, 2) returns 1 and Min3Index(1, 2, 1)
            // returns 2.
            if (d0 < d1)
            {
                if (d0 < d2) return 0;
                else return 2;
            }
            else
            {
                if (d1 < d2) return 1;
                else return 2;
            }
        }

        /// <summary>
        /// Gets the index and the value of the minimum of the three numbers.
        /// </summary>
        public static void Min3Index(double d0, double d1, double d2, out int idx, out double val)
        {
            // Same decision tree as the single-result overload, returning the chosen value
            // together with its index.
            if (d0 < d1)
            {
                if (d0 < d2)
                {
                    idx = 0;
                    val = d0;
                }
                else
                {
                    idx = 2;
                    val = d2;
                }
            }
            else
            {
                if (d1 < d2)
                {
                    idx = 1;
                    val = d1;
                }
                else
                {
                    idx = 2;
                    val = d2;
                }
            }
        }

        /// <summary>
        /// Gets the width of the largest string in the values collection
        /// </summary>
        /// <param name="vals">The strings; each is trimmed before measuring.</param>
        public static int MaxStringLength(string[] vals)
        {
            // Each length is measured after Trim, so surrounding whitespace is not counted; an
            // empty array gives 0, and every element must be non-null.
            var result = 0;
            foreach (var currStr in vals)
            {
                var l = currStr.Trim().Length;
                result = System.Math.Max(result, l);
            }
            return result;
        }

        /// <summary>
        /// Gets the index of the minimum value, or -1 when there are no values.
        /// </summary>
        public static int MinIndex(params double[] vals)
        {
            // A null array throws and an empty one returns -1. Strict < keeps the first of equal
            // minimums: MinIndex(4, 2, 2) returns 1.
            if (vals == null) throw new ArgumentNullException();
            if (vals.Count() == 0) return -1;
            double min = vals[0];
            int minIndex = 0;
            for (int i = 1; i < vals.Count(); ++i)
            {
                var d = vals[i];
                if (d < min)
                {
                    min = d;
                    minIndex = i;
                }
            }
            return minIndex;
        }

        /// <summary>
        /// Gets the minimum value of the three numbers.
        /// </summary>
        public static double Min3(double d1, double d2, double d3)
        {
            // Ties go to the later argument, as in Max3.
            if (d1 < d2)
            {
                if (d1 < d3)
                    return d1;
                return d3;
            }
            if (d2 < d3)
                return d2;
            return d3;
        }

        /// <summary>
        /// Gets the minimum value of the three numbers.
        /// </summary>
        public static float Min3(float d1, float d2, float d3)
        {
            // Float form of the double version, with the same tie handling.
            if (d1 < d2)
            {
                if (d1 < d3)
                    return d1;
                return d3;
            }
            if (d2 < d3)
                return d2;
            return d3;
        }

        /// <summary>
        /// Gets the minimum value of the three values.
        /// </summary>
        public static int Min3(int d1, int d2, int d3)
        {
            // Int form of the double version, with the same tie handling.
            if (d1 < d2)
            {
                if (d1 < d3)
                    return d1;
                return d3;
            }
            if (d2 < d3)
                return d2;
            return d3;
        }

        /// <summary>
        /// Tests the exact ordering of the three values and returns the middle one.
        /// Exhaustively tests all of the 3! (6) possibilities.
        /// </summary>
        public static double Mid3(double d1, double d2, double d3)
        {
            // The five tests use <=, so equal values fall into the first test that fits, and the
            // one ordering left, d3 <= d2 <= d1, reaches the final return of d2. Example: Mid3(3,
            // 1, 2) fails the first three tests and matches d2 <= d3 <= d1, returning 2.
            if (d1 <= d2 && d2 <= d3)
                return d2;
            if (d1 <= d3 && d3 <= d2)
                return d3;
            if (d2 <= d1 && d1 <= d3)
                return d1;
            if (d2 <= d3 && d3 <= d1)
                return d3;
            if (d3 <= d1 && d1 <= d2)
                return d1;
            return d2;
        }

        /// <summary>
        /// Tests the exact ordering of the three floats and returns the middle one.
        /// Exhaustively tests all of the 3! (6) possibilities.
        /// </summary>
        public static float Mid3(float d1, float d2, float d3)
        {
            // Float form of the double version.
            if (d1 <= d2 && d2 <= d3)
                return d2;
            if (d1 <= d3 && d3 <= d2)
                return d3;
            if (d2 <= d1 && d1 <= d3)
                return d1;
            if (d2 <= d3 && d3 <= d1)
                return d3;
            if (d3 <= d1 && d1 <= d2)
                return d1;
            return d2;
        }

        public static void MaxMin3(int d0, int d1, int d2, out int max, out int min)
        {
            // Splitting on d0 < d1 fixes which of the first two is smaller; that one is compared
            // with d2 for min and the other with d2 for max, four comparisons in all. Example: (3,
            // 7, 5) gives min 3 and max 7.
            if (d0 < d1)
            {
                if (d0 < d2) min = d0;
                else min = d2;
                if (d1 > d2) max = d1;
                else max = d2;
            }
            else
            {
                if (d1 < d2) min = d1;
                else min = d2;
                if (d0 > d2) max = d0;
                else max = d2;
            }
        }

        public static void MaxMin3(float d0, float d1, float d2, out float max, out float min)
        {
            // Same decision tree as the int overload.
            if (d0 < d1)
            {
                if (d0 < d2) min = d0;
                else min = d2;
                if (d1 > d2) max = d1;
                else max = d2;
            }
            else
            {
                if (d1 < d2) min = d1;
                else min = d2;
                if (d0 > d2) max = d0;
                else max = d2;
            }
        }

        public static void MaxMin3(double d0, double d1, double d2, out double max, out double min)
        {
            // Same decision tree as the int overload.
            if (d0 < d1)
            {
                if (d0 < d2) min = d0;
                else min = d2;
                if (d1 > d2) max = d1;
                else max = d2;
            }
            else
            {
                if (d1 < d2) min = d1;
                else min = d2;
                if (d0 > d2) max = d0;
                else max = d2;
            }
        }

        /// <summary>
        /// Rounds the value to the given number of significant figures. Zero and NaN are returned unchanged.
        /// </summary>
        public static double RoundToSignificantFigures(float f, int figures)
        {
            // Log10 of zero is negative infinity and of NaN is NaN, so neither could yield a
            // usable scale; both leave here first.
            if (f == 0f || float.IsNaN(f)) return f;
            // scale is the power of ten just above |f|, so f / scale lies in [0.1, 1) and rounding
            // it to figures decimals keeps that many significant digits. Example: 1234.5 with 2
            // figures: log10 about 3.09, floor 3, scale 10^4, 0.12345 rounds to 0.12, result about
            // 1200.
            var scale = System.Math.Pow(10d, System.Math.Floor(System.Math.Log10(System.Math.Abs(f))) + 1d);
            // The product is narrowed to float before being widened to the double return type, so
            // the result carries only float precision.
            return (float)(scale * System.Math.Round(f / scale, figures));
        }

        /// <summary>
        /// Rounds the value to the given number of significant figures. Zero and NaN are returned unchanged.
        /// </summary>
        public static double RoundToSignificantFigures(double d, int figures)
        {
            if (d == 0d || double.IsNaN(d)) return d;
            // Same scaling at double precision; the sign survives because only the logarithm uses
            // Abs. Example: -0.004567 with 3 figures: floor of log10 is -3, scale 0.01, -0.4567
            // rounds to -0.457, result about -0.00457.
            var scale = System.Math.Pow(10d, System.Math.Floor(System.Math.Log10(System.Math.Abs(d))) + 1d);
            return scale * System.Math.Round(d / scale, figures);
        }

        /// <summary>
        /// Rounds the value so that about bitsOfPrecision bits of mantissa remain,
        /// keeping close even with significant change in magnitude.
        /// </summary>
        public static float RoundToSignificantBits(float f, int bitsOfPrecision)
        {
            if (f == 0f || float.IsNaN(f)) return f;
            // logVal is the base-2 exponent truncated toward zero, so for |f| >= 1 the mantissa f
            // / valMag lies in [1, 2), and for |f| < 1 it lies between 0.5 and 1.
            var logVal = System.Math.Truncate(System.Math.Log(System.Math.Abs(f), 2));
            var valMag = (float)System.Math.Pow(2, logVal);
            var mantissa = f / valMag;
            // Rounding mantissa * 2^bits to a whole number keeps bitsOfPrecision fractional bits
            // of the mantissa. Example: 5.3 with 2 bits: exponent 2, valMag 4, mantissa 1.325,
            // times 4 is 5.3, rounds to 5, divided by 4 is 1.25, result 5.0.
            var precisionScale = (int)System.Math.Pow(2, bitsOfPrecision);
            var roundedMantissa = (float)(System.Math.Round(mantissa * precisionScale) / precisionScale);
            return roundedMantissa * valMag;
        }

        /// <summary>
        /// Rounds x up to the next power of two; powers of two are returned unchanged.
        /// </summary>
        public static uint NextLargerPowerOf2(uint x)
        {
            // Decrementing first keeps exact powers of two unchanged; the shifts copy the highest
            // set bit into every lower position, giving 2^k - 1, and the increment then gives 2^k.
            // Example: 5 becomes 4, smears to 7 and returns 8, while 8 becomes 7 and returns 8.
            // Inputs 0 and anything above 2^31 smear to 0xFFFFFFFF, and the increment wraps to 0.
            --x;
            x |= (x >> 1);
            x |= (x >> 2);
            x |= (x >> 4);
            x |= (x >> 8);
            x |= (x >> 16);
            return ++x;
        }

        /// <summary>
        /// Passed three numbers, sorts them into three variables passed byRef.
        /// </summary>
        public static void Sort3(ref double a, ref double b, ref double c)
        {
            // Input that is already ordered is left alone; otherwise exactly one of the other five
            // orderings applies and is fixed with one or two swaps. Example for b <= c <= a: (3,
            // 1, 2) becomes (1, 3, 2) after swapping a and b, then (1, 2, 3) after swapping b and
            // c.
            if (!(a <= b && b <= c))
            {
                if (a <= c && c <= b)
                {
                    Swap(ref b, ref c);
                    return;
                }
                if (b <= a && a <= c)
                {
                    Swap(ref a, ref b);
                    return;
                }
                if (b <= c && c <= a)
                {
                    Swap(ref a, ref b);
                    Swap(ref b, ref c);
                    return;
                }
                if (c <= a && a <= b)
                {
                    Swap(ref a, ref b);
                    Swap(ref a, ref c);
                    return;
                }
                // Only c <= b <= a remains, and one swap of the ends reverses it.
                Swap(ref a, ref c);
            }
        }

        /// <summary>
        /// Tests if the value is within the range [min, max].
        /// </summary>
        public static bool IsInRange(int value, int min, int max)
        {
            // Both ends are inclusive: IsInRange(5, 1, 5) is true.
            if (value < min || value > max)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Tests if the value is within the range [min, max].
        /// </summary>
        public static bool IsInRange(double value, double min, double max)
        {
            // Written as a positive test, so a NaN value fails both comparisons and returns false.
            if (value >= min && value <= max)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Are the minimum and max values of this entity within the container limits, inclusive?
        /// </summary>
        public static bool RangeContains(float min, float max, float containerMin, float containerMax)
        {
            // Inclusive on both ends: a range sharing an endpoint with its container counts as
            // contained.
            return containerMin <= min && containerMax >= max;
        }

        /// <summary>
        /// Does this range overlap at all the test range?
        /// </summary>
        public static bool RangeOverlaps(float amin, float amax, float bmin, float bmax)
        {
            // Touching endpoints count as overlap, so [0, 1] and [1, 2] overlap; only a strict gap
            // on either side gives false.
            return !(amax < bmin) && !(amin > bmax);
        }

        /// <summary>
        /// Clamps value into [min, max], testing max first. A NaN value fails both tests and comes
        /// back unchanged.
        /// </summary>
        public static double GetInRange(double value, double min, double max)
        {
            if (value > max) return max;
            if (value < min) return min;
            return value;
        }

        /// <summary>
        /// Float clamp with the same order of tests as the double overload.
        /// </summary>
        public static float GetInRange(float value, float min, float max)
        {
            if (value > max) return max;
            if (value < min) return min;
            return value;
        }

        public static int GetInRange(int value, int min, int max)
        {
            if (value > max) return max;
            if (value < min) return min;
            return value;
        }

        public static void Swap<T>(ref T n1, ref T n2) where T : struct
        {
            var temp = n1;
            n1 = n2;
            n2 = temp;
        }

        /// <summary>
        /// Leaves the pair with smaller &lt;= larger; equal or already ordered values are
        /// untouched.
        /// </summary>
        public static void SwapIfLarger(ref double smaller, ref double larger)
        {
            if (smaller > larger)
            {
                var temp = smaller;
                smaller = larger;
                larger = temp;
            }
        }

        public static double AddAngles(double angle1, double angle2)
        {
            // IEEERemainder subtracts the nearest whole multiple of 2 pi, so the sum wraps into
            // [-pi, pi] rather than [0, 2 pi). Example: 3pi/2 + pi = 5pi/2, divided by 2 pi is
            // 1.25, which rounds to 1, leaving pi/2; 3pi/2 + 0 gives -pi/2.
            return System.Math.IEEERemainder(angle1 + angle2, 2 * System.Math.PI);
        }

        /// <summary>
        ///  From Wiki
        ///    n     points & weights
        ///    1   0.0              2.0
        ///    2  +-0.5773502692    1.0
        ///    3   0.0              0.8888888889
        ///       +-0.7745966692    0.5555555556
        ///    4  +-0.3399810436    0.6521451549
        ///       +-0.8611363116    0.3478548451
        ///    5   0.0              0.5688888889
        ///       +-0.5384693101    0.4786286705
        ///       +-0.9061798459    0.2369268851
        ///    6  +-0.2386191861    0.4679139346
        ///       +-0.6612093865    0.3607615730
        ///       +-0.9324695142    0.1713244924
        ///    7   0.0              0.4179591837
        ///       +-0.4058451514    0.3818300505
        ///       +-0.7415311856    0.2797053915
        ///       +-0.9491079123    0.1294849662
        /// </summary>
        public static double GaussianQuadraturePoint(int n1to5, int index)
        {
            // Returns the nodes of the summary's table moved from [-1, 1] onto [0, 1] by (1 + x) /
            // 2, for n from 1 to 5 and index 0 to n - 1 in ascending order. Example: n = 2, index
            // 0 gives (1 - 0.5773502692) / 2 = 0.2113248654. Any other n or index throws.
            if (n1to5 == 1 && index == 0)
            {
                return 0.5;
            }

            if (n1to5 == 2)
            {
                switch (index)
                {
                    case 0:
                        return 0.2113248654;
                    case 1:
                        return 0.7886751346;
                    default:
                        throw new Exception("GaussianQuadraturePoint error n1to5 or index parameter not handled");
                }
            }

            if (n1to5 == 3)
            {
                switch (index)
                {
                    case 0:
                        return 0.1127016654;
                    case 1:
                        return 0.5;
                    case 2:
                        return 0.8872983346;
                    default:
                        throw new Exception("GaussianQuadraturePoint error n1to5 or index parameter not handled");
                }
            }

            if (n1to5 == 4)
            {
                switch (index)
                {
                    case 0:
                        return 0.0694318442;
                    case 1:
                        return 0.3300094783;
                    case 2:
                        {
                            return 0.6699905218;
                        }
                    case 3:
                        return 0.9305681558;
                    default:
                        throw new Exception("GaussianQuadraturePoint error n1to5 or index parameter not handled");
                }
            }

            if (n1to5 == 5)
            {
                switch (index)
                {
                    case 0:
                        return 0.0469100771;
                    case 1:
                        return 0.230765345;
                    case 2:
                        return 0.5;
                    case 3:
                        return 0.7692346551;
                    case 4:
                        return 0.9530899230;
                    default:
                        throw new Exception("GaussianQuadraturePoint error n1to5 or index parameter not handled");
                }
            }
            throw new Exception("GaussianQuadraturePoint error n1to5 or index parameter not handled");
        }

        /// <summary>
        /// See Wiki page for "gaussian quadrature".
        /// </summary>
        public static double GaussianQuadratureWeight(int n1to5, int index)
        {
            // Weights are the Wiki table's values halved, matching the halved interval of
            // GaussianQuadraturePoint, so each set sums to 1; index i here pairs with index i
            // there. Example: n = 3, index 1 is 0.8888888889 / 2. For n = 1 only index 0 is
            // accepted.
            if (n1to5 == 1 && index == 0)
            {
                return 1.0;
            }

            // Both n = 2 weights equal 0.5, so the index is not checked for this n.
            if (n1to5 == 2)
            {
                return 0.5;
            }

            if (n1to5 == 3)
            {
                switch (index)
                {
                    case 0:
                        return 0.2777777778;
                    case 1:
                        return 0.4444444445;
                    case 2:
                        return 0.2777777778;
                    default:
                        throw new Exception("GaussianQuadratureWeight error n1to5 or index parameter not handled");
                }
            }

            if (n1to5 == 4)
            {
                switch (index)
                {
                    case 0:
                        return 0.1739274226;
                    case 1:
                        return 0.3260725774;
                    case 2:
                        return 0.3260725774;
                    case 3:
                        return 0.1739274226;
                    default:
                        throw new Exception("GaussianQuadratureWeight error n1to5 or index parameter not handled");
                }
            }

            if (n1to5 == 5)
            {
                switch (index)
                {
                    case 0:
                        return 0.1184634425;
                    case 1:
                        return 0.2393143353;
                    case 2:
                        return 0.2844444444;
                    case 3:
                        return 0.2393143353;
                    case 4:
                        return 0.1184634425;
                    default:
                        throw new Exception("GaussianQuadratureWeight error n1to5 or index parameter not handled");
                }
            }
            throw new Exception("GaussianQuadratureWeight error n1to5 or index parameter not handled");
        }

        /// <summary>
        /// Attempt to solve the problem given by
        /// [ a00 a01  ][ x0 ]   [ b0 ]
        /// [          ][    ] = [    ]
        /// [ a10 a11  ][ x1 ]   [ b1 ]
        /// </summary>
        public static void Solve2x2(double a00, double a01, double a10, double a11, double b0, double b1, out double x0, out double x1)
        {
            // dInv holds the determinant itself, not its inverse, and the two lines below are
            // Cramer's rule. Example: a00 = 2, a11 = 4, zero off-diagonals, b = (2, 8):
            // determinant 8, x0 = 8 / 8 = 1, x1 = 16 / 8 = 2. A zero determinant is not checked,
            // so the double division yields infinity or NaN rather than an exception.
            double dInv = a00 * a11 - a01 * a10;
            x0 = (b0 * a11 - a01 * b1)/dInv;
            x1 = (a00 * b1 - b0 * a10)/dInv;
        }

        /// <summary>
        /// In laymans language, C is the superdiagonal, a is the subdiagonal, b is the diagonal.
        /// If n is -1 it defaults to a.Length; returns false when b, c or r are shorter than n.
        /// If u.Length >= n, then the function will use this array instead of making a new one, otherwise it will change u to a array of the size n.
        /// </summary>
        /// <param name="a">must be length n</param>
        public static bool SolveTridiagonal(float[] a, float[] b, float[] c, float[] r, ref float[] u, int n = -1)
        {
            // Thomas algorithm: a forward sweep removes the subdiagonal, then a backward sweep
            // substitutes. Only a[1..n-1] and c[0..n-2] are read, so a[0] and the last c entry
            // have no effect.
            if (a == null || b == null || c == null || r == null) return false;
            // array sizing
            if (n == -1) n = a.Length;
            if (n == 0 || b.Length < n || c.Length < n || r.Length < n)
            {
                return false;
            }

            if (b[0] == 0)
                return false;

            // u is reused whenever it has at least n slots, and entries past n are left as they
            // were; unlike EnsureArraySize, a longer array is kept.
            if (u == null || u.Length < n)
                u = new float[n];

            float bet; // always denominator is not zero

            // gam[j] holds the superdiagonal entry of row j - 1 divided by that row's pivot;
            // gam[0] is never set or read.
            var gam = new float[n];

            bet = b[0];
            u[0] = r[0] / bet;
            // bet is row j's pivot after the subdiagonal is removed; a zero pivot returns false
            // with u partly written. Example n = 2, a = {_, 1}, b = {2, 2}, c = {1, _}, r = {3,
            // 3}: u0 = 1.5, gam1 = 0.5, bet = 1.5, u1 = (3 - 1.5) / 1.5 = 1, then back
            // substitution gives u0 = 1.5 - 0.5 * 1 = 1.
            for (var j = 1; j < n; j++)
            {
                gam[j] = c[j - 1] / bet;
                bet = b[j] - a[j] * gam[j];
                if (bet == 0)
                {
                    return false; // Failure
                }
                u[j] = (r[j] - a[j] * u[j - 1]) / bet;
            }
            // Back substitution runs from the second-to-last row upward, each row using the
            // already final value of the row below.
            for (var j = n - 2; j >= 0; j--)
                u[j] = u[j] - gam[j + 1] * u[j + 1];
            return true; // Success
        }

        /// <summary>
        /// In laymans language, C is the superdiagonal, a is the subdiagonal, b is the diagonal.
        /// If n is -1 it defaults to a.Length; returns false when b, c or r are shorter than n.
        /// If u.Length >= n, then the function will use this array instead of making a new one, otherwise it will change u to a array of the size n.
        /// </summary>
        /// <param name="a">must be length n</param>
        public static bool SolveTridiagonal(double[] a, double[] b, double[] c, double[] r, ref double[] u, int n = -1)
        {
            // Double-precision form of the float solver, with the same inputs, reuse of u and
            // failure cases.
            if (a == null || b == null || c == null || r == null) return false;
            // array sizing
            if (n == -1) n = a.Length;
            if (n == 0 || b.Length < n || c.Length < n || r.Length < n)
            {
                return false;
            }

            if (b[0] == 0)
                return false;

            if (u == null || u.Length < n)
                u = new double[n];

            double bet; // always denominator is not zero

            var gam = new double[n];

            bet = b[0];
            u[0] = r[0] / bet;
            for (var j = 1; j < n; j++)
            {
                gam[j] = c[j - 1] / bet;
                bet = b[j] - a[j] * gam[j];
                if (bet == 0)
                {
                    return false; // Failure
                }
                u[j] = (r[j] - a[j] * u[j - 1]) / bet;
            }
            for (var j = n - 2; j >= 0; j--)
                u[j] = u[j] - gam[j + 1] * u[j + 1];
            return true; // Success
        }

        public static void Quadratic(double a, double b, double c, out double x1, out double x2)
        {
            // x1 takes the plus root and x2 the minus root of the standard formula. Example: a =
            // 1, b = -3, c = 2 gives d = 1, x1 = 2, x2 = 1. A negative discriminant makes Sqrt
            // return NaN, so both roots come out NaN.
            var d = System.Math.Sqrt(b * b - 4 * a * c);
            x1 = (-b + d) / (2 * a);
            x2 = (-b - d) / (2 * a);
        }

        public static double BitConverterSwapBytesToDouble(byte[] bytes, int startindex)
        {
            // Copies the eight bytes at startindex in reverse order, then decodes them with
            // BitConverter in the machine's own byte order, so a double stored in the opposite
            // order is read back. Example on a little-endian machine: 3F F0 00 00 00 00 00 00
            // decodes to 1.0.
            var invertedByteArray = new byte[8];
            for (var i = 0; i <= 7; i++)
                invertedByteArray[7 - i] = bytes[i + startindex];
            return BitConverter.ToDouble(invertedByteArray, 0);
        }

        public static int BitConverterSwapBytesToInteger(byte[] bytes, int startIndex)
        {
            // Same reversal for four bytes: on a little-endian machine {0, 0, 0, 1} reads as 1.
            return BitConverter.ToInt32(
                new[]
                {
                    bytes[startIndex + 3], bytes[startIndex + 2], bytes[startIndex + 1],
                    bytes[startIndex]
                }, 0);
        }

        public static byte[] BitConverterSwapBytesGetBytes(double value)
        {
            // Swaps byte i with byte 7 - i for i from 0 to 3, reversing BitConverter's
            // machine-order output; passing the result to BitConverterSwapBytesToDouble returns
            // the original value.
            var val64 = BitConverter.GetBytes(value);
            for (var i = 0; i <= 3; i++)
            {
                var a = val64[i];
                val64[i] = val64[7 - i];
                val64[7 - i] = a;
            }
            return val64;
        }

        public static byte[] BitConverterSwapBytesGetBytes(int value)
        {
            // Four-byte reversal matching BitConverterSwapBytesToInteger: on a little-endian
            // machine 1 becomes {0, 0, 0, 1}.
            var val32 = BitConverter.GetBytes(value);
            var a = val32[0];
            var b = val32[1];
            var c = val32[2];
            var d = val32[3];
            val32[0] = d;
            val32[1] = c;
            val32[2] = b;
            val32[3] = a;
            return val32;
        }

        public static void AddBytes(ref int bufferIndex, byte[] bufferBytes, byte[] bytesToAdd)
        {
            // Appends at bufferIndex and advances the cursor past the new bytes, so repeated calls
            // write consecutive fields. If bufferBytes lacks room, CopyTo throws and the cursor
            // stays where it was.
            bytesToAdd.CopyTo(bufferBytes, bufferIndex);
            bufferIndex += bytesToAdd.Count();
        }

        public static void AddBytes(ref int bufferIndex, byte[] bufferBytes, byte byteToAdd)
        {
            // Single-byte append; an index past the end throws before the cursor moves.
            bufferBytes[bufferIndex] = byteToAdd;
            bufferIndex++;
        }

        /// <summary>
        /// In-place matrix inverse.
        /// a is an submatrix that will be modified in-place as the inverse of whatever was passed.
        /// Throws an exception if this ends up being a singular matrix.
        /// </summary>
        public static void GaussJordan(double[,] a, double[,] b, bool makeInverse = false)
        {
            // Gauss-Jordan elimination with full pivoting. a must be square; b must be non-null
            // with as many rows as a, and its columns, the right-hand sides, end up holding the
            // solutions. A b with zero columns leaves just the inversion of a.
            int i, j, k;
            var bw = a.GetLength(0);
            // m is b's column count; bw_1 and m_1 serve as inclusive upper loop bounds.
            int m = b.GetLength(1), bw_1 = bw - 1, m_1 = m - 1;
            // icr and ipr record, for each pass, the row the pivot came from and the row it was
            // moved to; ipr has one spare slot.
            var ipr = new int[bw + 1];
            int ir, jr;
            var icr = new int[bw];
            // iv counts how often each column has served as pivot, starting at -1: -1 means free,
            // 0 means used once, and above 0 means a column came up twice, which is reported as
            // singular.
            var iv = new int[bw];
            for (i = 0; i <= bw_1; i++) iv[i] = -1;
            ir = 0;
            jr = 0;
            for (i = 0; i <= bw_1; i++)
            {
                var amax = 0.0;
                for (j = 0; j <= bw_1; j++)
                {
                    // Only rows whose column is still unpivoted (iv != 0) are searched, and within
                    // them only free columns, for the entry with the largest absolute value.
                    if (iv[j] != 0)
                        for (k = 0; k <= bw_1; k++)
                        {
                            if (iv[k] == -1)
                            {
                                if (System.Math.Abs(a[j, k]) > amax)
                                {
                                    amax = System.Math.Abs(a[j, k]);
                                    ir = j;
                                    jr = k;
                                }
                            }
                            else if (iv[k] > 0) throw new Exception("Matrix is singular");
                        }
                }
                // No nonzero candidate remains, so the matrix has no inverse.
                if (amax == 0.0) throw new Exception("Matrix is singular");
                // Marks column jr as used, then swaps row ir into row jr so the chosen pivot sits
                // on the diagonal at a[jr, jr].
                iv[jr] = iv[jr] + 1;
                if (ir != jr)
                    for (k = 0; k <= bw_1; k++)
                    {
                        var swap = a[ir, k];
                        a[ir, k] = a[jr, k];
                        a[jr, k] = swap;
                    }
                // b's rows are swapped with a's to keep each equation aligned; when ir == jr every
                // entry swaps with itself.
                for (k = 0; k <= m_1; k++)
                {
                    var swap = b[ir, k];
                    b[ir, k] = b[jr, k];
                    b[jr, k] = swap;
                }
                icr[i] = ir;
                ipr[i] = jr;
                if (a[jr, jr] == 0) throw new Exception("Matrix is singular");
                // Setting a[jr, jr] to 1 before scaling the row leaves pivInv in that slot
                // afterwards, which is how the inverse builds up inside a without a second matrix.
                var pivInv = 1 / a[jr, jr];
                a[jr, jr] = 1;
                for (k = 0; k <= bw_1; k++)
                    a[jr, k] = a[jr, k] * pivInv;
                for (k = 0; k <= m_1; k++)
                    b[jr, k] = b[jr, k] * pivInv;
                // Eliminates column jr from every other row. Zeroing a[k, jr] before subtracting
                // leaves -save * pivInv there, the matching entry of the inverse, for the same
                // in-place reason.
                for (k = 0; k <= bw_1; k++)
                {
                    if (k == jr) continue;
                    var save = a[k, jr];
                    a[k, jr] = 0.0;
                    for (var l = 0; l <= bw_1; l++)
                        a[k, l] = a[k, l] - a[jr, l] * save;
                    for (var l = 0; l <= m - 1; l++)
                        b[k, l] = b[k, l] - b[jr, l] * save;
                }
            }
            // The row interchanges during elimination permute the inverse's columns; undoing the
            // recorded swaps in reverse order restores them. Without makeInverse that column order
            // is left as elimination produced it.
            if (makeInverse)
            {
                for (var l = bw_1; l >= 0; l--)
                {
                    if (icr[l] == ipr[l]) continue;
                    for (k = 0; k <= bw_1; k++)
                    {
                        var save = a[k, icr[l]];
                        a[k, icr[l]] = a[k, ipr[l]];
                        a[k, ipr[l]] = save;
                    }
                }
            }
        }

        public static void EnsureArraySize<T>(ref T[] a, int count)
        {
            // Reallocates whenever the length differs, not only when a is too short; the new array
            // is default-filled and old contents are not copied. A matching array is kept as is,
            // contents included.
            if (a == null || a.Length != count)
                a = new T[count];
        }

        public static void EnsureArraySize<T>(ref T[,] a, int height, int width)
        {
            // Both dimensions must match exactly, or a fresh default-filled array replaces a.
            if (a == null || a.GetLength(0) != height || a.GetLength(1) != width)
            {
                a = new T[height, width];
            }
        }

        public static void ArraySetAll<T>(ref T[] a, T v, int count)
            where T : struct
        {
            // Resizing first makes the fill cover exactly count elements.
            EnsureArraySize(ref a, count);
            ArraySetAll(a, v);
        }

        /// <summary>
        /// Same as ArraySetAll, named for code transliterated from VB6.
        /// </summary>
        public static void ArraySetAllVB<T>(ref T[] a, T v, int count)
            where T : struct
        {
            EnsureArraySize(ref a, count);
            ArraySetAll(a, v);
        }

        /// <summary>
        /// Same as ArraySetAll, named for code transliterated from VB6.
        /// </summary>
        public static void ArraySetAllVB<T>(T[] a, T v)
            where T : struct
        {
            ArraySetAll(a, v);
        }

        /// <summary>
        /// Sets every element of the array to v.
        /// </summary>
        public static void ArraySetAll<T>(T[] a, T v)
            where T : struct
        {
            ArraySetAllInternal_P4(a, v);
        }

        /// <summary>
        /// Fills the array with v; for 1024 or more elements the first block of 1024 is copied over the rest in parallel.
        /// </summary>
        private static void ArraySetAllInternal_P4<T>(T[] a, T v)
            where T : struct
        {
            // Null and empty arrays are left alone.
            if (a == null || a.Length == 0) return;

            if (a.Length < 1024)
            {
                for (var i = 0; i < a.Length; i++)
                    a[i] = v;
                return;
            }
            // The first 1024 elements are filled directly; that block is the source every later
            // copy duplicates.
            for (var i = 0; i < 1024; i++)
                a[i] = v;
            // dum is the number of whole 1024-element blocks and rem the elements after them.
            // Example: 2500 elements give dum = 2 and rem = 452.
            var dum = a.Length / 1024;
            var rem = a.Length - dum * 1024;

            // Buffer.BlockCopy accepts only arrays of primitive element types, so any other struct
            // finishes with a plain loop.
            if (!typeof(T).IsPrimitive)
            {
                for (var i = 1024; i < a.Length; i++)
                    a[i] = v;
                return;
            }

            int tSize;
            // Marshal.SizeOf reports marshaled sizes (4 for bool, 1 for char), while the array
            // uses one byte per bool and two per char, so both are special-cased.
            if (a[0] is bool) tSize = sizeof(bool);
            else if (a[0] is char) tSize = sizeof(char);
            else tSize = Marshal.SizeOf(a[0]);
            var ta = a;
            // Each iteration copies block 0 over block i; i = 0 copies it onto itself with
            // identical bytes. Every copy reads only block 0, which is complete before the loop
            // starts. Offsets are in bytes, hence tSize: for 2500 floats the blocks land at bytes
            // 0 and 4096.
            System.Threading.Tasks.Parallel.For(0, dum, i => { Buffer.BlockCopy(ta, 0, ta, i * 1024 * tSize, 1024 * tSize); });
            // The tail, shorter than one block, is copied from the start of the array: for 2500
            // floats, 452 elements land at element 2048, byte 8192.
            if (rem > 0)
                Buffer.BlockCopy(a, 0, a, dum*1024*tSize, rem*tSize);
        }

        public static void ArraySetAll<T>(T[,] a, T v)
            where T : struct
        {
            // Fills every [x, y] cell with a plain nested loop, whatever the size.
            for (var x = 0; x < a.GetLength(0); x++)
                for (var y = 0; y < a.GetLength(1); y++)
                    a[x, y] = v;
        }

        public static void ArrayCopyAll<T>(T[,] source, ref T[] dest)
            where T : struct
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            // Buffer.BlockCopy follows the 2D array's row-major memory order, so a 2 x 3 source
            // becomes six elements with source[1, 0] at dest[3]. dest is resized to source.Length
            // first, and an empty source stops after resizing.
            var l = source.Length;
            EnsureArraySize(ref dest, l);
            if (l == 0) return;
            // The element size comes from the array's byte length, so this assumes T is a
            // primitive type.
            var tSize = Buffer.ByteLength(source) / l;
            Buffer.BlockCopy(source, 0, dest, 0, tSize * l);
        }

        public static void ArrayCopyAll<T>(T[] source, ref T[] dest)
            where T : struct
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }

            var l = source.Length;
            EnsureArraySize(ref dest, l);
            if (l == 0) return;
            // Element size in bytes comes from the array's total byte length, and the copy is one
            // byte-range copy.
            var tSize = Buffer.ByteLength(source) / l;
            Buffer.BlockCopy(source, 0, dest, 0, tSize * l);
        }

        public static void ArrayCopyAll<T>(T[] source, ref T[] dest, T srcReplaceValue, T dstReplaceValue) where T : struct, IEquatable<T>
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            var l = source.Length;
            EnsureArraySize(ref dest, l);
            if (l == 0) return;
            // Copies while substituting: each element equal to srcReplaceValue becomes
            // dstReplaceValue in dest, and source is not written. Equals, not ==, decides, so for
            // float and double a NaN srcReplaceValue does match NaN elements.
            if (l < 1024)
            {
                for (var i = 0; i < l; i++)
                {
                    var cur = source[i];
                    if (cur.Equals(srcReplaceValue))
                        dest[i] = dstReplaceValue;
                    else
                        dest[i] = cur;
                }
                return;
            }
            // dest is a ref parameter, and C# lambdas cannot capture ref parameters, so the
            // resized array is captured through this local.
            var destInner = dest;
            Parallel.SmartFor(l, (i, j) =>
            {
                for (var ii = i; ii <= j; ii++)
                {
                    var cur = source[ii];
                    if (cur.Equals(srcReplaceValue))
                        destInner[ii] = dstReplaceValue;
                    else
                        destInner[ii] = cur;
                }
            }, 1024);
        }

        public static void ReplaceValue<T>(T[] arr, T from, T to)
            where T : struct, IEquatable<T>
        {
            // Replaces in place through Parallel.SmartFor at every length, with no serial path for
            // small arrays. Equals treats two NaNs as equal for float and double, so NaN can be
            // mapped to a number.
            Parallel.SmartFor(arr.Length, (x, y) =>
                                                 {
                                                     for (var i = x; i <= y; i++)
                                                     {
                                                         if (arr[i].Equals(from))
                                                             arr[i] = to;
                                                     }
                                                 }, 4000);
        }

        public static void ReplaceIfLTE<T>(T[] arr, T from, T to)
            where T : struct, IComparable<T>
        {
            // Every element <= from becomes to, in place. Example: from = 0, to = 0 turns
            // negatives into 0 and leaves positives alone.
            Parallel.SmartFor(arr.Length, (x, y) =>
                                                 {
                                                     for (var i = x; i <= y; i++)
                                                     {
                                                         if (arr[i].CompareTo(from) <= 0)
                                                             arr[i] = to;
                                                     }
                                                 }, 4000);
        }

        public static void ReplaceIfGTE<T>(T[] arr, T from, T to)
            where T : struct, IComparable<T>
        {
            // Mirror of ReplaceIfLTE: every element >= from becomes to.
            Parallel.SmartFor(arr.Length, (x, y) =>
                                                 {
                                                     for (var i = x; i <= y; i++)
                                                     {
                                                         if (arr[i].CompareTo(from) >= 0)
                                                             arr[i] = to;
                                                     }
                                                 }, 4000);
        }

        public static bool ArrayCompare<T>(T[] a, T[] b)
            where T : struct, IEquatable<T>
        {
            // Compares length, then each element with Equals; unlike ArraysEqual, neither array
            // may be null here.
            if (a.Length != b.Length) return false;
            for (var i = 0; i < a.Length; i++)
            {
                if (!a[i].Equals(b[i]))
                    return false;
            }
            return true;
        }

        public static void ArrayMaxMin(float[] a, out float max, out float min)
        {
            // Serial scan from the inverted sentinels, so an empty array returns max =
            // float.MinValue and min = float.MaxValue. NaN elements fail both comparisons and
            // never become max or min.
            max = float.MinValue;
            min = float.MaxValue;
            for (var i = 0; i < a.Length; i++)
            {
                var cur = a[i];
                if (cur > max)
                    max = cur;
                if (cur < min)
                    min = cur;
            }
        }

        public static void ArrayMaxMin(double[] a, out double max, out double min)
        {
            // Double form of the same scan, with the same empty-array and NaN results.
            max = double.MinValue;
            min = double.MaxValue;
            for (var i = 0; i < a.Length; i++)
            {
                var cur = a[i];
                if (cur > max)
                    max = cur;
                if (cur < min)
                    min = cur;
            }
        }

        public static void ArrayMaxMin(float[] a, float noDataValue, out float max, out float min)
        {
            max = float.MinValue;
            min = float.MaxValue;
            for (var i = 0; i < a.Length; i++)
            {
                var cur = a[i];
                // == never matches a NaN noDataValue, but NaN elements still drop out, as they
                // fail both comparisons below.
                if (cur == noDataValue) continue;
                if (cur > max)
                    max = cur;
                if (cur < min)
                    min = cur;
            }
        }

        public static void ArrayMaxMin(double[] a, double noDataValue, out double max, out double min)
        {
            max = double.MinValue;
            min = double.MaxValue;
            for (var i = 0; i < a.Length; i++)
            {
                var cur = a[i];
                // Same noData skip as the float overload, with the same result when noDataValue is
                // NaN.
                if (cur == noDataValue) continue;
                if (cur > max)
                    max = cur;
                if (cur < min)
                    min = cur;
            }
        }

        public static bool StringArraysEqual(string[] a, string[] b)
        {
            // Two nulls count as equal and one null as unequal; elements are compared with
            // string.Equals, which is ordinal and case-sensitive.
            if (a == null && b == null) return true;
            if (a == null | b == null) return false;
            if (a.Length != b.Length) return false;
            for (var i = 0; i < a.Length; i++)
            {
                if (!a[i].Equals(b[i])) return false;
            }
            return true;
        }

        public static bool ArraysEqual<T>(T[] a, T[] b)
            where T : struct, IEquatable<T>
        {
            // Same null rules as StringArraysEqual, for value-type elements compared with Equals.
            if (a == null && b == null) return true;
            if (a == null || b == null) return false;
            if (a.Length != b.Length) return false;
            for (var i = 0; i < a.Length; i++)
            {
                if (!a[i].Equals(b[i])) return false;
            }
            return true;
        }

        public static int BinarySearch<T>(IList<T> collection, T target)
            where T : IComparable<T>
        {
            // Binary search over an ascending collection with inclusive bounds. A hit returns its
            // index; with duplicates, whichever equal element is probed first. A miss returns ~lo,
            // the bitwise complement of the insertion point, which is always negative. Example:
            // {1, 3, 5} searching 4 probes 3, then 5, ends with lo = 2 and returns -3; ~(-3) gives
            // back 2.
            var lo = 0;
            var hi = collection.Count - 1;
            while (lo <= hi)
            {
                var i = GetMedian(lo, hi);
                var comparison = collection[i].CompareTo(target);
                if (comparison == 0)
                    return i;
                if (comparison < 0)
                    lo = i + 1;
                else
                    hi = i - 1;
            }

            return ~lo;
        }

        public static int BinarySearch<T>(IReadOnlyList<T> collection, T target)
            where T : IComparable<T>
        {
            // Same search for IReadOnlyList, including the ~lo result on a miss.
            var lo = 0;
            var hi = collection.Count - 1;
            while (lo <= hi)
            {
                var i = GetMedian(lo, hi);
                var comparison = collection[i].CompareTo(target);
                if (comparison == 0)
                    return i;
                if (comparison < 0)
                    lo = i + 1;
                else
                    hi = i - 1;
            }

            return ~lo;
        }

        public static int BinarySearch<T>(IArray<T> collection, T target)
            where T : IComparable<T>
        {
            // Same search for IArray, which is used only through Count and the indexer.
            var lo = 0;
            var hi = collection.Count - 1;
            while (lo <= hi)
            {
                var i = GetMedian(lo, hi);
                var comparison = collection[i].CompareTo(target);
                if (comparison == 0)
                    return i;
                if (comparison < 0)
                    lo = i + 1;
                else
                    hi = i - 1;
            }

            return ~lo;
        }

        private static int GetMedian(int low, int hi)
        {
            // Midpoint formed without adding low and hi together, so large indices cannot
            // overflow.
            return low + ((hi - low) >> 1);
        }

        #region Generic Math

        private static void ArrayMultiplyAll_P4(float[] arr, float ratio)
        {
            // Scales every element in place; the callback's end index is inclusive.
            Parallel.SmartFor(arr.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    var val = arr[i];
                    arr[i] = val*ratio;
                }
            }, 4000);
        }

        private static void ArrayMultiplyAll_P4(float[] arr, float ratio, float noDataValue)
        {
            // Elements equal to noDataValue keep their value instead of being scaled.
            Parallel.SmartFor(arr.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    var val = arr[i];
                    if (val == noDataValue) continue;
                    arr[i] = val*ratio;
                }
            }, 4000);
        }

        private static void ArrayMultiplyAll_P4(double[] arr, double ratio)
        {
            Parallel.SmartFor(arr.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    arr[i] *= ratio;
                }
            }, 4000);
        }

        private static void ArrayMultiplyAll_P4(double[] arr, double ratio, double noDataValue)
        {
            Parallel.SmartFor(arr.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    var val = arr[i];
                    if (val == noDataValue) continue;
                    arr[i] = val*ratio;
                }
            }, 4000);
        }

        /// <summary>
        /// The public entry points forward to the private parallel versions, with no size
        /// threshold.
        /// </summary>
        public static void ArrayMultiplyAll(float[] arr, float ratio)
        {
            ArrayMultiplyAll_P4(arr, ratio);
        }

        public static void ArrayMultiplyAll(float[] arr, float ratio, float noDataValue)
        {
            ArrayMultiplyAll_P4(arr, ratio, noDataValue);
        }

        public static void ArrayMultiplyAll(double[] arr, double ratio)
        {
            ArrayMultiplyAll_P4(arr, ratio);
        }

        public static void ArrayMultiplyAll(double[] arr, double ratio, double noDataValue)
        {
            ArrayMultiplyAll_P4(arr, ratio, noDataValue);
        }

        public static void ArrayAddAll(float[] arrIn1, float[] arrIn2, ref float[] arrOut)
        {
            // Both inputs must be non-null and equal in length; arrOut is resized to match and its
            // old contents are overwritten, never read.
            if (arrIn1 == null || arrIn2 == null || arrIn1.Length != arrIn2.Length)
                throw new ArgumentException();
            EnsureArraySize(ref arrOut, arrIn1.Length);
            // Local copy because the ref parameter arrOut cannot be captured by the lambda.
            var outRes = arrOut;
            Parallel.SmartFor(arrIn1.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    outRes[i] = arrIn1[i] + arrIn2[i];
                }
            }, 4000);
        }

        public static void ArrayAddAll(double[] arrIn1, double[] arrIn2, ref double[] arrOut)
        {
            // Same validation and resizing as the float overload.
            if (arrIn1 == null || arrIn2 == null || arrIn1.Length != arrIn2.Length)
                throw new ArgumentException();
            EnsureArraySize(ref arrOut, arrIn1.Length);
            var outRes = arrOut;
            Parallel.SmartFor(arrIn1.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    outRes[i] = arrIn1[i] + arrIn2[i];
                }
            }, 4000);
        }

        public static void ArrayAddAll(float[] arrIn1, float[] arrIn2, ref float[] arrOut, float noDataValue)
        {
            if (arrIn1 == null || arrIn2 == null || arrIn1.Length != arrIn2.Length)
                throw new ArgumentException();
            EnsureArraySize(ref arrOut, arrIn1.Length);
            var outRes = arrOut;
            Parallel.SmartFor(arrIn1.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    var v1 = arrIn1[i];
                    var v2 = arrIn2[i];
                    // A noDataValue on either side makes the output slot noDataValue instead of a
                    // sum. Example with noDataValue -9999: 2 + 3 gives 5, while 2 and -9999 give
                    // -9999.
                    if (v1 == noDataValue || v2 == noDataValue)
                        outRes[i] = noDataValue;
                    else
                        outRes[i] = v1 + v2;
                }
            }, 4000);
        }

        public static void ArrayAddAll(double[] arrIn1, double[] arrIn2, ref double[] arrOut, double noDataValue)
        {
            if (arrIn1 == null || arrIn2 == null || arrIn1.Length != arrIn2.Length)
                throw new ArgumentException();
            EnsureArraySize(ref arrOut, arrIn1.Length);
            var outRes = arrOut;
            Parallel.SmartFor(arrIn1.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    var v1 = arrIn1[i];
                    var v2 = arrIn2[i];
                    // Same noData propagation as the float overload.
                    if (v1 == noDataValue || v2 == noDataValue)
                        outRes[i] = noDataValue;
                    else
                        outRes[i] = v1 + v2;
                }
            }, 4000);
        }

        public static void ArrayAddAll(float[] arrIn1, float[] arrIn2, ref float[] arrOut, float? noDataValue)
        {
            // A null noDataValue selects the plain sum; a value selects the overload that
            // propagates it.
            if (noDataValue.HasValue)
                ArrayAddAll(arrIn1, arrIn2, ref arrOut, noDataValue.Value);
            else
                ArrayAddAll(arrIn1, arrIn2, ref arrOut);
        }

        public static void ArrayAddAll(double[] arrIn1, double[] arrIn2, ref double[] arrOut, double? noDataValue)
        {
            // Same dispatch as the float overload.
            if (noDataValue.HasValue)
                ArrayAddAll(arrIn1, arrIn2, ref arrOut, noDataValue.Value);
            else
                ArrayAddAll(arrIn1, arrIn2, ref arrOut);
        }

        public static void ArraySubtractAll(float[] subtractFrom, float[] subtractThis, ref float[] arrOut)
        {
            // Computes subtractFrom[i] - subtractThis[i] into a resized arrOut, with the same
            // validation as ArrayAddAll.
            if (subtractFrom == null || subtractThis == null || subtractFrom.Length != subtractThis.Length)
                throw new ArgumentException();
            EnsureArraySize(ref arrOut, subtractFrom.Length);
            var outRes = arrOut;
            Parallel.SmartFor(subtractFrom.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    outRes[i] = subtractFrom[i] - subtractThis[i];
                }
            }, 4000);
        }

        public static void ArraySubtractAll(double[] subtractFrom, double[] subtractThis, ref double[] arrOut)
        {
            // Same validation and resizing as the float overload.
            if (subtractFrom == null || subtractThis == null || subtractFrom.Length != subtractThis.Length)
                throw new ArgumentException();
            EnsureArraySize(ref arrOut, subtractFrom.Length);
            var outRes = arrOut;
            Parallel.SmartFor(subtractFrom.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    outRes[i] = subtractFrom[i] - subtractThis[i];
                }
            }, 4000);
        }

        public static void ArraySubtractAll(float[] subtractFrom, float[] subtractThis, ref float[] arrOut,
            float noDataValue)
        {
            if (subtractFrom == null || subtractThis == null || subtractFrom.Length != subtractThis.Length)
                throw new ArgumentException();
            EnsureArraySize(ref arrOut, subtractFrom.Length);
            var outRes = arrOut;
            Parallel.SmartFor(subtractFrom.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    var v1 = subtractFrom[i];
                    var v2 = subtractThis[i];
                    // Either operand equal to noDataValue yields noDataValue, as in ArrayAddAll.
                    if (v1 == noDataValue || v2 == noDataValue)
                        outRes[i] = noDataValue;
                    else
                        outRes[i] = subtractFrom[i] - subtractThis[i];
                }
            }, 4000);
        }

        public static void ArraySubtractAll(double[] subtractFrom, double[] subtractThis, ref double[] arrOut,
            double noDataValue)
        {
            if (subtractFrom == null || subtractThis == null || subtractFrom.Length != subtractThis.Length)
                throw new ArgumentException();
            EnsureArraySize(ref arrOut, subtractFrom.Length);
            var outRes = arrOut;
            Parallel.SmartFor(subtractFrom.Length, (int start, int end) =>
            {
                for (var i = start; i <= end; i++)
                {
                    var v1 = subtractFrom[i];
                    var v2 = subtractThis[i];
                    // Same noData propagation as the float overload.
                    if (v1 == noDataValue || v2 == noDataValue)
                        outRes[i] = noDataValue;
                    else
                        outRes[i] = subtractFrom[i] - subtractThis[i];
                }
            }, 4000);
        }

        public static void ArraySubtractAll(float[] subtractFrom, float[] subtractThis, ref float[] arrOut,
            float? noDataValue)
        {
            // Dispatches on whether noDataValue has a value, like the nullable ArrayAddAll.
            if (noDataValue.HasValue)
                ArraySubtractAll(subtractFrom, subtractThis, ref arrOut, noDataValue.Value);
            else
                ArraySubtractAll(subtractFrom, subtractThis, ref arrOut);
        }

        public static void ArraySubtractAll(double[] subtractFrom, double[] subtractThis, ref double[] arrOut,
            double? noDataValue)
        {
            // Same dispatch as the float overload.
            if (noDataValue.HasValue)
                ArraySubtractAll(subtractFrom, subtractThis, ref arrOut, noDataValue.Value);
            else
                ArraySubtractAll(subtractFrom, subtractThis, ref arrOut);
        }

        #endregion
    }
}
