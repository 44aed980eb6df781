/*
 * Holds child context entries in an ordered list under a named context from ContextBase and
 * exposes them through the standard list interfaces. Each list call goes straight to the
 * underlying List, so ordering, duplicates and null entries behave exactly as List allows. The
 * flatten flag is set at construction and can be changed later through its setter.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Utility.ContextActions
{
    /// <summary>
    /// Group of context entries that also acts as a list; FlattenHierarchy is only stored here.
    /// </summary>
    public class ContextCollection : ContextBase, IContextCollection, IList<IContextBase>
    {
        public bool FlattenHierarchy { get; set; }
        public List<IContextBase> ContextElements { get; private set; }

        /// <summary>
        /// Every member forwards to ContextElements through the interface, so the list is never
        /// replaced.
        /// </summary>
        public int Count => ((ICollection<IContextBase>)ContextElements).Count;
        /// <summary>
        /// The wrapped List always reports false here, so adding and removing are allowed.
        /// </summary>
        public bool IsReadOnly => ((ICollection<IContextBase>)ContextElements).IsReadOnly;
        /// <summary>
        /// An index outside 0 to Count - 1 throws ArgumentOutOfRangeException; setting replaces an
        /// entry without changing Count.
        /// </summary>
        public IContextBase this[int index] { get => ((IList<IContextBase>)ContextElements)[index]; set => ((IList<IContextBase>)ContextElements)[index] = value; }

        public ContextCollection(string name, bool enabled, bool flatten) : base(name, enabled)
        {
            ContextElements = new List<IContextBase>();
            FlattenHierarchy = flatten;
        }

        public int IndexOf(IContextBase item)
        {
            return ((IList<IContextBase>)ContextElements).IndexOf(item);
        }

        /// <summary>
        /// An index equal to Count appends the item; a larger index throws.
        /// </summary>
        public void Insert(int index, IContextBase item)
        {
            ((IList<IContextBase>)ContextElements).Insert(index, item);
        }

        public void RemoveAt(int index)
        {
            ((IList<IContextBase>)ContextElements).RemoveAt(index);
        }

        public void Add(IContextBase item)
        {
            ((ICollection<IContextBase>)ContextElements).Add(item);
        }

        public void Clear()
        {
            ((ICollection<IContextBase>)ContextElements).Clear();
        }

        public bool Contains(IContextBase item)
        {
            return ((ICollection<IContextBase>)ContextElements).Contains(item);
        }

        public void CopyTo(IContextBase[] array, int arrayIndex)
        {
            ((ICollection<IContextBase>)ContextElements).CopyTo(array, arrayIndex);
        }

        /// <summary>
        /// Only the first entry that compares equal is removed; false is returned when none
        /// matches.
        /// </summary>
        public bool Remove(IContextBase item)
        {
            return ((ICollection<IContextBase>)ContextElements).Remove(item);
        }

        public IEnumerator<IContextBase> GetEnumerator()
        {
            return ((IEnumerable<IContextBase>)ContextElements).GetEnumerator();
        }

        /// <summary>
        /// Changing the collection during enumeration makes the next step of the list enumerator
        /// throw InvalidOperationException.
        /// </summary>
        IEnumerator IEnumerable.GetEnumerator()
        {
            return ((IEnumerable<IContextBase>)ContextElements).GetEnumerator();
        }
    }
}
