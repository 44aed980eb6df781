/*
 * Maps enum values to and from fixed string names stored in a DiskNameAttribute on each member.
 * Serialize reads one value's attribute, while Deserialize and TryDeserialize scan every member of
 * the enum for an exact name match. GetDefaultEnumSerializers packages both directions as
 * delegates, together with the longest name length.
 */
using System;
using System.Linq;
using Utility.Extensions.Attributes;

namespace Utility.Extensions {
	//use this Attribute for enums you plan on serializing to json/xml. Your enum can be solely DiskName, OR you can use the NameAttribute for printed (and better searchable) description
	public sealed class DiskNameAttribute : Attribute {
		public string DiskName { get; private set; }
		public DiskNameAttribute(string diskName) {
			this.DiskName = diskName;
		}

		/// <summary>
		/// Returns fallbackName when the value is null or its member carries no DiskNameAttribute.
		/// </summary>
		public static string Serialize<T>(T obj, string fallbackName = "") {
			if (obj == null) return fallbackName;
			var attr = obj.GetAttribute<DiskNameAttribute>();
			if (attr == null) {
				return fallbackName;
			}

			return attr.DiskName;
		}
		public static T Deserialize<T>(string s, T defaultReturn = default) where T : struct, Enum {
			if (string.IsNullOrEmpty(s)) {
				return defaultReturn;
			}

			// Linear scan with an ordinal, case-sensitive comparison; if two members share a disk
			// name the first one enumerated wins, and members without the attribute can never
			// match.
			foreach (var eInstance in EnumHelpers.Enumerate<T>()) {
				var attr = eInstance.GetAttribute<DiskNameAttribute>();
				if (attr != null) {
					if (attr.DiskName == s) {
						return eInstance;
					}
				}
			}

			return defaultReturn;
		}

		public static bool TryDeserialize<T>(string s, out T retn) where T : struct, Enum {
			if (string.IsNullOrEmpty(s)) {
				retn = default;
				return false;
			}

			foreach (var eInstance in EnumHelpers.Enumerate<T>()) {
				var attr = eInstance.GetAttribute<DiskNameAttribute>();
				if (attr != null) {
					if (attr.DiskName == s) {
						retn = eInstance;
						return true;
					}
				}
			}

			retn = default;
			return false;
		}

		public static void GetDefaultEnumSerializers<T>(out Func<object, string> serializer, out Func<string, object> deserializer, out int maxStringLength, T fallbackValue) where T : struct, Enum {
			serializer = (obj) => {
				return Serialize(obj, (fallbackValue.GetAttribute<DiskNameAttribute>().DiskName));
			};

			deserializer = (str) => {
				return Deserialize(str, fallbackValue);
			};

			// Longest disk name over all members, e.g. names "on" and "off" give 3; stays 0 if no
			// member has the attribute.
			maxStringLength = 0;
			foreach (var e in EnumHelpers.Enumerate<T>()) {
				var attr = e.GetAttribute<DiskNameAttribute>();
				if (attr != null) {
					maxStringLength = System.Math.Max(attr.DiskName.Length, maxStringLength);
				}
			}
		}
	}
}
