/*
 * Reflection helpers that return a type's array element type or first generic argument, and test
 * whether a type or any of its base classes is a given open generic type.
 */
using System;

namespace Utility.Extensions
{
	public static class TypeHelperExtensions
	{
		public static Type GetEnumeratedType(this Type type)
		{
			// Example: int[] gives int, List<string> gives string, and Dictionary<K,V> gives K.
			Type t = type.GetElementType();
			if (null != t)
			{
				return t;
			}

			Type[] types = type.GetGenericArguments();
			if (0 != types.Length)
			{
				return types[0];
			}

			return null;
		}

		public static bool IsSubclassOfRawGeneric(this Type toCheck, Type targetParent)
		{
			while (toCheck != null && toCheck != typeof(object))
			{
				// Compares generic type definitions, so List<int> matches typeof(List<>); the type
				// itself counts as well as its bases, but interfaces are not checked.
				Type cur = toCheck.IsGenericType ? toCheck.GetGenericTypeDefinition() : toCheck;
				if (targetParent == cur)
				{
					return true;
				}

				toCheck = toCheck.BaseType;
			}

			return false;
		}
	}
}
