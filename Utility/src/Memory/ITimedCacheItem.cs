/*
 * Contract for cache items that expose their last access time and their size as longs.
 */
namespace Utility.Memory
{
    public interface ITimedCacheItem
    {
        long LastAccessedTime { get; }
        long ItemSize { get; }
    }
}
