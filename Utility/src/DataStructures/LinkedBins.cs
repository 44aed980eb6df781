using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices.ComTypes;
using Utility.Extensions;

namespace Utility.DataStructures
{
    /// <summary>
    /// List kept in fixed-size bins, where each bin records its item count and the list index of
    /// its first item.
    /// </summary>
    public class LinkedBins<T> : IList<T>
    {
        public const int DefaultBinSize = 100;
        public readonly int BinSize = DefaultBinSize;

        readonly List<T[]> _bins;
        readonly List<int> _startIndexes;
        readonly List<int> _counts;

        int _count;

        public int Count { get => _count; }
        public bool IsReadOnly { get => false; }
        public T this[int index]
        {
            get
            {
                var binIndex = FindBinIndex(index, out int binSubindex);
                return _bins[binIndex][binSubindex];
            }
            set
            {
                throw new NotImplementedException();
            }
        }

        public LinkedBins()
        {
            _startIndexes = new List<int>();
            _counts = new List<int>();
            _bins = new List<T[]>();

            AddNextBin();
        }

        /// <summary>
        /// Modifies _bins and _startIndexes
        /// </summary>
        private void AddNextBin()
        {
            T[] newBin = new T[BinSize];
            _bins.Add(newBin);
            _counts.Add(0);
            _startIndexes.Add(_count);
        }

        private void InsertBinBefore(int binIdx)
        {
            T[] newBin = new T[BinSize];
            _bins.Insert(binIdx, newBin);
            _counts.Insert(binIdx, 0);
            var precedingStartIndex = _startIndexes[binIdx];
            _startIndexes.Insert(binIdx, precedingStartIndex);
        }

        /// <summary>
        /// Finds the bin holding a list index with a binary search over start indexes. A miss gives
        /// the complement of the insertion point, and subtracting one gives the bin whose start
        /// comes before the index. With starts [0, 100] and index 150, the result is bin 1, offset
        /// 50.
        /// </summary>
        public int FindBinIndex(int pointIndex, out int indexWithinBin)
        {
            int binIndex = _startIndexes.BinarySearch(pointIndex);

            if (binIndex < 0)
            {
                // Convert negative insertion index to true index
                binIndex = ~binIndex - 1;
            }

            indexWithinBin = pointIndex - _startIndexes[binIndex];
            return binIndex;
        }

        /// <summary>
        /// Adds the shift to the start index of every bin after binIndex.
        /// </summary>
        private void IncrementAllStartIndexesAfter(int binIndex, int amount)
        {
            for (int i = binIndex + 1; i < _bins.Count; i++)
                _startIndexes[i] = _startIndexes[i] + amount;
        }
        
        public void Add(T item)
        {
            var lastBinIdx = _bins.Count;
            var lastBinCt = _counts[lastBinIdx - 1];
            // When the last bin is full, a new bin is opened and the item goes into its slot 0.
            if (lastBinCt == BinSize)
            {
                AddNextBin();
                _bins[lastBinIdx][0] = item;
                _counts[lastBinIdx] = 1;
            }
            else
            {
                _bins[lastBinIdx - 1][lastBinCt] = item;
                _counts[lastBinIdx - 1]++;
            }
            _count++;
        }

        public void Clear()
        {
            _bins.Clear();
            _startIndexes.Clear();
            _counts.Clear();
            _count = 0;

            AddNextBin();
        }

        public void CopyTo(T[] array, int arrayIndex)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Maintains the insertion order as seen when enumerating.
        /// e.g. a.Insert(0) ; a.Insert(1) ; a.Insert(2) means that a.ElementAt(0) ==> 2, a.ElementAt(1) ==> 1, a.ElementAt(2) ==> 0
        /// </summary>
        /// <param name="pointIndex"></param>
        /// <param name="item"></param>
        public void Insert(int pointIndex, T item)
        {
            if (pointIndex > _count || pointIndex < 0)
                throw new ArgumentOutOfRangeException(nameof(pointIndex));
            // An insert at the end is an append.
            if (pointIndex == _count) {
                Add(item);
                return;
            }

            // Rest of algorithm depends on pointIndex != _count (requires _bins.Count >= 0)

            var binIndex = FindBinIndex(pointIndex, out var binSubIndex);

            // Shift and Insert at very start of one of the bins
            // ===================================
            if (binSubIndex == 0)
            {
                // 1. Add bin
                InsertBinBefore(binIndex);

                // 2. Set first item
                _bins[binIndex][0] = item;
                _counts[binIndex] = 1;

                // 3. Increment all subsequent start indexes
                IncrementAllStartIndexesAfter(binIndex, 1);
            }
            // Shift, insert in end of the current bin.
            // ===================================
            else
            {
                var currCt = _counts[binIndex];
                // 1.a. Check if currBin is full
                if (currCt == BinSize)
                {
                    // 2.1. If currBin is full, open a new bin right after it
                    {
                        if (binIndex == _bins.Count - 1)
                            AddNextBin();
                        else
                            InsertBinBefore(binIndex + 1);

                        // 3.1. Copy all elements in currBin [pointIndex, BinSize) to nextBin[0, BinSize)
                        var currBin = _bins[binIndex];
                        var nextBin = _bins[binIndex + 1];
                        // The tail from binSubIndex onward moves to the new bin. The item goes at
                        // binSubIndex, so this bin holds binSubIndex + 1 items.
                        for (int i = binSubIndex; i < BinSize; i++)
                        {
                            nextBin[i - binSubIndex] = currBin[i];
                        }

                        // 4.1. Set currBin[binSubIndex] to item
                        currBin[binSubIndex] = item;

                        // 5.1. Update the counts of both bins and set nextStartIndex to the split point
                        _counts[binIndex] = binSubIndex + 1;
                        _counts[binIndex + 1] = BinSize - binSubIndex;
                        _startIndexes[binIndex + 1] = _startIndexes[binIndex] + binSubIndex + 1;
                        IncrementAllStartIndexesAfter(binIndex + 1, 1);
                    }
                }
                // 1.b. currBin has space
                else
                {
                    // 2.b Shift elements from pointIndex to BinEnd to right by 1.
                    var currBin = _bins[binIndex];
                    // Items shift right from the end of the bin, so none is overwritten before it
                    // is moved.
                    for (int i = currCt - 1; i >= binSubIndex; i--)
                    {
                        currBin[i + 1] = currBin[i];
                    }
                    // 3.b. Put item in gap
                    currBin[binSubIndex] = item;
                    // 4.b. Increment binCount
                    _counts[binIndex]++;

                    // 5.b. Increment all Start Indexes after currIdx + 1, because we have shifted them to the right!
                    IncrementAllStartIndexesAfter(binIndex, 1);
                }
            }

            _count++;
        }

        public void RemoveAt(int index)
        {

        }

        public bool Contains(T item)
        {
            throw new NotImplementedException();
        }

        public IEnumerator<T> GetEnumerator()
        {
            throw new NotImplementedException();
        }

        public int IndexOf(T item)
        {
            throw new NotImplementedException();
        }

        public bool Remove(T item)
        {
            throw new NotImplementedException();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            throw new NotImplementedException();
        }
    }
}
