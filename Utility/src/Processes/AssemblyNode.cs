/*
 * Represents one assembly in a reference tree: the name it was requested under, the loaded
 * assembly or the exception from a failed load, and its child nodes. Loading by reference name
 * tries runtime resolution first and then falls back to a file path.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Utility.Extensions;

namespace Utility.Processes
{
	[DebuggerDisplay("{ASMName}")]
	public class AssemblyNode
	{
		public AssemblyNode(string name, Assembly asm, Exception err = null)
		{
			ASMName = name;
			Assembly = asm;
			Error = err;
			Dependencies = new List<AssemblyNode>();
		}

		public Assembly Assembly
		{
			get;
		}

		public Exception Error
		{
			get;
		}

		public List<AssemblyNode> Dependencies
		{
			get;
		}

		public string ASMName
		{
			get;
		}

		public string FriendlyName
		{
			get
			{
				string asm = Path.GetFileNameWithoutExtension(ASMName);
				if (Assembly == null)
				{
					// Failed loads are marked in the display name, so "Foo.dll" becomes "Foo
					// (Failed)".
					asm = asm + " (Failed)";
				}
				return asm;
			}
		}

		public FileVersionInfo VersionInfo
		{
			get
			{
				// Needs a loaded assembly; IsMicrosoftLibrary checks Assembly for null before
				// reading this.
				return FileVersionInfo.GetVersionInfo(Assembly.Location);
			}
		}

		public List<AssemblyNode> FlattenDependencies()
		{
			var flattenedList = new List<AssemblyNode>();
			if (Dependencies.IsNullOrEmpty())
			{
				return flattenedList;
			}

			foreach (var dependency in Dependencies)
			{
				flattenedList.Add(dependency);
				flattenedList.AddRange(dependency.FlattenDependencies());
			}

			return flattenedList;
		}

		public static AssemblyNode Load(string asmStr)
		{
			try
			{
				return new AssemblyNode(asmStr, Assembly.LoadFrom(asmStr));
			} catch (Exception ex)
			{
				return new AssemblyNode(asmStr, null, ex);
			}
		}

		public static AssemblyNode Load(AssemblyName asmName)
		{
			try
			{
				return new AssemblyNode(asmName.FullName, Assembly.Load(asmName));
			} catch
			{
				string name = asmName.Name;
				// A failed name-based load is retried as a relative file path, so the name "Foo"
				// becomes "Foo.dll". The first exception is dropped, and only an exception from
				// the retry becomes the node's Error.
				if (!name.EndsWith(".dll"))
				{
					name = name + ".dll";
				}
				return Load(name);
			}
		}
	}
}
