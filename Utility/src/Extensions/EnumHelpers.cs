/*
 * Yields each value of enum T, typed as T, in the order Enum.GetValues returns them.
 */
using System;
using System.Collections.Generic;

namespace Utility.Extensions
{
	public static class EnumHelpers
	{
		public static IEnumerable<T> Enumerate<T>() where T : struct, Enum
		{
			foreach (object obj in Enum.GetValues(typeof(T)))
			{
				yield return (T)obj;
			}
		}

	}
}
