using System;

namespace Utility
{
    /// <summary>
    /// Thread-safe auto allocating data structure.
    /// 
    /// Locks memory access in creation
    /// </summary>
    public class LazyThreadsafe<T>
        where T:class
    {
        private T _item;
        private readonly Func<T> _creator;

        /// <summary>
        /// Allocate a thread-synchroneous reference through a delegate if the reference does not exist
        ///  Makes threadsafe(attempt) inline allocation easier
        /// </summary>
        /// <param name="inst">reference to check/assign</param>
        /// <param name="lockItem">item to lock while allocating</param>
        /// <param name="alloc">delegate to allocate the item</param>
        /// <returns></returns>
        public static T AllocateOnce(ref T inst, object lockItem, Func<T> alloc)
        {
            // The outer check skips the lock once inst is set. The inner check covers a thread
            // that allocated while this one waited. alloc runs once only if every caller passes
            // the same lockItem.
            if (inst == null)
            {
                lock (lockItem)
                {
                    if (inst == null)
                    {
                        inst = alloc();
                    }
                }
            }
            return inst;
        }

        /// <summary>
        /// Allocate a thread-synchroneous array item through a delegate if the item does not exist
        ///  Makes threadsafe(attempt) inline allocation easier
        /// </summary>
        /// <param name="coll">collection to check for allocation</param>
        /// <param name="idx">index to check for allocation</param>
        /// <param name="lockItem">item to lock while allocating</param>
        /// <param name="alloc">delegate to allocate the item</param>
        /// <returns></returns>
        public static T AllocateOnce(T[] coll, int idx, object lockItem, Func<T> alloc)
        {
            // The slot is read into a local, so the value returned is the one that was tested even
            // if the slot changes afterwards.
            T item = coll[idx];
            if (item == null)
            {
                lock (lockItem)
                {
                    // Re-read under the lock, because another thread may have filled the slot
                    // while this one waited.
                    item = coll[idx];
                    if (item == null)
                    {
                        item = alloc();
                        coll[idx] = item;
                    }
                }
            }
            return item;
        }

        private readonly Object _lock = new Object();

        /// <summary>
        /// The creator runs on the first Acquire, not here. If it throws, _item stays null and the
        /// next Acquire tries again.
        /// </summary>
        public LazyThreadsafe(Func<T> creator)
        {
            _creator = creator;
        }

        /// <summary>
        /// Return the item if it is already allocated, else null
        /// </summary>
        /// <returns></returns>
        public T Touch()
        {
            // Never allocates. Returns null before the first Acquire and after Evict.
            return _item;
        }

        /// <summary>
        /// Return the item, allocating it if necessary. Thread-safe
        /// </summary>
        /// <returns></returns>
        public T Acquire()
        {
            //try to return the allocated item, don't lock if it is already allocated
            var item = _item;
            // Working from a local copy of _item means a concurrent Evict cannot turn the value
            // that was checked into a returned null.
            if (item != null)
                return item;

            //lock and double check to allocate
            lock (_lock)
            {
                item = _item;
                if (item != null)
                    return item;

                item = _creator();
                _item = item;
                return item;
            }
        }

        /// <summary>
        /// Set the member to null. Thread safety is not guaranteed
        /// </summary>
        public void Evict()
        {
            // The next Acquire calls the creator again and returns a new instance. Holders of the
            // old instance keep it.
            _item = null;
        }
    }
}
