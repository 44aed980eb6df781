/*
 * Groups items under a key computed by the supplied function, keeping a set of all distinct items
 * beside a dictionary from key to list.
 */
using System;
using System.Collections.Generic;

namespace Utility.Hashing
{
    public class Index<TItem, TIndex>
    {
        public HashSet<TItem> AllItems;
        public Dictionary<TIndex, List<TItem>> IndexedItems;
        readonly Func<TItem, TIndex> _getIndexedProperty;


        public Index(Func<TItem, TIndex> getProperty)
        {
            _getIndexedProperty = getProperty;
            AllItems = new HashSet<TItem>();
            IndexedItems = new Dictionary<TIndex, List<TItem>>();
        }


        public Index(Func<TItem, TIndex> getProperty, IEqualityComparer<TItem> equalityComparer)
        {
            _getIndexedProperty = getProperty;
            AllItems = new HashSet<TItem>(equalityComparer);
            IndexedItems = new Dictionary<TIndex, List<TItem>>();
        }


        /// <summary>
        /// Shares the given set as AllItems. Items already in it are not indexed, and later Adds
        /// treat them as existing.
        /// </summary>
        public Index(Func<TItem, TIndex> getProperty, HashSet<TItem> itemCollection)
        {
            _getIndexedProperty = getProperty;
            AllItems = itemCollection;
            IndexedItems = new Dictionary<TIndex, List<TItem>>();
        }

        /// <summary>
        /// Looks for an equal item already in AllItems and appends that stored instance rather than
        /// the new one. Returns true only when the item was new to AllItems, but the list append
        /// happens either way. So adding the same item twice leaves two entries under its key and
        /// returns true, then false.
        /// </summary>
        public bool Add(TItem item)
        {
            bool added = false;
            TIndex indexedProperty = _getIndexedProperty(item);

            if (!AllItems.TryGetValue(item, out TItem existingItem))
            {
                AllItems.Add(item);
                added = true;
                existingItem = item;
            }

            if (IndexedItems.TryGetValue(indexedProperty, out var itemsAtIndex))
            {
                itemsAtIndex.Add(existingItem);
            }
            else
            {
                itemsAtIndex = new List<TItem>();
                itemsAtIndex.Add(existingItem);
                IndexedItems[indexedProperty] = itemsAtIndex;
            }
            return added;
        }

        /// <summary>
        /// Returns the live list for the key, or a fresh empty list that is not stored in
        /// IndexedItems.
        /// </summary>
        public List<TItem> GetItems(TIndex propValue)
        {
            if (IndexedItems.TryGetValue(propValue, out var items))
            {
                return items;
            }
            return new List<TItem>();
        }
    }
}
