/*
 * Recycles objects of T: Acquire pops an idle handle or wraps a newly generated object, and
 * disposing the handle pushes it back. All stack access and the outstanding counter are guarded by
 * locking the stack, so the pool can be shared across threads.
 */
using System;
using System.Collections.Generic;

namespace Utility.Memory
{
    public sealed class Pool<T>
    {
        int _numOutstandingElements = 0;

        readonly Stack<PoolHandle<T>> _availableElements;
        readonly Func<T> _generator;

        public Pool(Func<T> generator)
        {
            _generator = generator;
            _availableElements = new Stack<PoolHandle<T>>();
        }

        /// <summary>
        /// Works LIFO, so the most recently returned object is handed out first. The generator runs
        /// inside the lock.
        /// </summary>
        public PoolHandle<T> Acquire()
        {
            PoolHandle<T> available = null;
            lock (_availableElements)
            {
                if (_availableElements.Count > 0)
                {
                    available = _availableElements.Pop();
                }
                else
                {
                    available = new PoolHandle<T>(this, _generator());
                }
                _numOutstandingElements++;
            }
            return available;
        }

        /// <summary>
        /// Returns are not deduplicated, so each handle must be disposed once per Acquire or it can
        /// be handed to two callers.
        /// </summary>
        public void Return(PoolHandle<T> handle)
        {
            lock (_availableElements)
            {
                _availableElements.Push(handle);
                _numOutstandingElements--;
            }
        }

        /// <summary>
        /// Drops idle handles only; handles still held by callers go back on the stack later as
        /// usual. The counter is reduced by the number of idle handles dropped.
        /// </summary>
        public void ClearAll()
        {
            lock (_availableElements)
            {
                _numOutstandingElements -= _availableElements.Count;
                _availableElements.Clear();
            }
        }

        /// <summary>
        /// Runs cleanup on each idle object under the lock before dropping it.
        /// </summary>
        public void ClearAll(Action<T> cleanup)
        {
            lock (_availableElements)
            {
                foreach (var spp in _availableElements)
                {
                    cleanup(spp.Data);
                }
                _numOutstandingElements -= _availableElements.Count;
                _availableElements.Clear();
            }
        }

        public void ExecuteOnAvailableElements(Action<T> action)
        {
            lock (_availableElements)
                foreach (var pph in _availableElements)
                    action(pph.Data);
        }
    }

    public class PoolHandle<T> : IDisposable
    {
        readonly Pool<T> _manager;
        readonly T _data;

        public T Data => _data;

        /// <summary>
        /// Throws ArgumentException for a null manager, since Dispose needs it.
        /// </summary>
        public PoolHandle(Pool<T> manager, T data)
        {
            if (manager == null)
            {
                throw new ArgumentException("manager");
            }
            _manager = manager;
            _data = data;
        }

        public void Dispose()
        {
            _manager.Return(this);
        }

        ~PoolHandle()
        {
        }
    }
}
