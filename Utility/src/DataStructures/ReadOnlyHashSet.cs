/*
 * A HashSet<T> whose contents are set by its constructors. The mutating methods listed here are
 * hidden with new and throw InvalidOperationException instead of changing the set. Lookups and the
 * other read members are inherited unchanged from HashSet<T>.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.DataStructures
{
    public class ReadOnlyHashSet<T> : HashSet<T>
    {
        public ReadOnlyHashSet() { }
        public ReadOnlyHashSet(IEnumerable<T> collection) : base(collection) { }
        public ReadOnlyHashSet(IEnumerable<T> collection, IEqualityComparer<T> comparer) : base(collection, comparer) {  }
        public ReadOnlyHashSet(IEqualityComparer<T> comparer) : base(comparer) { }
        public ReadOnlyHashSet(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }

        /// <summary>
        /// Because these members hide rather than override, they take effect when the call is made
        /// through a ReadOnlyHashSet&lt;T&gt; reference.
        /// </summary>
        public new bool Add(T item) => throw new InvalidOperationException($"Can't add items to {nameof(ReadOnlyHashSet<T>)}.");
        public new bool Remove(T item) => throw new InvalidOperationException($"Can't remove items from {nameof(ReadOnlyHashSet<T>)}.");
        public new void UnionWith(IEnumerable<T> other) => throw new InvalidOperationException($"Can't modify this {nameof(ReadOnlyHashSet<T>)}");
        public new void IntersectWith(IEnumerable<T> other) => throw new InvalidOperationException($"Can't modify this {nameof(ReadOnlyHashSet<T>)}");
        public new void ExceptWith(IEnumerable<T> other) => throw new InvalidOperationException($"Can't modify this {nameof(ReadOnlyHashSet<T>)}");
        public new void SymmetricExceptWith(IEnumerable<T> other) => throw new InvalidOperationException($"Can't modify this {nameof(ReadOnlyHashSet<T>)}");
    }
}
