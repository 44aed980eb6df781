/*
 * Two-way lookup kept in two dictionaries. Add writes both directions, overwriting any existing
 * entry for t1 in Forward and for t2 in Backward.
 */
using System.Collections.Generic;

namespace Utility.DataStructures
{
    public class Map<T1, T2> // Bidirectional Map
    {
        private readonly Dictionary<T1, T2> _forward = new Dictionary<T1, T2>();
        private readonly Dictionary<T2, T1> _backward = new Dictionary<T2, T1>();

        public IReadOnlyDictionary<T1, T2> Forward => _forward;
        public IReadOnlyDictionary<T2, T1> Backward => _backward;

        public Map() { }

        public void Add(T1 t1, T2 t2)
        {
            _forward[t1] = t2;
            _backward[t2] = t1;
        }
    }
}
