/*
 * Read-only list whose items come on demand from a getter indexed by position, for a count fixed
 * at construction. With caching on, each index is computed on first read and stored in two
 * parallel arrays, so the getter runs at most once per index. Without caching, the getter runs on
 * every read. All mutating IList members throw.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace Utility.DataStructures
{
    public partial class JITList<T> : IList<T>
    {
        private readonly Func<int, T> _getter;
        private readonly bool _shouldCache;
        /// <summary>
        /// Marks which cache slots hold a fetched value, since default(T) in _cachedItems can't
        /// tell "not fetched yet" from a fetched default.
        /// </summary>
        private readonly bool[] _alreadyAcquired;
        private readonly T[] _cachedItems;

        public T this[int index]
        {
            get
            {
                if (_shouldCache)
                {
                    // With caching on, an index outside 0..Count-1 throws IndexOutOfRangeException
                    // here from the flag array.
                    if (_alreadyAcquired[index])
                        return _cachedItems[index];
                    else
                    {
                        var newValue = _getter(index);
                        _cachedItems[index] = newValue; // index is already checked above in if statement
                        _alreadyAcquired[index] = true; // index is already checked above in if statement
                        return newValue;
                    }
                }
                else
                {
                    return _getter(index);
                }
            }
            set =>  throw new NotImplementedException();
        }
        public int Count { get; }
        public bool IsReadOnly => true;

        /// <param name="shouldCache">Whether to cache the returned results.</param>
        public JITList(int count, bool shouldCache, Func<int, T> getter)
        {
            _getter = getter;
            Count = count;
            _shouldCache = shouldCache;
            // The cache arrays are allocated only when caching, so they stay null otherwise and
            // the indexer must test _shouldCache first.
            if (_shouldCache)
            {
                _alreadyAcquired = new bool[count];
                _cachedItems = new T[count];
            }
        }

        public void Add(T item) => throw new NotImplementedException();
        public void Clear() => throw new NotImplementedException();
        public void CopyTo(T[] array, int arrayIndex)
        {
            for (int i = 0; i < Count; i++)
            {
                // Goes through the indexer, so copying also fills the cache for every index.
                array[arrayIndex + i] = this[i];
            }            
        }
        public void Insert(int index, T item) => throw new NotImplementedException();
        public bool Remove(T item) => throw new NotImplementedException();
        public void RemoveAt(int index) => throw new NotImplementedException();
        public IEnumerator<T> GetEnumerator()
        {
            for (int i = 0; i < Count; i++)
            {
                yield return this[i];
            }
        }
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
