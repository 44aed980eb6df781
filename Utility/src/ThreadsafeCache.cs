/*
 * Declares a concurrent dictionary that maps object keys to weak references.
 */
using System;
using System.Collections.Concurrent;

namespace Utility
{
    public class ThreadsafeCache
    {
        private ConcurrentDictionary<Object, WeakReference> _cache = new ConcurrentDictionary<object, WeakReference>();
    }
}
