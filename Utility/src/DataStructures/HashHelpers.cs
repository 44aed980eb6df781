/*
 * Builds a HashSet<T> from a list. Fewer than 1024 elements are added one by one; larger lists are
 * split into chunks across threads, each thread filling its own set, and those sets are merged at
 * the end. Duplicates collapse as in any HashSet, so each distinct element appears once.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Utility.DataStructures
{
    public static class HashHelpers
    {
        public static HashSet<T> ComputeHashSet<T>(IList<T> elements)
        {
            if (elements == null)
                throw new ArgumentNullException(nameof(elements));

            var count = elements.Count;
            if (count == 0)
                return new HashSet<T>();

            if (count < 1024)
            {
                HashSet<T> res1 = new HashSet<T>();
                for (int x = 0; x < elements.Count; x++)
                    res1.Add(elements[x]);

                return res1;
            }
            
            // Perform in parallel
            var localValues = new System.Threading.ThreadLocal<HashSet<T>>(() => new HashSet<T>(), true);
            // The chunk callback treats end as inclusive. Each thread writes only to its own
            // ThreadLocal set, so no set is shared while filling.
            Parallel.SmartFor(count, (start, end) => {
                HashSet<T> lvs = localValues.Value;
                for (int x = start; x <= end; x++)
                    lvs.Add(elements[x]);
            }, 256);

            // Passing true for trackAllValues lets Values return every per-thread set for this
            // single-threaded merge.
            HashSet<T> result = new HashSet<T>();
            foreach(var value in localValues.Values)
            foreach (T elem in value)
                result.Add(elem);

            return result;
        }
    }
}
