/*
 * Maps enum members to and from strings, where an AliasAttribute on an enum field stands in for
 * that member's name. GetSerializeMap and GetDeserializeMap each build their lookup table by
 * reflecting over every value of the enum. The deserialize map accepts both the plain member name
 * and the alias, so either string resolves back to the same value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Utility.Attributes
{
    [AttributeUsage(AttributeTargets.Field | AttributeTargets.Property)]
    public class AliasAttribute : Attribute
    {
        public string Alias { get; set; }

        public AliasAttribute(string alias)
        {
            Alias = alias;
        }

        public static Dictionary<object, string> GetSerializeMap(Type enumType)
        {
            if (!enumType.IsEnum)
                throw new ArgumentException($"{enumType.FullName} is not an enumeration type.");
            Dictionary<object, string> result = new Dictionary<object, string>();
            foreach (var enumVal in Enum.GetValues(enumType))
            {
                // Looks up the field for this value by its name and reads its alias attribute.
                // Example: for enum { A [Alias("a")], B } this yields { A: "a", B: "B" }.
                if (enumType.GetMember(enumVal.ToString()).FirstOrDefault()?.GetCustomAttribute(typeof(AliasAttribute)) is AliasAttribute serializeAlias)
                {
                    result[enumVal] = serializeAlias.Alias;
                    continue;
                }
                result[enumVal] = enumVal.ToString();
            }
            return result;
        }

        public static Dictionary<string, object> GetDeserializeMap(Type enumType)
        {
            Dictionary<string, object> result = new Dictionary<string, object>();
            foreach (var enumVal in Enum.GetValues(enumType))
            {
                var member = enumType.GetMember(enumVal.ToString()).FirstOrDefault();
                string enumName = enumVal.ToString();
                // The plain name goes in on every iteration and the alias follows it, so the same
                // enum gives { "A": A, "a": A, "B": B }. When strings collide, such as an alias
                // equal to another member's name, the later write wins.
                result[enumName] = enumVal;
                if (member?.GetCustomAttribute(typeof(AliasAttribute)) is AliasAttribute serializeAlias)
                {
                    result[serializeAlias.Alias] = enumVal;
                }
            }
            return result;
        }
    }
}
