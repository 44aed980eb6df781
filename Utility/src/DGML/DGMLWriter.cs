/*
 * Builds a directed graph of nodes and links in memory and writes it as DGML XML through
 * XmlSerializer. DGMLWriter keeps nodes in a dictionary keyed by Id and keeps links in a list in
 * insertion order. Links refer to nodes only by Id string, and AddLink stores them without
 * checking that those Ids are present in Nodes. Node subclasses carry assembly, module or runtime
 * details as extra XML attributes, while container nodes joined by "Contains" links form
 * collapsible groups. Serialize copies both collections into a Graph, whose XmlInclude list lets
 * the serializer write the derived types.
 */
using System;
using System.Collections.Generic;


using System.Xml.Serialization;
using System.Reflection;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml;

using Utility.Processes;


namespace Utility.DGML
{
	// Wraps the Process wrapper Node class to stick it in graph
	public class AssemblyNodeWrapper : Node
	{
		[XmlAttribute]
		public string Company;
		[XmlAttribute]
		public string Filename;
		[XmlAttribute]
		public bool IsDebugMode;
		
		/// <summary>
		/// The Id comes from ASMName and the label from FriendlyName; the other attributes copy the
		/// version info and the loaded assembly's file location.
		/// </summary>
		public AssemblyNodeWrapper(AssemblyNode asmn) : base(asmn.ASMName, asmn.FriendlyName)
		{
			Company = asmn.VersionInfo.CompanyName;
			Filename = asmn.Assembly.Location;
			IsDebugMode = asmn.VersionInfo.IsDebug;
		}
		
		public AssemblyNodeWrapper() : base()
		{
			
		}
	}

	public class ContainerLink : Link
	{
		[XmlAttribute]
		public string Category = "Contains";
		
		public ContainerLink(string source, string target, string label = "") : base(source, target, label)
		{}
		public ContainerLink(Node source, Node target, string label = "") : base(source.Id, target.Id, label)
		{}

		public ContainerLink() : base() { }
	}

	public class ContainerNode : Node
	{
		[XmlAttribute]
		public string Group = "Expanded";
		
		public ContainerNode(string id, string label, bool expanded=true) : base(id, label)
		{
			if (expanded)
				Group = "Expanded";
			else
				Group = "Collapsed";
		}

		public ContainerNode() : base() { }
	}
	
	public class DGMLWriter
	{
		/// <summary>
		/// Keyed by Node.Id, so the dictionary holds at most one node per Id.
		/// </summary>
		public Dictionary<string, Node> Nodes
		{
			get;
			protected set;
		}

		public List<Link> Links
		{
			get;
			protected set;
		}
		
		public DGMLWriter()
		{
			Nodes = new Dictionary<string, Node>();
			Links = new List<Link>();
		}

		public void AddNode(Node n)
		{
			// Indexer assignment means a duplicate Id silently replaces the earlier node, and
			// existing links to that Id then resolve to the new one.
			Nodes[n.Id] = n;
		}

		public void AddLink(Link l)
		{
			Links.Add(l);
		}

		public void AddLink(Node fromNode, Node toNode, string label = "")
		{
			Links.Add(new Link(fromNode.Id, toNode.Id, label));
		}
		
		public Node AddUniqueNode(string nodeLabel)
		{
			// Only the Id gets a suffix, so the label stays as given; two nodes added with the
			// same label both survive and display the same text.
			Node n = new Node(GetUniqueNodeID(nodeLabel), nodeLabel);

			AddNode(n);

			return n;
		}

		public ContainerNode AddUniqueContainerNode(string nodeLabel, bool isExpanded=true)
		{
			ContainerNode n = new ContainerNode(GetUniqueNodeID(nodeLabel), nodeLabel, isExpanded);

			AddNode(n);

			return n;
		}

		/// <summary>
		/// Returns null and adds no container when runs is empty. The sequence is enumerated twice,
		/// once by Count and once by the loop.
		/// </summary>
		public ContainerNode AddGroupedNodes<TNode>(IEnumerable<TNode> runs, string groupName) where TNode : Node
		{
			if (runs.Count() == 0)
			{
				return null;
			}
			
			ContainerNode groupContainer = AddUniqueContainerNode(groupName);
			foreach (var n in runs)
			{
				// Add nodes from passed run.  They do not have egress links, so we assume the
				// group is the only reference, and we don't have to check.
				AddNode(n);
				AddLink(new ContainerLink(groupContainer, n));
			}
			
			return groupContainer;
		}

		public void AddToGroup(ContainerNode owner, IEnumerable<Node> subNodes)
		{
			foreach (Node n in subNodes)
			{
				// Group has no external links so no need to check, add smply.
				AddNode(n);
				AddLink(new ContainerLink(owner, n));
			}
		}

		public void AddToGroup(ContainerNode owner, Node subNode)
		{
			AddNode(subNode);
			AddLink(new ContainerLink(owner, subNode));
		}
		
		/// <summary>
		/// Example: with "Foo" and "Foo(1)" already taken, "Foo" returns "Foo(2)". Each candidate
		/// scans every node value, so the cost is the node count times the number of suffixes
		/// tried.
		/// </summary>
		public string GetUniqueNodeID(string targetNodeName)
		{
			Node n = Nodes.Values.FirstOrDefault(delegate (Node foundNode) { return foundNode.Id == targetNodeName; });
			if (null == n)
			{
				return targetNodeName;
			}

			int prefix = 1;
			while (true)
			{
				string nextNodeName = targetNodeName + "(" + prefix.ToString() + ")";
				n = Nodes.Values.FirstOrDefault(delegate (Node foundNode) { return foundNode.Id == nextNodeName; });

				if (null == n)
				{
					return nextNodeName;
				}

				++prefix;
			}
		}
		
		public void Serialize(string xmlFilename)
		{
			// Convert node wrapper to array
			Graph g = new Graph();
			g.Nodes = Nodes.Values.ToArray();
			g.Links = Links.ToArray();
			
			// The root element is named DirectedGraph in the DGML namespace, which is the form
			// DGML viewers expect.
			XmlRootAttribute xRoot = new XmlRootAttribute("DirectedGraph");
			xRoot.Namespace = "http://schemas.microsoft.com/vs/2009/dgml";
			XmlSerializer xsAssemblyWrapper = new XmlSerializer(typeof(Graph), xRoot);

			XmlSerializer xsMVCRun = new XmlSerializer(typeof(Graph), xRoot);

			XmlWriterSettings writeSettings = new XmlWriterSettings();
			writeSettings.Indent = true; 

			// XmlWriter.Create with a file name creates the file or overwrites an existing one.
			using (XmlWriter xw = XmlWriter.Create(xmlFilename, writeSettings))
			{
				xsAssemblyWrapper.Serialize(xw, g);
			}
		}
	}

	/// <summary>
	/// The XmlInclude entries let the Node[] and Link[] arrays hold these subclasses; serializing a
	/// derived type that is not listed throws.
	/// </summary>
	[Serializable]
	[XmlInclude(typeof(AssemblyNodeWrapper))]
	[XmlInclude(typeof(VCRuntimeNodeWrapper))]
	[XmlInclude(typeof(ModuleNodeWrapper))]
	[XmlInclude(typeof(ContainerNode))]
	[XmlInclude(typeof(ContainerLink))]
	public class Graph
	{
		public Node[] Nodes;
		public Link[] Links;
	}

	[DebuggerDisplay("{" + nameof(Source) + "} -> {" + nameof(Target) + "}")]
	[XmlRootAttribute(Namespace = "DGML")]
	public class Link
	{
		/// <summary>
		/// Source and Target hold node Ids, not node references.
		/// </summary>
		[XmlAttribute]
		public string Source;
		
		[XmlAttribute]
		public string Target;

		[XmlAttribute]
		public string Label;

		public Link(string source, string target, string label = "")
		{
			Source = source;
			Target = target;
			Label = label;
		}

		public Link() : base()
		{

		}
	}


	// Wrapper around process module needed fitting into dgml graph
	public class ModuleNodeWrapper : Node
	{
		[XmlAttribute]
		public string Company;
		
		[XmlAttribute]
		public string VersionInfo;
		
		[XmlAttribute]
		public string Filename;
		
		[XmlAttribute]
		public bool DebugMode;
		
		/// <summary>
		/// Both Id and label are the module name, so two modules sharing a name get the same Id,
		/// and AddNode keeps only the last of them.
		/// </summary>
		public ModuleNodeWrapper(ProcessModule mod) : base(mod.ModuleName, mod.ModuleName)
		{
			Filename = mod.FileName;
			VersionInfo = mod.FileVersionInfo.FileVersion;
			Company = mod.FileVersionInfo.CompanyName;
			DebugMode = mod.FileVersionInfo.IsDebug;
		}
		
		public ModuleNodeWrapper() : base()
		{
		}
	}

	[DebuggerDisplay("{" + nameof(Label) + "}")]
	[XmlRootAttribute(Namespace = "DGML")]
	public class Node
	{
		[XmlAttribute]
		public string Id;

		[XmlAttribute]
		public string Label;

		public Node(string id, string label)
		{
			Id = id;
			Label = label;
		}

		// Default constructor required by XmlSerializer
		public Node() : base()
		{

		}
	}
	
	public class VCRuntimeNodeWrapper : Node
	{
		[XmlAttribute]
		public string VersionInfo;

		/// <summary>
		/// The Id is the runtime's RegistryValue, while the label is its friendly name.
		/// </summary>
		public VCRuntimeNodeWrapper(VCRuntime vcr) : base(vcr.RegistryValue, vcr.FriendlyName)
		{
			VersionInfo = vcr.VersionString;
		}
		
		public VCRuntimeNodeWrapper() : base()
		{
		}
	}


}
