using System.Collections.Generic;
using System.Linq;

namespace Utility.Memory
{
    /// <summary>
    /// Base of the caches that a SharedCacheManager evicts by size and last access.
    /// </summary>
    public abstract class CacheManagerBase : ICacheManager
    {
        public int MaximumCacheSize { get; set; }
        public int CurrentCacheSize => (int)ActualCacheSize();

        /// <summary>
        /// The elements the cache holds now.
        /// </summary>
        protected abstract IEnumerable<ICachedElement> CachedElements { get; }

        public abstract void EvictAll();
        public abstract void EvictNeeded();

        /// <summary>
        /// Sum of the sizes in bytes of the elements held.
        /// </summary>
        public long ActualCacheSize()
        {
            return CachedElements.Sum(e => (long)e.SizeInBytes);
        }

        /// <summary>
        /// Every held element with its last access time.
        /// </summary>
        public IEnumerable<KeyValuePair<long, ICachedElement>> GetAllElementsLastAccessed()
        {
            return CachedElements.Select(e => new KeyValuePair<long, ICachedElement>(e.LastAccessTime, e));
        }
    }
}
