/*
 * Reads an attribute from the member whose name equals the object's ToString(), which suits enum
 * values; it returns null when that member lacks the attribute and throws when no member has that
 * name.
 */
using System;

namespace Utility.Extensions.Attributes
{
	public static class AttributeExtensions
	{

		public static TAttribute GetAttribute<TAttribute>(this object obj) where TAttribute : Attribute
		{
			var fieldInfo = obj.GetType().GetMember(obj.ToString());
			var attributes = fieldInfo[0].GetCustomAttributes(typeof(TAttribute), false);

			if (attributes.Length == 0)
			{
				return null;
			}

			return (TAttribute)attributes[0];
		}
	}
}
