/*
 * Renames list items whose names are empty or repeat an earlier one, using fresh names from a
 * numbered candidate generator, and formats byte counts as readable sizes.
 */
using System;
using System.Collections.Generic;

namespace Utility
{
	public static class StringHelpers
    {
		/// <summary>
		/// Candidates run itemType_0, itemType_1, and so on, compared case-insensitively.
		/// </summary>
		public static void EnsureUniqueNames<T>(IList<T> items, Func<T, string> getName, Action<T, string> rename, string itemType) { EnsureUniqueNames(items, getName, i => itemType + "_" + i, rename, StringComparer.OrdinalIgnoreCase); }

		public static void EnsureUniqueNames<T>(IList<T> items, Func<T, string> getName, Func<int, string> nextNameCandidate, Action<T, string> rename, StringComparer comparer)
		{
			var hashSet = new HashSet<string>(comparer);
			var count = items.Count;
			foreach (var item in items)
			{
				var name = getName(item);
				if (name == null || name.Length == 0 || hashSet.Contains(name))
				{
					name = NextUnique(hashSet, nextNameCandidate, count);
					rename(item, name);
				}
				// Adding replacement names too keeps later items from taking the same name.
				hashSet.Add(name);
			}
		}

		private static string NextUnique(HashSet<string> hs, Func<int, string> nextNameCandidate, int maxCount)
		{
			// Trying Count+1 candidates is enough for a generator of distinct names, since fewer
			// than Count names are taken when this runs.
			for (var i = 0; i <= maxCount; i++)
			{
				var candidate = nextNameCandidate(i);
				if (!hs.Contains(candidate)) return candidate;
			}
			throw new Exception("Unique name loop exceeded maximum count - likely incorrect implementation of " + nextNameCandidate);
		}

		public static string FormatBytes(long sizeInBytes)
		{
			var result = "";

			long n = 1073741824; // 1 GB
			n = n * 1024;        // 1 TB

			if (sizeInBytes < 1024)
			{
				result = sizeInBytes.ToString() + " B";
			}
			else if (sizeInBytes < 1048576)
			{
				result = (sizeInBytes / 1024).ToString() + " KB";
			}
			else if (sizeInBytes < 1073741824)
			{
				result = (sizeInBytes / 1048576).ToString() + " MB";
			}
			else if (sizeInBytes < n)
			{
				// Only GB keeps two decimals, so 1610612736 gives 1.5 GB, while smaller units
				// truncate by integer division.
				result = System.Math.Round(sizeInBytes / 1073741824.0, 2).ToString() + " GB";
			}
			return result;
		}
	}
}
