/*
 * Loads an assembly from a path and walks its references depth-first. It collects each distinct
 * loaded assembly once, keyed by full name, into an AssemblyMap. Every referenced node, including
 * failed loads, is still attached to its parent's dependency list.
 */
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Utility.Processes
{
	public class AssemblyLoader
	{
		public static AssemblyMap TryLoadAssemblyRecursive(string asm)
		{
			var root = AssemblyNode.Load(asm);
			// A root that failed to load becomes a one-node map carrying its error.
			if (root.Assembly == null)
			{
				return new AssemblyMap(new[] { root });
			}

			// map<Full Name, Node>
			var uniqueAssemblies = new Dictionary<string, AssemblyNode>();
			uniqueAssemblies.Add(root.Assembly.FullName, root);

			RecurseAssemblyInternal(root, uniqueAssemblies);
			return new AssemblyMap(uniqueAssemblies.Select((kvp) => { return kvp.Value; }));
		}

		private static void RecurseAssemblyInternal(AssemblyNode parentNode, Dictionary<string, AssemblyNode> uniqueAssemblies)
		{
			if (parentNode.Assembly == null)
			{
				return;
			}

			foreach (var subAssembly in parentNode.Assembly.GetReferencedAssemblies())
			{
				AssemblyNode node = AssemblyNode.Load(subAssembly);
				parentNode.Dependencies.Add(node);

				if (node.Assembly != null && !uniqueAssemblies.ContainsKey(node.Assembly.FullName))
				{
					uniqueAssemblies.Add(node.Assembly.FullName, node);
					RecurseAssemblyInternal(node, uniqueAssemblies);
				}
			}
		}

	}
}
