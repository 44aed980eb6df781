using System.Collections.Generic;

namespace Utility.DataStructures
{
    public partial class JITList<T>
    {
        /// <summary>
        /// Searches by reading each item through the indexer, so items are made (and cached) up to the match.
        /// </summary>
        public int IndexOf(T item)
        {
            var comparer = EqualityComparer<T>.Default;
            for (int i = 0; i < Count; i++)
            {
                if (comparer.Equals(this[i], item))
                    return i;
            }
            return -1;
        }

        public bool Contains(T item) => IndexOf(item) >= 0;
    }
}
