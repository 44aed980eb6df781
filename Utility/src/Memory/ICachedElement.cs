namespace Utility.Memory
{
    /// <summary>
    /// An element that can be evicted from memory.
    /// </summary>
    public interface ICachedElement
    {
        /// <summary>
        /// Units of the timestamp are up to the implementation; it is compared to choose what to
        /// evict.
        /// </summary>
        long LastAccessTime { get; }
        int SizeInBytes { get; }
    }
}
