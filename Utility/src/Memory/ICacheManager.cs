using System;

namespace Utility.Memory
{
    /// <summary>
    /// Abstract class for managing how much of a memory resource is in memory via 
    /// an eviction policy.
    /// </summary>
    public interface ICacheManager
    {
        /// <summary>
        /// Maximum amount of memory that could be utilized in bytes.
        /// </summary>
        int MaximumCacheSize { get; set; }
        /// <summary>
        /// Current size of cached elements in bytes.
        /// </summary>
        int CurrentCacheSize { get; }
        /// <summary>
        /// Evict the entire current cache.
        /// </summary>
        void EvictAll();
        /// <summary>
        /// Evict until the CurrentCacheSize is small enough to add another item.
        /// </summary>
        void EvictNeeded();
    }
}
