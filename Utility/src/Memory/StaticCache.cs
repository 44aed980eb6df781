using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Utility.Memory
{
    /// <summary>
    /// Caches static method calls and their results - useful for functions with many parameters
    /// If your method has optional parameters then you can hit cache misses rendering this boring
    /// 
    /// Sample usage:
    /// public class Foo { public static void Bar(string p1, string p2, string p3) { 
    /// StaticCache.TryGet(typeof(Foo), ()=>new Res(p1, p2, p3) ); // this will cache the Res object
    /// 
    /// or if you wanted auto-cache index:
    /// 
    /// public class Foo { public static void Bar(string p1, string p2, string p3, [CallerMemberName]cachekey=null) { 
    /// StaticCache.TryGet(typeof(Foo), ()=>new Res(p1, p2, p3), cachekey ); // this will cache the Res object using the method name as the key
    /// 
    /// </summary>
    public static class StaticCache
    {
        /// <summary>
        /// Outer key is the caller-chosen object, inner key the member name or explicit key.
        /// Entries are never removed.
        /// </summary>
        static ConcurrentDictionary<object, ConcurrentDictionary<string, object>> Cache = 
            new ConcurrentDictionary<object, ConcurrentDictionary<string, object>>();

        public static object TryGet(object keyObj, Func<object> generator, [CallerMemberName] string key = "")
        {
            if (!Cache.TryGetValue(keyObj, out var cacheDictionary))
            {
                // Double-checked under a lock on keyObj, so only one inner dictionary is created
                // for a given key object.
                lock (keyObj)
                {
                    if (!Cache.TryGetValue(keyObj, out cacheDictionary))
                    {
                        cacheDictionary = new ConcurrentDictionary<string, object>();
                        if (!Cache.TryAdd(keyObj, cacheDictionary))
                        {
                            throw new Exception("Pretty sure this should never fail. Race condition?");
                        }
                    }
                }
            }

            // A cached null counts as a hit, so the generator never runs twice for the same key.
            if (cacheDictionary.TryGetValue(key, out var result))
            {
                return result;
            }
            lock (cacheDictionary)
            {
                if (cacheDictionary.TryGetValue(key, out result))
                {
                    return result;
                }
                // Generated under the inner lock, at most once per key. The key defaults to the
                // calling member's name, so one member called with different arguments gets this
                // first result unless it passes its own key.
                result = generator();
                cacheDictionary.TryAdd(key, result);
                return result;
            }
        }
    }
}
