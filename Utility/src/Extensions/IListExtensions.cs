/*
 * Provides small helpers for lists, dictionaries, hash sets and sequences: null-or-empty checks,
 * reversed copies and appends, predicate searches, trimming, filtering and removal by predicate.
 * Most loop by index over IList or IReadOnlyList, while SelectIf and Execute walk any IEnumerable,
 * SelectIf lazily. The Filter methods return the kept elements together with a map from each old
 * index to its new one.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Utility.DataStructures;

namespace Utility.Extensions
{
	static public class IListExtensions
	{

		public static bool IsNullOrEmpty<T>(this IList<T> l)
		{
			return l == null || l.Count == 0;
		}

		public static void ThrowIfNullOrEmpty<T>(this IList<T> l, string name)
		{
			if (l == null)
			{
				throw new ArgumentNullException(name);
			}

			if (l.Count == 0)
			{
				throw new ArgumentException(name + " is empty.");
			}
		}

		public static void AddRangeReverse<T>(this List<T> l, IList<T> newItems)
		{
			// Grows the capacity once up front so the appends that follow do not reallocate
			// repeatedly.
			if (l.Capacity < l.Count + newItems.Count)
			{
				l.Capacity = l.Count + newItems.Count;
			}

			for (int i = newItems.Count - 1; i >= 0; --i)
			{
				l.Add(newItems[i]);
			}
		}

		public static List<T> CloneReversed<T>(this List<T> l)
		{
			List<T> clone = new List<T>(l.Count);
			for (int i = l.Count - 1; i >= 0; --i)
			{
				clone.Add(l[i]);
			}
			return clone;
		}

		public static int IndexOf<T>(this IList<T> list, Func<T, bool> predicate)
		{
			for (int i = 0; i < list.Count; ++i)
			{
				if (predicate(list[i])) { return i; }
			}
			return -1;
		}

		public static int IndexOf<T>(this IReadOnlyList<T> list, Func<T, bool> predicate)
		{
			for (int i = 0; i < list.Count; ++i)
			{
				if (predicate(list[i])) { return i; }
			}
			return -1;
		}

		/// <summary>
		/// List&lt;T&gt; implements both IList&lt;T&gt; and IReadOnlyList&lt;T&gt;, so without this
		/// overload a call on a List would be ambiguous; this one routes to the read-only version.
		/// </summary>
		public static int IndexOf<T>(this List<T> list, Func<T, bool> predicate)
		{
			return IndexOf((IReadOnlyList<T>)list, predicate);
		}

		public static T[] ElementsAt<T>(this IList<T> list, IList<int> indexes)
		{
			T[] vals = new T[indexes.Count];
			for (int i = 0; i < indexes.Count; ++i)
			{
				vals[i] = list[indexes[i]];
			}
			return vals;
		}

		public static void Fill<T>(this T[] array, T item) where T : unmanaged
		{
			Math.ArraySetAll(array, item);
		}

		public static IEnumerable<T> Expand<T>(this IEnumerable<IEnumerable<T>> lst)
		{
			return lst.SelectMany(a => a);
		}

		/// <summary>
		/// Removes every element from startIdx to the end; a startIdx equal to Count removes
		/// nothing.
		/// </summary>
		public static void RemoveRange<T>(this List<T> list, int startIdx)
		{
			list.RemoveRange(startIdx, list.Count - startIdx);
		}

		public static IReadOnlyList<T> AsReadOnly<T>(this IList<T> list)
		{
			return new WrappedReadOnlyList<T>(list);
		}

		public static void Execute<T>(this IEnumerable<T> collection, Action<T> execute)
		{
			foreach (T element in collection)
			{
				execute(element);
			}
		}

		public static void AddRange<T>(this ObservableCollection<T> obj, IEnumerable<T> elements)
		{
			foreach (T element in elements)
			{
				obj.Add(element);
			}
		}

		public static IEnumerable<K> SelectIf<T, K>(this IEnumerable<T> obj, Func<T, K> selector, Func<K, bool> conditional)
		{
			foreach (T element in obj)
			{
				K mapped = selector(element);
				if (conditional(mapped))
				{
					yield return mapped;
				}
			}
		}

		public static IEnumerable<K> SelectIfNotNull<T, K>(this IEnumerable<T> obj, Func<T, K> selector)
		{
			// Keeps mapped values that are not null; for a value-type K every value passes.
			return obj.SelectIf(selector, (K k) => { return k != null; });
		}

		/// <summary>
		/// Finds the first and last elements that shouldKeep accepts. Example: [0,5,0,7,0] with x
		/// &gt; 0 gives firstKeptIndex 1 and keepCount 3; rejected elements between the two ends
		/// are still counted.
		/// </summary>
		public static void TrimIndexOf<T>(this IList<T> lst, Predicate<T> shouldKeep, out int firstKeptIndex, out int keepCount)
		{

			firstKeptIndex = -1;

			for (int i = 0; i < lst.Count; ++i)
			{
				if (shouldKeep(lst[i]))
				{
					firstKeptIndex = i;
					break;
				}
			}

			if (firstKeptIndex == -1)
			{
				keepCount = 0;
				return;
			}

			for (int i = lst.Count - 1; i >= 0; --i)
			{
				if (shouldKeep(lst[i]))
				{
					keepCount = i - firstKeptIndex + 1;
					return;
				}
			}

			// Reached only if the backward scan finds nothing after the forward scan found a
			// match, which requires the predicate or the list to change between the scans.
			throw new Exception("Error - could not find the last kept index. Did the list mutate?");
		}

		public static void AddRange<T>(this HashSet<T> hs, IEnumerable<T> newElements)
		{
			foreach (T element in newElements)
			{
				hs.Add(element);
			}
		}

		public static IList<T> ReverseIndexing<T>(this IList<T> obj)
		{
			// Index i reads obj[obj.Count - i - 1] at access time, so index 0 is the last element.
			return new JITList<T>(obj.Count, false, (int i) => obj[obj.Count - i - 1]);
		}

		public static void RemoveWhere<K, V>(this Dictionary<K, V> dic, Func<KeyValuePair<K, V>, bool> shouldRemove)
		{
			// Keys are collected first because removing from a Dictionary while enumerating it
			// throws.
			List<K> listRemove = new List<K>();
			foreach (var kvp in dic)
			{
				if (shouldRemove(kvp))
				{
					listRemove.Add(kvp.Key);
				}
			}

			for (int i = 0; i < listRemove.Count; ++i)
			{
				dic.Remove(listRemove[i]);
			}
		}

		/// <summary>
		/// Example: with four elements and indices 1 and 3 kept, keepMap is [-1,0,-1,1].
		/// </summary>
		public static List<T> FilterByIndex<T>(this IList<T> list, Func<int, bool> keepElement, out int[] keepMap)
		{
			List<T> newList = new List<T>();

			keepMap = new int[list.Count];
			for (int i = 0; i < list.Count; ++i)
			{
				if (keepElement(i))
				{
					newList.Add(list[i]);
					keepMap[i] = newList.Count - 1;
				}
				else
				{
					keepMap[i] = -1; // Removed
				}
			}

			return newList;
		}

		public static List<T> Filter<T>(this IList<T> list, Func<T, bool> keepElement, out int[] keepMap)
		{
			List<T> newList = new List<T>();

			keepMap = new int[list.Count];
			for (int i = 0; i < list.Count; ++i)
			{
				T val = list[i];
				if (keepElement(val))
				{
					newList.Add(val);
					keepMap[i] = newList.Count - 1;
				}
				else
				{
					keepMap[i] = -1; // Removed
				}
			}

			return newList;
		}

		// When you know that comparing elements with Equals rather than ReferenceCompare is fine.
		public static int IndexOf<T>(this IReadOnlyList<T> list, T element)
		{
			for (int i = 0; i < list.Count; ++i)
			{
				if (list[i].Equals(element)) { return i; }
			}
			return -1;
		}

	}
}
