using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Memory
{
    /// <summary>
    /// Not sure what makes sense as far as sharing - this might not make sense if for different items we 
    /// might want different implementations of ITimedCacheItem
    /// </summary>
    public class SharedCacheManager
    {
        readonly List<CacheManagerBase> _caches = new List<CacheManagerBase>();
        public SharedCacheManager() { }

        public void Add(CacheManagerBase cache)
        {

        }

        public void CheckEvictions()
        {
            // Size and last-access times are gathered under one lock on the cache list, so both
            // passes see the same set of caches.
            lock (_caches)
            {
                var currSize = _caches.Sum(c => c.ActualCacheSize());
                var allElementsLastAccessed = _caches
                    .SelectMany(c => c.GetAllElementsLastAccessed())
                    .ToList();
            }
        }
    }
}
