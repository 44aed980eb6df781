/*
 * A keyed cache that builds missing values with a generator and offers views under transformed
 * keys.
 */
using System;

namespace Utility.Memory
{
    public interface ICacheManager<TKey, TValue>
    {
        TValue GetOrMake(TKey key, Func<TValue> generator);
        ICacheManager<TKeyTransform, TValue> GetView<TKeyTransform>(Func<TKeyTransform, TKey> keyTransformer);
    }
}
