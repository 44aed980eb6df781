/*
 * Maps each key computed by the supplied function to a single item, with a set of all distinct
 * items alongside.
 */
using System;
using System.Collections.Generic;

namespace Utility.Hashing
{
    public class UniqueIndex<TItem, TIndex>
    {
        public HashSet<TItem> AllItems;
        public Dictionary<TIndex, TItem> IndexedItems;
        readonly Func<TItem, TIndex> _getIndexedProperty;


        public UniqueIndex(Func<TItem, TIndex> getProperty)
        {
            _getIndexedProperty = getProperty;
            AllItems = new HashSet<TItem>();
            IndexedItems = new Dictionary<TIndex, TItem>();
        }


        public UniqueIndex(Func<TItem, TIndex> getProperty, IEqualityComparer<TItem> equalityComparer)
        {
            _getIndexedProperty = getProperty;
            AllItems = new HashSet<TItem>(equalityComparer);
            IndexedItems = new Dictionary<TIndex, TItem>();
        }


        public UniqueIndex(Func<TItem, TIndex> getProperty, HashSet<TItem> itemCollection)
        {
            _getIndexedProperty = getProperty;
            AllItems = itemCollection;
            IndexedItems = new Dictionary<TIndex, TItem>();
        }

        /// <summary>
        /// A later item with the same key replaces the mapping, but the earlier item stays in
        /// AllItems. An item equal to one already stored is mapped as the stored instance.
        /// </summary>
        public void Add(TItem item)
        {
            TIndex indexedProperty = _getIndexedProperty(item);

            if (!AllItems.TryGetValue(item, out TItem existingItem))
            {
                AllItems.Add(item);
                existingItem = item;
            }

            IndexedItems[indexedProperty] = existingItem;
        }

        /// <summary>
        /// Returns default(TItem) for an unknown key, which is null for reference types and cannot
        /// be told apart from a stored default value.
        /// </summary>
        public TItem GetItemOrDefault(TIndex propValue)
        {
            if (IndexedItems.TryGetValue(propValue, out var items))
            {
                return items;
            }
            return default(TItem);
        }
    }
}
