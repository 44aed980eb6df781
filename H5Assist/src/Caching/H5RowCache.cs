using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using H5Assist.Chunking;

namespace H5Assist.Caching
{
    /// <summary>
    /// What CacheCollection needs from every cache: emptying it, and emptying it when its file has changed.
    /// </summary>
    public interface IH5Cache
    {
        void Clear();
        void VerifyFileDate();
    }

    /// <summary>
    /// The row twin of H5ColumnCache: caches whole rows of 2D datasets, loaded a row-chunk at a time.
    /// </summary>
    public class H5RowCache<T> : H5Cache2D<T> where T : struct
    {
        public H5RowCache(H5Reader h5r) : base(h5r)
        {
        }

        public H5RowCache(string filename) : base(filename)
        {
        }

        /// <summary>
        /// Row caches are chunked along dimension 0, the rows.
        /// </summary>
        public override void EnsureDataset(string dset, bool pinned = false)
        {
            lock (Cache)
            {
                if (!Datasets.Contains(dset))
                {
                    if (_openFileOnDemand)
                    {
                        using (H5Reader hr = new H5Reader(_filename))
                        {
                            AddFileInternal(hr, dset, true, pinned);
                        }
                    }
                    else
                    {
                        AddFileInternal(_h5r, dset, true, pinned);
                    }
                }
            }
        }

        /// <summary>
        /// Registers the dataset if needed and keeps its chunks from being evicted.
        /// </summary>
        public void PinDataset(string dataset)
        {
            EnsureDataset(dataset, true);
            lock (_datasetParameters)
            {
                _datasetParameters[GetIndex(dataset)].Pinned = true;
            }
        }

        public T[] EnsureGetRow(string dataset, int readRow)
        {
            EnsureDataset(dataset);

            return Item(GetIndex(dataset), readRow);
        }

        [IndexerName("Row")]
        public T[] this[int dsetIndex, int rowIndex] => Item(dsetIndex, rowIndex);

        public override T[] Item(int dsetIndex, int rowIndex)
        {
            long[] chunkDims = _datasetParameters[dsetIndex].ChunkDimensions;
            long[] dsetDims = _datasetParameters[dsetIndex].Dimensions;

            if (rowIndex >= dsetDims[0] || rowIndex < 0)
            {
                throw new IndexOutOfRangeException("rowIndex");
            }

            int numRows = (int)dsetDims[0];
            int chunkSize = (int)chunkDims[0];
            int chunkIdx = rowIndex / chunkSize;

            lock (CacheChunkLocks[dsetIndex][chunkIdx])
            {
                if (Cache[dsetIndex].TryGetValue(chunkIdx, out Chunk2D<T> chunk))
                {
                    return chunk.GetLine(rowIndex);
                }

                // Chunk is not in cache - load its rows, add it to cache, return what was requested.
                string dset = _datasetParameters[dsetIndex].Name;
                int readRowStartIdx = chunkIdx * chunkSize;
                int readSize = Math.Min(numRows - readRowStartIdx, chunkSize);

                T[,] temp = new T[readSize, (int)dsetDims[1]];
                if (_openFileOnDemand)
                {
                    using (H5Reader hr = new H5Reader(_filename))
                    {
                        hr.ReadRows(dset, readRowStartIdx, readSize, ref temp);
                    }
                }
                else
                {
                    _h5r.ReadRows(dset, readRowStartIdx, readSize, ref temp);
                }

                Chunk2D<T> added = Chunk2D<T>.ParseRows(temp, readRowStartIdx);
                Cache[dsetIndex].TryAdd(chunkIdx, added);

                CleanIfNeeded(dsetIndex);

                return added.GetLine(rowIndex);
            }
        }
    }

    /// <summary>
    /// Cache for jagged data kept in two datasets: a 2D info dataset whose row i holds (start, count, ...) and a
    /// 1D values dataset; an element's values are the count values from start.
    /// </summary>
    public class H5IndexedCache1D<T> : IH5Cache where T : struct
    {
        private readonly H5RowCache<T> _info;
        private readonly H5Cache1D<T> _values;

        public H5IndexedCache1D(string filename)
        {
            _info = new H5RowCache<T>(filename);
            _values = new H5Cache1D<T>(filename);
        }

        public List<string> InfoDatasets => _info.Datasets;

        public List<string> ValuesDatasets => _values.Datasets;

        public void AddDataset(string infoDataset, string valuesDataset)
        {
            _info.EnsureDataset(infoDataset);
            _values.EnsureDataset(valuesDataset);
        }

        public int GetInfoIndex(string infoDataset) => _info.GetIndex(infoDataset);

        public int GetValuesIndex(string valuesDataset) => _values.GetIndex(valuesDataset);

        /// <summary>
        /// Returns the values of element elementIndex and gives its info row (a copy) in info.
        /// </summary>
        public T[] Item(int infoIndex, int valuesIndex, int elementIndex, ref T[] info)
        {
            info = _info.Item(infoIndex, elementIndex);
            int start = Convert.ToInt32(info[0]);
            int count = Convert.ToInt32(info[1]);
            T[] values = new T[count];
            for (int i = 0; i < count; i++)
                values[i] = _values.Item(valuesIndex, start + i);
            return values;
        }

        public void Clear()
        {
            _info.Clear();
            _values.Clear();
        }

        public void VerifyFileDate()
        {
            _info.VerifyFileDate();
            _values.VerifyFileDate();
        }
    }
}
