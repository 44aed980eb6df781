/*
 * Picks a random list element using one shared Random with a fixed seed, so the sequence repeats
 * from run to run; the lock serializes calls across threads.
 */
using System.Collections.Generic;

namespace Utility.Extensions.Extras
{
	public static class RandomExtensions
	{
		static System.Random _random = new System.Random(0);

		public static T PickRandom<T>(this IList<T> lst)
		{
			lock (_random)
			{
				return lst[_random.Next(lst.Count)];
			}
		}
	}
}
