/*
 * Wraps a struct array for caching, stamping LastAccessedTime with DateTime.Now ticks on every
 * read or write through Item. It records the byte size of the array passed to the constructor.
 */
using System;
using System.Runtime.InteropServices;

namespace Utility.Memory
{
    /// <summary>
    /// The idea is to have the same cache item type across all 
    /// caches, but enforce generic constraints
    /// </summary>
    public class LRUCachePrimitiveItemArray<T> : ITimedCacheItem where T : struct
    {

        T[] _item;

        public long LastAccessedTime { get; private set; }
        public long ItemSize { get; private set; }

        /// <summary>
        /// Every read through Item counts as an access, including those made inside Equals, the
        /// operators and the implicit conversion.
        /// </summary>
        public T[] Item
        {
            get
            {
                LastAccessedTime = DateTime.Now.Ticks;
                return _item;
            }
            set
            {
                LastAccessedTime = DateTime.Now.Ticks;
                _item = value;
            }
        }

        public LRUCachePrimitiveItemArray(T[] item)
        {
            _item = item;
            LastAccessedTime = DateTime.Now.Ticks;
            // Uses the marshaled size, which can differ from the managed size; bool, for example,
            // marshals as 4 bytes. An int[256] gives 4 * 256 = 1024. The size is computed only
            // here, so assigning Item later leaves ItemSize unchanged.
            ItemSize = Marshal.SizeOf(typeof(T)) * item.Length;
        }

        public static implicit operator T[] (LRUCachePrimitiveItemArray<T> cacheItem)
        {
            return cacheItem.Item;
        }

        public static implicit operator LRUCachePrimitiveItemArray<T> (T[] item)
        {
            return new LRUCachePrimitiveItemArray<T>(item);
        }

        /// <summary>
        /// Array Equals is reference equality, so two wrappers are equal only when they hold the
        /// same array instance, not when the contents match.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is LRUCachePrimitiveItemArray<T>)
            {
                obj = ((LRUCachePrimitiveItemArray<T>)obj).Item;
            }
            return Item.Equals(obj);
        }

        /// <summary>
        /// Compares a wrapper with a raw array by reference. A null wrapper or a null Item equals
        /// only a null array.
        /// </summary>
        public static bool operator ==(LRUCachePrimitiveItemArray<T> lhs, T[] rhs)
        {
            if ((object)lhs == null || lhs.Item == null)
            {
                if (rhs == null)
                {
                    return true;
                }
                return false;
            }
            return lhs.Item.Equals(rhs);
        }

        public static bool operator !=(LRUCachePrimitiveItemArray<T> lhs, T[] rhs)
        {
            if ((object)lhs == null || lhs.Item == null)
            {
                if (rhs == null)
                {
                    return false;
                }
                return true;
            }
            return !lhs.Item.Equals(rhs);
        }

        public override int GetHashCode()
        {
            return _item == null ? 0 : _item.GetHashCode();
        }
    }
}
