/*
 * Collects the Visual C++ runtime product names registered with Windows Installer, from two
 * registry branches under HKLM, and removes exact duplicates. It then parses a version and
 * architecture from each name and sorts the list.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Processes
{
    public class VCRuntime
    {
		public VersionNumber Version
		{
			get;
			private set;
		}

		public string VersionString
		{
			get
			{
				return Version.Major + "." +
						Version.Minor + "." +
						Version.Build + "." +
						Version.Rebuild + " (" +
						Version.Architecture + ")";
			}
		}

		public string FriendlyName
		{
			get
			{
				// Drops the last two words, so "Microsoft Visual C++ 2008 (x86) - 9.0.30729.01"
				// becomes "Microsoft Visual C++ 2008 (x86)". Names of two words or fewer are
				// returned whole.
				var comps = RegistryValue.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
				if (comps.Count() <= 2)
				{
					return RegistryValue;
				}

				string result = comps[0];
				for(int i = 1; i < comps.Count() - 2; i++)
				{
					result += " " + comps[i];
				}
				return result;
			}
		}

		public string RegistryValue
		{
			get;
		}

		public VCRuntime(string regValue)
		{
			RegistryValue = regValue;
			Version = ParseVersion(regValue);
		}

		public static List<VCRuntime> ReadCppRegistryKeys()
		{
			List<string> cppAsms = new List<string>();
			using (var classKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Classes\Installer\Products"))
			{
				if (classKey != null)
				{
					foreach (var key in classKey.GetSubKeyNames())
					{
						// Registry.GetValue takes a full key path, so it is built from the open
						// key's name; a missing value yields null and is skipped.
						object displayName = Registry.GetValue(classKey.Name + "\\" + key, "ProductName", null);
						if (displayName != null && displayName.ToString().StartsWith("Microsoft Visual C++"))
						{
							cppAsms.Add(displayName.ToString());
						}
					}
				}
			}

			using (var clsKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Classes\Installer\Dependencies\"))
			{
				if (clsKey != null)
				{
					foreach (var key in clsKey.GetSubKeyNames())
					{
						object displayName = Registry.GetValue(clsKey.Name + "\\" + key, "DisplayName", null);
						if (displayName != null && displayName.ToString().StartsWith("Microsoft Visual C++"))
						{
							cppAsms.Add(displayName.ToString());
						}
					}
				}
			}

			return Sort(cppAsms.Distinct().Select((str) => { return new VCRuntime(str); }));
		}

		public static List<VCRuntime> Sort(IEnumerable<VCRuntime> runtimes)
		{
			// Orders by major, minor, build and revision, with architecture as the final
			// tiebreaker.
			return runtimes.OrderBy((rt) => rt.Version.Major)
					.ThenBy((rt) => rt.Version.Minor)
					.ThenBy((rt) => rt.Version.Build)
					.ThenBy((rt) => rt.Version.Rebuild)
					.ThenBy((rt) => rt.Version.Architecture).ToList();
		}

		private static VersionNumber ParseVersion(string displayName)
		{
			VersionNumber version = new VersionNumber();
			var comps = displayName.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
			if (comps.Count() <= 2)
			{
				return version;
			}

			// Format:
			// "Microsoft Visual C++ 2008 (x86) - 9.0.30729.01"
			var verComps = comps.Last().Split('.');
			// The last word must contain a dot, so a name ending in "(x86)" leaves the version,
			// architecture included, at its defaults.
			if (verComps == null || verComps.Length <= 1)
			{
				return version;
			}

			// Architecture comes from a substring anywhere in the name, checked for x86 before
			// x64.
			if (displayName.Contains("x86"))
			{
				version.Architecture = Architechture.x86;
			} else if (displayName.Contains("x64"))
			{
				version.Architecture = Architechture.x64;
			} else
			{
				version.Architecture = Architechture.Unknown;
			}

			string v1 = verComps[0],
					v2 = verComps[1],
					v3 = "",
					v4 = "";
			if (verComps.Length >= 3)
			{
				v3 = verComps[2];
			}
			if (verComps.Length >= 4)
			{
				v4 = verComps[3];
			}

			// Parsing stops at the first part that is not a number and keeps the parts before it.
			// "9.0.30729.01" gives 9, 0, 30729 and 1; "14.0" sets 14 and 0, then stops on the
			// empty build part.
			if (!int.TryParse(v1, out version.Major))
			{
				return version;
			}

			if (!int.TryParse(v2, out version.Minor))
			{
				return version;
			}

			if (!int.TryParse(v3, out version.Build))
			{
				return version;
			}

			int.TryParse(v4, out version.Rebuild);
			return version;
		}
	}
}
