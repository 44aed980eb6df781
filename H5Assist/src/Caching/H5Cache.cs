using System;
using System.Collections.Generic;
using System.Threading;

using System.Linq;
using System.IO;
using H5Assist.Chunking;
using System.Collections.Concurrent;
using System.Runtime.InteropServices;

namespace H5Assist.Caching
{
    public class DatasetParameters
    {
        public string Name;
        /// <summary>
        /// Count of readers in progress; eviction waits until it reaches zero before removing
        /// chunks.
        /// </summary>
        public int ActiveThreadCount;
        /// <summary>
        /// While set, reads in Item spin until it clears.
        /// </summary>
        public bool EvictionActive;
        public long[] Dimensions;
        public long[] ChunkDimensions;
        /// <summary>
        /// Size of one full chunk in bytes, used to turn the MB limit into a chunk count.
        /// </summary>
        public int BytesPerChunk;
        /// <summary>
        /// A pinned dataset is never evicted.
        /// </summary>
        public bool Pinned;
    }

    /// <summary>
    /// This caching scheme caches individual columns based on 
    /// evenly spaced chunk sizes provided by the H5Reader.
    /// 
    /// Individual caches are accessed through dictionaries, indexed by a column index. Columns are lazy loaded.
    /// 
    /// The CacheSizePerDataset is in MB.
    /// 
    /// Both the column and row caches store chunked data. 
    /// The default implementation of H5Assist uses column caches, as this matches the layout
    /// of the expected HDF5 files (first index corresponds to observations; second index
    /// corresponds to samples).
    /// </summary>
    public abstract class H5Cache<T, ChunkType> : IH5Cache where T : struct where ChunkType : Chunk<T>
    {
        // General storage parameters
        public float CacheSizePerDataset { get; set; } = 25;
        /// <summary>
        /// Byte size of one element, used to size chunks.
        /// </summary>
        protected readonly int SizeOfT = Marshal.SizeOf(new T());
        /// <summary>
        /// Share of cached chunks removed on each eviction: with 40 chunks cached, 20 are removed.
        /// </summary>
        public const float CACHE_EVICTION_FRAC = 0.5f;  // Percentage of chunks evicted each time.
	    protected string _filename;
        protected bool _openFileOnDemand;
        protected DateTime _filedate;
        protected H5Reader _h5r;

        protected List<DatasetParameters> _datasetParameters;
        /// <summary>
        /// Outer list is indexed by dataset position, matching _datasetParameters; the inner key is
        /// the chunk index.
        /// </summary>
        protected List<ConcurrentDictionary<int, ChunkType>> Cache;     // The first rank of indexing is solely relied on the dataset required. The second rank of indexing is per the chunking type. 
        /// <summary>
        /// One lock object per chunk index, so different chunks can load in parallel but one chunk
        /// loads only once.
        /// </summary>
        protected List<List<object>> CacheChunkLocks;    // Locks are per-dataset/per-chunk.

        // We will need dataset "dimensions" and "chunk dimensions", which are the same lengths,
        // "dimensions electively "useless" because we need to know its length and bounds,
        // and chunk dimension similar since we need to know what it indexes along, AND it's length,
        // which is used for knowing where to break up the data when it is read in.

        protected abstract int GetNumDimensionsExpected();
        protected abstract int ComputeBytesPerChunk(long[] chunkDims);
        public abstract void EnsureDataset(string dset, bool pinned = false);

        /// <summary>
        /// Registers a dataset with the cache (no-op when it is already registered).
        /// </summary>
        public void AddDataset(string dset, bool pinned)
        {
            EnsureDataset(dset, pinned);
        }

        /// <summary>
        /// Cache object constructor. 
        /// </summary>
        /// <param name="h5r">An already open reader of the H5 file.</param>
        protected H5Cache(H5Reader h5r)
        {
            _h5r = h5r;
            _filename = h5r.Filename;
            // Records the write time so VerifyFileDate can detect later changes to the file.
            _filedate = File.GetLastWriteTime(_filename);
            _openFileOnDemand = false;

            _datasetParameters = new List<DatasetParameters>();
            Cache = new List<ConcurrentDictionary<int, ChunkType>>();
            CacheChunkLocks = new List<List<object>>();
        }

        protected H5Cache(string filename)
        {
            _filename = filename;
            _filedate = File.GetLastWriteTime(_filename);
            _openFileOnDemand = true;   // Opens H5 File only when a portion of data is read. 
                                        // This fixes a permissions issue with Octave, though it slows the data read in down a bit (per Octave). Racing writing not allowed.
                                        // Messaging over HDF.PInvoke indicates the file cannot be overwritten while being read.
            
            _datasetParameters = new List<DatasetParameters>();
            Cache = new List<ConcurrentDictionary<int, ChunkType>>();
            CacheChunkLocks = new List<List<object>>();
        }

        /// <summary>
        /// Maximum number of chunks kept for a dataset; pinned datasets have no limit.
        /// </summary>
        protected int GetNumChunksAllowed(int dsetIndex)
        {
            if (_datasetParameters[dsetIndex].Pinned)
            {
                return int.MaxValue;
            }
            // Determine cache size and read placement location.
            // This will only work if we expect chunks to be structured the same.
            // bytes * MB / bytes = MB.
            return Math.Max(1, Convert.ToInt32(Math.Ceiling(CacheSizePerDataset * 1024 * 1024 / _datasetParameters[dsetIndex].BytesPerChunk)));

        }

        protected void AddFileInternal(H5Reader hr, string dset, bool chunkedByRows, bool pinned = false)
        {
            if (!hr.ExistsAsDataset(dset))
            {
                throw new ArgumentException(dset + " does not exist in " + Path.GetFileName(hr.Filename));
            }

            DatasetParameters param = new DatasetParameters();
            param.Name = dset;
            param.ChunkDimensions = hr.GetChunkSize(dset);
            param.Dimensions = hr.GetDatasetDimensions(dset);

            if (!ValidateDatasetDimensions(param))
            {
                throw new Exception("Dataset " + dset + " had incorrect dimensions.");
            }

            param.BytesPerChunk = ComputeBytesPerChunk(param.ChunkDimensions);
            param.Pinned = pinned;

            // Cache and CacheChunkLocks get their entries right after, so all three lists share
            // the same dataset index.
            lock (_datasetParameters)
            {
                _datasetParameters.Add(param);
            }

            Cache.Add(new ConcurrentDictionary<int, ChunkType>());
            CacheChunkLocks.Add(new List<object>());

            // Lock count is the number of chunks along the chunked dimension, rounded up: 1050
            // rows in chunks of 100 gives 11 locks.
            if (chunkedByRows)
            {
                // Create a lock object for each chunk index.
                for (int i = 0; i < Math.Ceiling((double)param.Dimensions[0] / (double)param.ChunkDimensions[0]); i++)  
                {
                    CacheChunkLocks[CacheChunkLocks.Count - 1].Add(new object());
                }
            }
            else 
            {
                // Create a lock object for each chunk index.
                for (int i = 0; i < Math.Ceiling((double)param.Dimensions[1] / (double)param.ChunkDimensions[1]); i++)
                {
                    CacheChunkLocks[CacheChunkLocks.Count - 1].Add(new object());
                }
            }
        }

        /////////////////////////
        ///   INTERNAL FUNCTIONS 
        /////////////////////////

        /// <summary>
        /// Not thread-safe - used as a sub-routine while adding a dataset.
        /// </summary>
        /// <param name="param"></param>
        protected bool ValidateDatasetDimensions(DatasetParameters param)
        {
            // More validation can be added here if desired...
            if (param.Dimensions.Length != GetNumDimensionsExpected())
            {
                return false;
            }
            // If no chunk dimensions were set, that means it was the whole dataset (for whatver reason?) - set the chunk dim to the dataset.
            if (param.ChunkDimensions == null ||
                param.ChunkDimensions.Length != GetNumDimensionsExpected() ||
                param.ChunkDimensions.Any(v => v == 0)) 
            {
                // A missing, mismatched or zero chunk size is treated as one chunk covering the
                // whole dataset.
                param.ChunkDimensions = param.Dimensions;
            }
            return true;
        }

        /// <summary>
        /// Linear search by name; the position returned indexes Cache, CacheChunkLocks and
        /// _datasetParameters.
        /// </summary>
        public virtual int GetIndex(string dataset)
        {
            for (int i = 0; i < _datasetParameters.Count; i++)
            {
                if (_datasetParameters[i].Name == dataset)
                {
                    return i;
                }
            }

            // Cannot find.
            throw new ArgumentException("Dataset " + dataset + " was not found.");
        }

        /// <summary>
        /// Removes a quantity of elements from the cache object based on the CACHE_EVICTION_FRAC.
        /// </summary>
        /// <param name="dsetIndex"></param>
        protected void CleanIfNeeded(int dsetIndex)
        {
            // Count is taken before the lock is tried; the removal below is based on this earlier
            // count.
            int count = Cache[dsetIndex].Count;
            int chunksAllowed = GetNumChunksAllowed(dsetIndex);

            bool gotLock = false;

            try
            {
                // TryEnter, not lock: if another thread is already cleaning, this call skips
                // cleaning rather than waiting.
                gotLock = Monitor.TryEnter(Cache[dsetIndex]);
                if (gotLock && count > chunksAllowed)
                {
                    // We need to remove the elements if we have more than chunksAllowed.
                    // We will remove as many as the value of CACHE_EVICTION_FRAC.
                    if (count <= chunksAllowed)
                    {
                        return;     // Can't remove any because we aren't at the bound yet.
                    }

                    // Let's get the first n elements (the oldest by LastAccessedDate) and dump them out.
                    // Alternatively, we get active thread count to know once we're safe to dump.

                    // Let threads with active requests finish their requests.
                    // Prevent pending threads from succeeding in lock requests.
                    _datasetParameters[dsetIndex].EvictionActive = true;

                    // Clears EvictionActive and returns without evicting while readers are
                    // active.
                    if (_datasetParameters[dsetIndex].ActiveThreadCount != 0)
                    {
                        _datasetParameters[dsetIndex].EvictionActive = false;
                        return;
                    }

                    // We are safe to clear the cache now since all threads are no longer active, so 
                    // we don't have to monitor none of them are trying to grab data.

                    // We will dump out a certain fraction.
                    int numToDump = Convert.ToInt32(count * CACHE_EVICTION_FRAC);
                    // Removes at least one chunk and never more than are cached.
                    numToDump = Math.Min(count, Math.Max(1, numToDump));

                    // Oldest chunks by last access time are removed first.
                    int[] chunks = Cache[dsetIndex].ToArray()
                        .OrderBy(s => s.Value.GetLastAccessedDate())
                        .Take(numToDump)
                        .Select(kvp => kvp.Key).ToArray();

                    // Dump them!
                    foreach (int chunk in chunks)
                    {
                        // Takes the chunk's own lock so a thread loading or reading that chunk is
                        // not interrupted.
                        lock (CacheChunkLocks[dsetIndex][chunk])
                        {
                            ChunkType removeMe;
                            Cache[dsetIndex].TryRemove(chunk, out removeMe);
                        }
                    }

                    _datasetParameters[dsetIndex].EvictionActive = false;

                }
            }
            finally
            {
                if (gotLock) Monitor.Exit(Cache[dsetIndex]);
            }
        }

        public void VerifyFileDate()
        {
            DateTime updated = File.GetLastWriteTime(_filename);
            // Any difference in write time, earlier or later, clears the cache.
            if (updated != _filedate)
            {
                Clear();
                _filedate = updated;
            }
        }

        /// <summary>
        /// Removes all datasets as well as data; each dataset must be registered again by
        /// EnsureDataset before its next read.
        /// </summary>
        public void Clear()
        {
            Cache.Clear();
            CacheChunkLocks.Clear();
            lock (_datasetParameters)
            {
                _datasetParameters.Clear();
            }
            _filedate = File.GetLastWriteTime(_filename);
        }
        public string Filename
        {
            get { return _filename; }
        }

        public List<string> Datasets 
        {
            get { 
                // Returns a copy, so callers can iterate without holding the lock.
                lock (_datasetParameters)
                {
                    return _datasetParameters.Select(param => param.Name).ToList();
                }
            } 
        }

        public List<long[]> DatasetChunkDimensions
        {
            get
            {
                lock (_datasetParameters)
                {
                    return _datasetParameters.Select(param => param.ChunkDimensions).ToList();
                }
            }
        }

        public List<long[]> DatasetDimensions
        {
            get
            {
                lock (_datasetParameters)
                {
                    return _datasetParameters.Select(param => param.Dimensions).ToList();
                }
            }
        }


    }

    public class H5Cache1D<T> : H5Cache<T, Chunk1D<T>> where T : struct
    {
        public H5Cache1D(H5Reader h5r) : base(h5r)
        {

        }

        public H5Cache1D(string filename) : base(filename)
        {

        }


        protected override int GetNumDimensionsExpected() { return 1; }

        protected override int ComputeBytesPerChunk(long[] chunkDims)
        {
            // One-dimensional chunk: element count times element size.
            return (int)chunkDims[0] * SizeOfT;
        }

        public int GetLineIndex(int dsetIndex, int itemIndex)
        {
            long[] chunkDims = _datasetParameters[dsetIndex].ChunkDimensions;
            return ChunkIndex(chunkDims, itemIndex);
        }
        /// <summary>
        /// Chunk number holding an item: with chunks of 100, item 250 is in chunk 2.
        /// </summary>
        private int ChunkIndex(long[] chunkDims, int itemIdx)
        {
            int a = (int)Math.Floor((double)itemIdx / (double)chunkDims[0]);
            // Negative items from -1 down to minus the chunk size give -1 and are mapped to chunk
            // 0.
            if (a == -1)
            {
                a = 0;
            }
            return a;
        }
        /// <summary>
        /// Checks only the upper bound; negative indices are not rejected here.
        /// </summary>
        private bool IsOOB(long[] dsetDims, int itemIdx)
        {
            if (itemIdx >= dsetDims[0])
            {
                return true;
            }
            return false;
        }
        public T[] EnsureGetDataset(string dataset)
        {
            EnsureDataset(dataset);
            int cacheIdx = GetIndex(dataset);

            // Setup
            int numValues = Convert.ToInt32(_datasetParameters[cacheIdx].Dimensions[0]);
            // First and last chunk numbers spanning the whole dataset.
            int startLineIdx = GetLineIndex(cacheIdx, 0);
            int endLineIdx = GetLineIndex(cacheIdx, numValues - 1);

            // Get
            List<int> startItemIdxByChunk = new List<int>();
            List<T[]> linesToUse = new List<T[]>();
            for (int line = startLineIdx; line <= endLineIdx; line++)
            {
                int tmpStartIdx = 0;
                // Loads or fetches each chunk in order, recording where it starts in the dataset.
                T[] added = GetLineContaining(cacheIdx, line, ref tmpStartIdx);
                startItemIdxByChunk.Add(tmpStartIdx);
                linesToUse.Add(added);
            }

            T[] tempOut = new T[numValues];
            int sizeOfT = Marshal.SizeOf(new T());

            // Merge data in linesToUse into one contiguous array.
            if (startLineIdx == endLineIdx) // Only one line is needed.
            {
                T[] line = linesToUse[0];
                int startItemIdx = startItemIdxByChunk[0];

                // A single chunk holds the whole dataset.
                Buffer.BlockCopy(line, startItemIdx * sizeOfT, tempOut, 0, numValues * sizeOfT);
            }
            else
            {
                // First bit of data.
                T[] firstLine = linesToUse[0];
                int startItemIdx = startItemIdxByChunk[0];

                int outOff = startItemIdx;
                // The first chunk starts at item 0, so it is copied whole.
                int lineLen = firstLine.Length - outOff;
                int outDstOffset = 0;
                int cnt = lineLen * sizeOfT;

                Buffer.BlockCopy(firstLine, outOff * sizeOfT, tempOut, outDstOffset, cnt);  // First bit of data.
                outDstOffset += cnt;

                // Internal lines.
                for (int l = startLineIdx + 1; l <= endLineIdx - 1; l++)
                {
                    T[] template = linesToUse[l - startLineIdx];
                    cnt = template.Length * sizeOfT;
                    Buffer.BlockCopy(template, 0, tempOut, outDstOffset, cnt);
                    outDstOffset += cnt;
                }

                // Last bit of data is some arbitrary amount.
                T[] lastLine = linesToUse.Last();
                startItemIdx = startItemIdxByChunk.Last();

                // The last chunk supplies the remainder: 250 items in chunks of 100 leaves 50 from
                // the last chunk, which starts at item 200.
                cnt = (numValues - startItemIdx) * sizeOfT;
                Buffer.BlockCopy(lastLine, 0, tempOut, outDstOffset, cnt);

            }

            return tempOut;
        }


        public T Item(int dsetIndex, int itemIndex)
        {
            long[] chunkDims = _datasetParameters[dsetIndex].ChunkDimensions;
            long[] dsetDims = _datasetParameters[dsetIndex].Dimensions;

            if (IsOOB(dsetDims, itemIndex))
            {
                throw new IndexOutOfRangeException("start index");
            }

            int numValues = Convert.ToInt32(dsetDims[0]);
            int chunkIdx = ChunkIndex(chunkDims, itemIndex);
            int chunkSize = Convert.ToInt32(chunkDims[0]);

            // Test: Let's make everything wait when we are doing an eviction operation.
            WaitUntilEvictionInactive(dsetIndex);

            // Holding the chunk's lock keeps another thread from loading or evicting this chunk
            // during the read.
            lock (CacheChunkLocks[dsetIndex][chunkIdx])
            {
                Chunk1D<T> chunk = null;

                if (Cache[dsetIndex].TryGetValue(chunkIdx, out chunk))
                {
                    lock (Cache[dsetIndex])
                    {
                        // The active count is decreased before returning; the count is changed
                        // under the same lock used to increase it.
                        _datasetParameters[dsetIndex].ActiveThreadCount--;
                    }

                    return chunk.GetItem(itemIndex);
                }
                else    // Chunk is not in cache - load it, add it to cache, return what was requested.
                {
                    // Determine cache size and read placement location.
                    string dset = _datasetParameters[dsetIndex].Name;
                    int readStartIdx = chunkIdx * chunkSize;
                    // The last chunk may be shorter: 250 items in chunks of 100 gives 50 items for
                    // chunk 2.
                    int readSize = Convert.ToInt32(Math.Min(numValues - readStartIdx, chunkSize));

                    T[] temp = new T[readSize];
                    if (_openFileOnDemand)
                    {
                        using (H5Reader hr = new H5Reader(_filename))
                        {
                            hr.ReadElements(dset, readStartIdx, readSize, ref temp);
                        }
                    }
                    else
                    {
                        _h5r.ReadElements(dset, readStartIdx, readSize, ref temp);
                    }

                    Chunk1D<T> added = new Chunk1D<T>(temp, readStartIdx);
                    // Added before cleaning so the new chunk counts toward the limit; being the
                    // newest, it is the last to be evicted.
                    Cache[dsetIndex].TryAdd(chunkIdx, added);

                    // We are done with this, so active thread count is decreased.
                    lock (Cache[dsetIndex])
                    {
                        _datasetParameters[dsetIndex].ActiveThreadCount--;
                    }

                    // Yay, cleaning! Clean function checks if it needs to clean.  
                    CleanIfNeeded(dsetIndex);

                    // Reads from the new chunk object, which stays valid even if eviction just
                    // removed it from the cache.
                    return added.GetItem(itemIndex);
                }
            }
        }

        private void WaitUntilEvictionInactive(int datasetIndex)
        {
            // Preventing all reads until we are finished evicting, and we saw the need before we waited to lock.
            while(_datasetParameters[datasetIndex].EvictionActive)
            {
                // Wait...
                Thread.Sleep(1);
            }

            // If we made it here, we've waited, and will read. So we will increment this counter.
            lock (Cache[datasetIndex])
            {
                _datasetParameters[datasetIndex].ActiveThreadCount++;
            }
        }

        /// <summary>
        /// Added for H5Adapter since it takes advantage of chunking, but still needs to access Octave, which when it does so, only can access whole vectors of data.
        /// The startItemIdx is the column/line's start index in the overall 2D array (small as it's internal...)
        /// </summary>
        /// <param name="dsetIndex">index of dataset</param>
        /// <param name="chunkIdx">index of chunk</param>
        /// <param name="startItemIdx">start index of this line/column in the overall 2D grid---adder</param>
        /// <returns></returns>
        public T[] GetLineContaining(int dsetIndex, int chunkIdx, ref int startItemIdx)
        {
            // Get things of interest --- setup portion
            long[] chunkDims = _datasetParameters[dsetIndex].ChunkDimensions;
            int numValues = Convert.ToInt32(_datasetParameters[dsetIndex].Dimensions[0]);
            int chunkSize = Convert.ToInt32(chunkDims[0]);
            // Start position in the dataset of the requested chunk, returned to the caller.
            startItemIdx = chunkIdx * chunkSize;

            // Stops multiple threads from loading the same data.
            lock (CacheChunkLocks[dsetIndex][chunkIdx])
            {
                Chunk1D<T> chunk = null;

                if (Cache[dsetIndex].TryGetValue(chunkIdx, out chunk))
                {
                    // Cached chunks return a copy of their data.
                    return chunk.GetLine();
                }
                else    // Chunk is not in cache - load it, add it to cache, return what was requested.
                {
                    // Determine cache size and read placement location.
                    string dset = _datasetParameters[dsetIndex].Name;
                    int readSize = Convert.ToInt32(Math.Min(numValues - startItemIdx, chunkSize));

                    T[] temp = new T[readSize];

                    if (_openFileOnDemand)
                    {
                        using (H5Reader hr = new H5Reader(_filename))
                        {
                            hr.ReadElements(dset, startItemIdx, readSize, ref temp);
                        }
                    }
                    else
                    {
                        _h5r.ReadElements(dset, startItemIdx, readSize, ref temp);
                    }

                    Chunk1D<T> added = new Chunk1D<T>(temp, startItemIdx);
                    Cache[dsetIndex].TryAdd(chunkIdx, added);

                    CleanIfNeeded(dsetIndex);

                    // Returns the array now held by the cache, not a copy.
                    return temp;
                }
            }
        }

        public override void EnsureDataset(string dset, bool pinned = false)
        {
            // Serializes registration so two threads cannot add the same dataset twice.
            lock (Cache)
            {
                if (!Datasets.Contains(dset))
                {
                    if (_openFileOnDemand)
                    {
                        using (H5Reader hr = new H5Reader(_filename))
                        {
                            // 1D caches are chunked along dimension 0.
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

    }

    public abstract class H5Cache2D<T> : H5Cache<T, Chunk2D<T>> where T : struct
    {
        public abstract T[] Item(int dsetIndex, int itemIndex);
        public H5Cache2D(H5Reader h5r) : base(h5r) 
        { 
        }

        public H5Cache2D(string filename) : base(filename)
        { 
        }
        protected override int ComputeBytesPerChunk(long[] chunkDims)
        {
            // Two-dimensional chunk: rows times columns times element size.
            return (int)(chunkDims[0] * chunkDims[1]) * SizeOfT;
        }

        protected override int GetNumDimensionsExpected()
        {
            return 2;
        }
    }

    public class H5ColumnCache<T> : H5Cache2D<T> where T : struct 
    {

        public H5ColumnCache(H5Reader h5r) : base(h5r)
        {

        }

        public H5ColumnCache(string filename) : base(filename)
        {

        }

        /// <summary>
        /// Column caches are chunked along dimension 1, the columns.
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
                            AddFileInternal(hr, dset, false, pinned);
                        }
                    }
                    else
                    {
                        AddFileInternal(_h5r, dset, false, pinned);
                    }
                }
            }
        }

        public T[] EnsureGetColumn(string dataset, int readCol)
        {
            EnsureDataset(dataset);

            return Item(GetIndex(dataset), readCol);
        }

        public override T[] Item(int dsetIndex, int columnIndex)
        {
            // We don't need to know the cached access id index.

            // Get things of interest --- setup portion
            long[] chunkDims = _datasetParameters[dsetIndex].ChunkDimensions;

            // Transpose dimension based on chunking scheme.
            long[] dsetDims = _datasetParameters[dsetIndex].Dimensions;

            // Check bounds
            if (IsOOB(dsetDims, columnIndex))
            {
                throw new IndexOutOfRangeException("columnIndex");
            }

            // Each column holds every row of the dataset.
            int numValues = (int)dsetDims[0];   // number of observations
            int fieldMax = (int)dsetDims[1];    // field sample max index

            int chunkSize = (int)chunkDims[1];
            int chunkIdx = ChunkIndex(chunkDims, columnIndex);

            lock (CacheChunkLocks[dsetIndex][chunkIdx])
            {

                if (Cache[dsetIndex].TryGetValue(chunkIdx, out Chunk2D<T> chunk))
                {
                    return chunk.GetLine(columnIndex);
                }
                else    // Chunk is not in cache - load it, add it to cache, return what was requested.
                {
                    // Determine cache size and read placement location.
                    string dset = _datasetParameters[dsetIndex].Name;
                    int readColStartIdx = chunkIdx * chunkSize;
                    // Last column chunk may be narrower: 25 columns in chunks of 10 gives 5
                    // columns for chunk 2.
                    int readSize = Convert.ToInt32(Math.Min(fieldMax - readColStartIdx, chunkSize));

                    // direct copy
                    T[,] temp = new T[numValues, readSize];
                    if (_openFileOnDemand)
                    {
                        using (H5Reader hr = new H5Reader(_filename))
                        {
                            hr.ReadColumns(dset, readColStartIdx, readSize, ref temp);
                        }
                    }
                    else
                    {
                        _h5r.ReadColumns(dset, readColStartIdx, readSize, ref temp);
                    }

                    Chunk2D<T> added = Chunk2D<T>.ParseColumns(temp, readColStartIdx);
                    Cache[dsetIndex].TryAdd(chunkIdx, added);

                    // Cleaning runs after adding, so the new chunk is counted; it is the newest,
                    // so eviction removes it last.
                    CleanIfNeeded(dsetIndex);

                    return added.GetLine(columnIndex);
                }
            }
        }

        private int ChunkIndex(long[] chunkDims, int colIdx)
        {
            // Chunk number along the columns: with chunks of 10 columns, column 23 is in chunk 2.
            return (int)Math.Floor(colIdx / (double)chunkDims[1]);
        }
        private bool IsOOB(long[] dsetDims, int colIdx)
        {
            return (colIdx >= dsetDims[1] || colIdx < 0);
        }
    }
}
