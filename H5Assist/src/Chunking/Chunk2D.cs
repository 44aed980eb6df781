using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Runtime.InteropServices;

namespace H5Assist.Chunking
{
    /// <summary>
    /// Manages the storage of a chunk of data. Needed to trivially determine chunk provenance. Used in the 2D caches.
    /// 
    /// Designed to use either the columns or the rows as the determining factor in data location.
    /// So for columns, GetLine(int index) gets the column.
    ///    for rows, GetLine(int index) gets the row.
    /// 
    /// Assumes row-major .NET / C# ordering -- [row, column], or [idx0, idx1].
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class Chunk2D<T> : Chunk<T> where T : struct 
    {
        readonly int _sizeOfT = Marshal.SizeOf(new T());
        /// <summary>
        /// Each element is one line; the line for dataset index idx is at position idx - _startIdx.
        /// </summary>
        private List<T[]> _data;    // first index is the address within T[] to read to get _startIdx + idx
        private int _startIdx;
        private int _endIdx;
        /// <summary>
        /// Taken from the first line, so the size estimate assumes every line is as long as the
        /// first.
        /// </summary>
        private int _lineLength;    // last line can have a line length that is not uniform; trust this, not Array.Lengths.

        public Chunk2D(List<T[]> chunk, int startIdx) : base() 
        {
            if (chunk == null)
            {
                throw new ArgumentNullException("chunk");
            }

            if (chunk.Count == 0)
            {
                throw new ArgumentException("chunk");
            }

            UpdateLastAccessedDate();

            _data = chunk;
            _startIdx = startIdx;
            // Inclusive end: five lines starting at line 10 cover lines 10 through 14.
            _endIdx = startIdx + chunk.Count - 1;

            _lineLength = chunk[0].Length;
        }

        /// <summary>
        /// The actual size of the data contained in this chunk as stored in RAM. So technically the overhead of the class should be included too, but that's minor.
        /// </summary>
        /// <returns></returns>
        public override int GetChunkSize()
        {
            // Estimated from the first line's length; a shorter last line makes this slightly
            // high.
            return _data.Count * _lineLength * _sizeOfT;
        }

        /// <summary>
        /// Checks if idx is in the chunk.
        /// </summary>
        /// <param name="idx"></param>
        /// <returns></returns>
        public bool ContainsLine(int idx)
        {
            if (idx >= _startIdx && idx <= _endIdx)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Gets column or row idx, depending on the chunk setup.
        /// Throws an exception if column or row does not exist.
        /// </summary>
        /// <param name="idx"></param>
        /// <returns></returns>
        public T[] GetLine(int idx)
        {
            if (idx > _endIdx || idx < _startIdx)
            {
                throw new IndexOutOfRangeException();
            }

            UpdateLastAccessedDate();

            // Offset into the list is the requested line minus the first line held by the chunk.
            T[] chunk = _data[idx - (_startIdx)];

            // Copied out so callers cannot alter the cached line.
            T[] temp = new T[chunk.Length];
            Buffer.BlockCopy(chunk, 0, temp, 0, chunk.Length * _sizeOfT);

            return temp;            

        }

        /// <summary>
        /// Sees if the column or row idx is in the chunk, and returns it if it is (true). If not, returns false.
        /// </summary>
        /// <param name="idx"></param>
        /// <param name="values"></param>
        /// <returns></returns>
        public bool TryGetLine(int idx, ref T[] values)
        {
            if (!ContainsLine(idx))
            {
                return false;
            }

            // Any failure during the copy is reported as a missing line, never thrown.
            try
            {
                values = GetLine(idx);
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }
        /// <summary>
        /// Takes a column- (or row-)oriented chunk of data and parses into a Chunk2D.
        /// Values is assumed to be column-oriented chunk of data with values[row, column] format.
        /// </summary>
        /// <param name="values"></param>
        /// <param name="startIdx"></param>
        /// <returns></returns>
        public static Chunk2D<T> ParseColumns(T[,] values, int startIdx)
        {
            // Get each column from the T[,], store in List<T[]> where each element is a column.
            int lineLength = values.GetLength(0);
            List<T[]> valList = new List<T[]>();
            // Prefills with nulls so each parallel iteration can write its own slot by index.
            for (int col = 0; col < values.GetLength(1); col++) { valList.Add(null); } // Initialize list. List.Add will not work with Parallel.For due to thread alloc issues.
            // Each iteration writes only to slot col, so the iterations never touch the same list
            // slot.
            Parallel.For(0, values.GetLength(1), (col) =>
            {
                T[] temp = new T[lineLength];
                for (int row = 0; row < lineLength; row++)
                {
                    temp[row] = values[row, col];
                }
                valList[col] = temp;    // Column location. Do not use list.Add()!!!
            });

            return new Chunk2D<T>(valList, startIdx);
        }

        public static Chunk2D<T> ParseRows(T[,] values, int startIdx)
        {
            int lineLength = values.GetLength(1);
            List<T[]> valList = new List<T[]>();

            // Rows are copied sequentially, so Add keeps them in row order.
            for (int row = 0; row < values.GetLength(0); row++)
            {
                T[] temp = new T[lineLength];
                for (int col = 0; col < lineLength; col++)
                {
                    temp[col] = values[row, col];
                }
                valList.Add(temp);
            }

            return new Chunk2D<T>(valList, startIdx);
        }
    }
}
