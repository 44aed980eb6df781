/*
 * Adapts several sources to the IArray<T> shape of indexer, Count, First, Last, ToList and
 * enumeration. The sources are a one-dimensional list, a two-dimensional array read as a flat
 * row-major sequence, and two virtual arrays that repeat one value for a length supplied by a
 * delegate. The Wrapped extension methods choose the list or the 2D wrapper. CopyTo moves a span
 * between any two IArray<T> instances at matching indexes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Utility.DataStructures
{
    public static class IArrayExtensions
    {
        public static IArray<T> Wrapped<T>(this IList<T> lst)
        {
            return new ArrayWrapper<T>(lst);
        }

        public static IArray<T> Wrapped<T>(this T[,] arr)
        {
            return new ArrayWrapper2D<T>(arr);
        }

        /// <summary>
        /// Copies positions startIndex through startIndex + count - 1 into the same positions of
        /// the target; for example, startIndex 2 and count 3 copies indexes 2, 3 and 4. Range
        /// checks are left to the two indexers.
        /// </summary>
        public static void CopyTo<T>(this IArray<T> from, IArray<T> to, int startIndex, int count)
        {
            for (int i = startIndex; i < startIndex + count; i++)
                to[i] = from[i];
        }
    }

    /// <summary>
    /// Thin view over an existing list: reads and writes go to that list, so a change on either
    /// side is seen through the other.
    /// </summary>
    public class ArrayWrapper<T> : IArray<T>
    {
        public T this[int index] { get => BackingBuffer[index]; set => BackingBuffer[index] = value; }
        public int Count => BackingBuffer.Count;
        public IList<T> BackingBuffer { get; private set; }

        public ArrayWrapper(IList<T> data)
        {
            BackingBuffer = data;
        }

        public T First()
        {
            // LINQ First and Last throw InvalidOperationException when the list is empty.
            return BackingBuffer.First();
        }

        public T Last()
        {
            return BackingBuffer.Last();
        }

        public List<T> ToList()
        {
            return BackingBuffer.ToList();
        }
        public IEnumerator<T> GetEnumerator()
        {
            return BackingBuffer.GetEnumerator();
        }

        System.Collections.IEnumerator IEnumerable.GetEnumerator()
        {
            return BackingBuffer.GetEnumerator();
        }
    }

    /// <summary>
    /// Presents a T[,] as a flat sequence in row-major order, with rows from dimension 0 and
    /// columns from dimension 1.
    /// </summary>
    public class ArrayWrapper2D<T> : IArray<T>
    {
        /// <summary>
        /// A flat index splits into row index / Width and column index % Width; with Width 3, index
        /// 7 maps to [2, 1].
        /// </summary>
        public T this[int index] { get => BackingBuffer[index / Width, index % Width]; set => BackingBuffer[index / Width, index % Width] = value; }
        public int Count => BackingBuffer.Length;
        public T[,] BackingBuffer { get; private set; }
        public int Height => BackingBuffer.GetLength(0);
        public int Width => BackingBuffer.GetLength(1);

        public ArrayWrapper2D(T[,] data)
        {
            BackingBuffer = data;
        }

        public T First()
        {
            return BackingBuffer[0, 0];
        }

        public T Last()
        {
            // In row-major order the last element is the bottom-right cell.
            return BackingBuffer[Height - 1, Width - 1];
        }

        public List<T> ToList()
        {
            var ct = Count;
            var w = Width;
            var h = Height;
            // Capacity is preset to Count (Height × Width), so the list does not grow while it
            // fills.
            List<T> res = new List<T>(ct);
            for (int y = 0; y < h; y++)
            {
                for (int x = 0; x < w; x++)
                {
                    res.Add(BackingBuffer[y, x]);
                }
            }
            return res;
        }

        public IEnumerator<T> GetEnumerator()
        {
            var w = Width;
            var h = Height;
            for (int y = 0; y < h; y++)
            {
                for (int x = 0; x < w; x++)
                {
                    yield return BackingBuffer[y, x];
                }
            }
        }

        System.Collections.IEnumerator IEnumerable.GetEnumerator()
        {
            // Enumerating a rectangular array directly also varies the last dimension fastest, so
            // this order matches the generic enumerator.
            return BackingBuffer.GetEnumerator();
        }
    }

    /// <summary>
    /// Virtual array where every index yields the same stored value. Writes are discarded, and
    /// Count asks the delegate on each access, so the length can follow another collection.
    /// </summary>
    public class ConstArrayWrapper<T> : IArray<T>
    {
        readonly T _value;
        readonly Func<int> _getCount;

        public T this[int index] { get => _value; set { } }
        public int Count => _getCount();
        public IList<T> BackingBuffer => null;

        public ConstArrayWrapper(T value, Func<int> getCount)
        {
            _value = value;
            _getCount = getCount;
        }

        public T First()
        {
            return _value;
        }

        public T Last()
        {
            return _value;
        }

        public List<T> ToList()
        {
            return Enumerable.Repeat(_value, _getCount()).ToList();
        }

        public IEnumerator<T> GetEnumerator()
        {
            return GetEnumeratorInternal();
        }

        System.Collections.IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumeratorInternal();
        }

        private IEnumerator<T> GetEnumeratorInternal()
        {
            // Count is read once at the start, so a length change during enumeration is not seen.
            int ct = _getCount();
            for (int i = 0; i < ct; i++)
            {
                yield return _value;
            }
        }
    }
    
    /// <summary>
    /// Like the constant wrapper, except the value comes from a delegate, which runs again on each
    /// indexer, First or Last call.
    /// </summary>
    public class FuncArrayWrapper<T> : IArray<T>
    {
        readonly Func<T> _getValue;
        readonly Func<int> _getCount;

        public T this[int index] { get => _getValue(); set { } }
        public int Count => _getCount();
        public IList<T> BackingBuffer => null;

        public FuncArrayWrapper(Func<T> getValue, Func<int> getCount)
        {
            _getValue = getValue;
            _getCount = getCount;
        }

        public T First()
        {
            return _getValue();
        }

        public T Last()
        {
            return _getValue();
        }

        public List<T> ToList()
        {
            return Enumerable.Repeat(_getValue(), _getCount()).ToList();
        }

        public IEnumerator<T> GetEnumerator()
        {
            return GetEnumeratorInternal();
        }

        System.Collections.IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumeratorInternal();
        }

        private IEnumerator<T> GetEnumeratorInternal()
        {
            int ct = _getCount();
            // Enumeration, like ToList, calls the value delegate once and repeats that single
            // result, whereas the indexer calls it on every access.
            var value = _getValue();
            for (int i = 0; i < ct; i++)
            {
                yield return value;
            }
        }
    }
}
