using System;
using System.Runtime.InteropServices;

namespace H5Assist.Chunking
{
    /// <summary>
    /// Manages the storage of a chunk of data. Needed to trivially determine chunk provenance. Used in the 1D caches.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class Chunk1D<T> : Chunk<T> where T : struct 
    {
        /// <summary>
        /// Byte size of one element, used to turn element counts into byte counts for
        /// Buffer.BlockCopy and the cache size estimate.
        /// </summary>
        readonly int _sizeOfT = Marshal.SizeOf(new T());
        private T[] _data;
        public int StartIndex;
        public int EndIndex;

        public Chunk1D(T[] chunk, int startIdx) : base() 
        {
            if (chunk == null)
            {
                throw new ArgumentNullException("chunk");
            }

            if (chunk.Length == 0)
            {
                throw new ArgumentException("chunk");
            }

            // A new chunk counts as just accessed, so it is not the first evicted.
            UpdateLastAccessedDate();

            _data = chunk;
            StartIndex = startIdx;
            // Inclusive bounds: a chunk of 100 items starting at 200 covers 200 through 299.
            EndIndex = startIdx + chunk.Length - 1;

        }

        /// <summary>
        /// Actual size of data stored in memory by this object.
        /// </summary>
        /// <returns></returns>
        public override int GetChunkSize()
        {
            return _data.Length * _sizeOfT;
        }

        public bool ContainsItem(int idx)
        {
            if (idx >= StartIndex && idx <= EndIndex)
            {
                return true;
            }

            return false;
        }

        public T[] GetLine() 
        {
            UpdateLastAccessedDate();

            // Returns a copy so callers cannot modify the cached data.
            T[] temp = new T[_data.Length];
            Buffer.BlockCopy(_data, 0, temp, 0, _data.Length * _sizeOfT);

            return temp;
            
        }

        public T GetItem(int idx) 
        {
            if (idx > EndIndex || idx < StartIndex)
            {
                throw new IndexOutOfRangeException();
            }

            // Translates a dataset-wide index into an offset within this chunk.
            return _data[idx - StartIndex];

        }
    }
}
