/*
 * Holds the assembly nodes gathered by the loader and writes them as a DGML graph. Each node goes
 * into either a Microsoft container or a general container, depending on the company name in its
 * file version info.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using Utility.Extensions;

namespace Utility.Processes
{
	public class AssemblyMap
	{
		public AssemblyMap(IEnumerable<AssemblyNode> nodes)
		{
			Nodes = nodes.ToList();
		}

		public List<AssemblyNode> Nodes
		{
			get;
		}

		public List<AssemblyNode> Flatten()
		{
			var flattenedList = new List<AssemblyNode>();
			foreach (var node in Nodes)
			{
				flattenedList.Add(node);
				// The same assembly can appear more than once: as a top-level node and again under
				// each parent that references it.
				flattenedList.AddRange(node.FlattenDependencies());
			}

			return flattenedList;
		}

		public void ExportDGML(Utility.DGML.DGMLWriter writer, bool groupSystemNodes = true)
		{
			var loadedAsm = writer.AddUniqueContainerNode(".Net Assembiles", true);
			var msAsm = writer.AddUniqueContainerNode("Microsoft", false);
			writer.AddToGroup(loadedAsm, msAsm);

			foreach (var assembly in Nodes)
			{
				Utility.DGML.AssemblyNodeWrapper asmNode = new Utility.DGML.AssemblyNodeWrapper(assembly);
				writer.AddNode(asmNode);

				if (IsMicrosoftLibrary(assembly))
				{
					writer.AddToGroup(msAsm, asmNode);
				} else {
					writer.AddToGroup(loadedAsm, asmNode);
				}

				foreach (var dependency in assembly.Dependencies)
				{
					// A non-Microsoft assembly that depends on a Microsoft library links to the
					// Microsoft container rather than to that library; every other edge links the
					// two assemblies by name.
					if (IsMicrosoftLibrary(dependency) && !IsMicrosoftLibrary(assembly))
					{
						writer.AddLink(asmNode, msAsm);
					} else
					{
						writer.AddLink(new Utility.DGML.Link(assembly.ASMName, dependency.ASMName));
					}
				}
			}
		}

		public static bool IsMicrosoftLibrary(AssemblyNode node)
		{
			return node.Assembly != null && IsMicrosoftLibrary(node.VersionInfo);
		}

		public static bool IsMicrosoftLibrary(FileVersionInfo info)
		{
			return info.CompanyName?.ToLower().Contains("microsoft") ?? false;
		}
	}
}
