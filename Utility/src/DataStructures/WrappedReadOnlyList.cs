/*
 * Read-only view over an IList<T> without copying: the indexer, Count and enumeration go straight
 * to the wrapped list, so its later changes are visible here.
 */
using System.Collections.Generic;

namespace Utility.DataStructures
{
    public class WrappedReadOnlyList<T> : IReadOnlyList<T>
    {
        IList<T> _collection;
        public WrappedReadOnlyList(IList<T> collection)
        {
            _collection = collection;
        }
        public T this[int index] => _collection[index];
        public int Count => _collection.Count;

        public IEnumerator<T> GetEnumerator()
        {
            return _collection.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return _collection.GetEnumerator();
        }
    }
}
