using System;

namespace H5Assist
{
    public abstract class Chunk<T>
    {
        /// <summary>
        /// Stays zero until the first update, which equals DateTime.MinValue.Ticks, so never-used
        /// chunks compare as oldest.
        /// </summary>
        private long _dateLastAccessed;

        /// <summary>
        ///     Gets the memory size of the current chunk instance
        /// </summary>
        /// <returns>the size in bytes</returns>
        public abstract int GetChunkSize();

        /// <summary>
        ///     Gets the date this chunk was last accessed (append, read, flush, etc.)
        /// </summary>
        /// <returns>The date as ticks, or DateTime.MinValue if never accessed</returns>
        public long GetLastAccessedDate()
        {
            return _dateLastAccessed;
        }

        /// <summary>
        ///     Updates the date this chunk was last accessed to <see cref="DateTime.Now" />
        /// </summary>
        public void UpdateLastAccessedDate()
        {
            // Local clock ticks, so a clock change such as daylight saving can make a later access
            // compare as older.
            _dateLastAccessed = DateTime.Now.Ticks;
        }
    }
}
