using System;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace H5Assist.Caching
{
    /// <summary>
    /// Holds one cache per file, per cache kind and per element type, and can clear or revalidate
    /// all of them at once.
    /// </summary>
    public class CacheCollection
    {

        /// <summary>
        /// Not read anywhere in this class; each cache uses its own CacheSizePerDataset.
        /// </summary>
        public float TotalCacheSizeMB { get; set; } = 50;    // Default of 50 MB.

        // The Dictionaries are getting a little ridiculous.
        private List<string> _filenames = new List<string>();
        private ConcurrentDictionary<string, Dictionary<Type, object>> _rowCaches = new ConcurrentDictionary<string, Dictionary<Type, object>>(); // Locking and access not needed for concurrent dictionaries.
        private ConcurrentDictionary<string, Dictionary<Type, object>> _columnCaches = new ConcurrentDictionary<string, Dictionary<Type, object>>();
        private ConcurrentDictionary<string, Dictionary<Type, object>> _indexedCaches = new ConcurrentDictionary<string, Dictionary<Type, object>>();
        private ConcurrentDictionary<string, Dictionary<Type, object>> _1DCaches = new ConcurrentDictionary<string, Dictionary<Type, object>>();
        
        /// <summary>
        /// Every cache created by the getters is recorded here so that Clear and VerifyFileDate
        /// reach all of them, whatever the file or kind.
        /// </summary>
        private List<IH5Cache> _cachesToClear = new List<IH5Cache>(); // There are 4 types of caches, and multiple filenames.

        /// <summary>
        /// Returns the file's position in _filenames, adding it on first use; a name is stored only
        /// once.
        /// </summary>
        private int EnsureAddFile(string fn)
        {
            lock (_cachesToClear)
            {
                int fileFn = _filenames.IndexOf(fn);
                if (fileFn == -1)
                {
                    _filenames.Add(fn);
                    fileFn = _filenames.IndexOf(fn);
                    if (fileFn == -1)
                    {
                        throw new Exception("Could not add " + fn);
                    }

                }

                return fileFn;
            }
        }

        #region public

        public H5RowCache<T> GetRowCache<T>(string fn)where T : struct
        {
            // Registers the file name before the cache lookup; the returned position is not used.
            EnsureAddFile(fn);

            // This is verbose because I was having difficulties making the Dictionary<T1,T2> work in the use case. 
            // Once it's done, probably don't need to change.

            // Locks the collection's shared state.
            lock (_cachesToClear)
            {
                Dictionary<Type, object> dict = null;
                // Caches are keyed first by file name, then by element type, so the same file read
                // as different T gets separate caches.
                if (_rowCaches.TryGetValue(fn, out dict))    // File has been previously loaded
                {
                    Type k = typeof(T);
                    Object result = null;
                    // A cache for this file and T already exists; the same instance is returned on
                    // every call.
                    if (dict.TryGetValue(k, out result))    // T-Type matches too! (as chosen by user)
                    {
                        return (H5RowCache<T>)result;
                    }
                    else  // T-type doesn't match; need to add it to the dictionary.
                    {
                        H5RowCache<T> row = new H5RowCache<T>(fn);
                        dict.Add(k, row);
                        _cachesToClear.Add(row);
                        return row;
                    }
                }
                else
                {
                    dict = new Dictionary<Type, object>();

                    Type k = typeof(T);
                    H5RowCache<T> row = new H5RowCache<T>(fn);
                    dict.Add(k, row);
                    _cachesToClear.Add(row);

                    // Adds the per-file dictionary only after the first cache is in it.
                    _rowCaches.TryAdd(fn, dict);

                    return row;
                }
            }
        }

        public H5ColumnCache<T> GetColumnCache<T>(string fn) where T : struct 
        { 
            EnsureAddFile(fn);

            // Same lookup-or-create pattern as GetRowCache, using the column cache dictionary.
            lock (_cachesToClear)
            {
                Dictionary<Type, object> dict = null;
                if (_columnCaches.TryGetValue(fn, out dict))    // File has been previously loaded
                {
                    Type k = typeof(T);
                    Object result = null;
                    if (dict.TryGetValue(k, out result))    // T-Type matches too! (as chosen by user)
                    {
                        return (H5ColumnCache<T>)result;
                    }
                    else  // T-type doesn't match; need to add it to the dictionary.
                    {
                        H5ColumnCache<T> col = new H5ColumnCache<T>(fn);
                        _cachesToClear.Add(col);
                        dict.Add(k, col);
                        return col;
                    }

                }
                else
                {
                    dict = new Dictionary<Type, object>();

                    Type k = typeof(T);
                    H5ColumnCache<T> col = new H5ColumnCache<T>(fn);
                    dict.Add(k, col);
                    _cachesToClear.Add(col);

                    _columnCaches.TryAdd(fn, dict);

                    return col;
                }
            }
        }

        /// <summary>
        /// 1 dimensional caching---used for typical vector reading (potentially slower!)
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="fn"></param>
        /// <returns></returns>
        public H5Cache1D<T> Get1DCache<T>(string fn) where T : struct 
        {
            EnsureAddFile(fn);

            // Same lookup-or-create pattern as GetRowCache, using the 1D cache dictionary.
            lock (_cachesToClear)
            {
                Dictionary<Type, object> dict = null;
                if (_1DCaches.TryGetValue(fn, out dict))    // File has been previously loaded
                {
                    Type k = typeof(T);
                    Object result = null;
                    if (dict.TryGetValue(k, out result))    // T-Type matches too! (as chosen by user)
                    {
                        return (H5Cache1D<T>)result;
                    }
                    else  // T-type doesn't match; need to add it to the dictionary.
                    {
                        H5Cache1D<T> indexed = new H5Cache1D<T>(fn);
                        _cachesToClear.Add(indexed);
                        dict.Add(k, indexed);
                        return indexed;
                    }

                }
                else
                {
                    dict = new Dictionary<Type, object>();

                    Type k = typeof(T);
                    H5Cache1D<T> indexed = new H5Cache1D<T>(fn);
                    _cachesToClear.Add(indexed);
                    dict.Add(k, indexed);
                    _1DCaches.TryAdd(fn, dict);
                    return indexed;
                }
            }
        }

        public H5IndexedCache1D<T> GetIndexedCache<T>(string fn) where T : struct 
        {
            EnsureAddFile(fn);

            // Same lookup-or-create pattern as GetRowCache, using the indexed cache dictionary.
            lock (_cachesToClear)
            {
                Dictionary<Type, object> dict = null;
                if (_indexedCaches.TryGetValue(fn, out dict))    // File has been previously loaded
                {
                    Type k = typeof(T);
                    Object result = null;
                    if (dict.TryGetValue(k, out result))    // T-Type matches too! (as chosen by user)
                    {
                        return (H5IndexedCache1D<T>)result;
                    }
                    else  // T-type doesn't match; need to add it to the dictionary.
                    {
                        H5IndexedCache1D<T> indexed = new H5IndexedCache1D<T>(fn);
                        _cachesToClear.Add(indexed);
                        dict.Add(k, indexed);
                        return indexed;
                    }

                }
                else
                {
                    dict = new Dictionary<Type, object>();

                    Type k = typeof(T);
                    H5IndexedCache1D<T> indexed = new H5IndexedCache1D<T>(fn);
                    _cachesToClear.Add(indexed);
                    dict.Add(k, indexed);
                    _indexedCaches.TryAdd(fn, dict);
                    return indexed;
                }
            }
        }

        /// <summary>
        /// Empties every cache created through this collection; the caches stay registered and can
        /// be reused.
        /// </summary>
        public void Clear()
        {
            lock (_cachesToClear)
            {
                foreach (IH5Cache cache in _cachesToClear)
                {
                    cache.Clear();
                }
            }
        }

        /// <summary>
        /// Each cache clears itself if its file's last write time has changed since it was loaded
        /// or last cleared.
        /// </summary>
        public void VerifyFileDate()
        {
            lock (_cachesToClear)
            {
                foreach (IH5Cache cache in _cachesToClear)
                {
                    cache.VerifyFileDate();
                }
            }
        }

        #endregion
    }
}
