/*
 * Collects the runtimes from VCRuntime.ReadCppRegistryKeys once, at construction, orders them with
 * VCRuntime.Sort, and on export adds each one to a single group node of the DGML writer.
 */
using System.Collections.Generic;
using Utility.DGML;

namespace Utility.Processes
{
    /// <summary>
    /// The installed Visual C++ runtimes, sorted, for the process graph.
    /// </summary>
    public class VCRuntimeMap
    {
        public List<VCRuntime> Runtimes;

        public VCRuntimeMap()
        {
            Runtimes = VCRuntime.Sort(VCRuntime.ReadCppRegistryKeys());
        }

        public void ExportDGML(DGMLWriter writer)
        {
            var group = writer.AddUniqueContainerNode("Visual C++ Runtimes (Installed)", false);
            // Runtimes is a public field, so export writes the list as it stands at call time,
            // including any changes made after construction.
            foreach (var runtime in Runtimes)
                writer.AddToGroup(group, new VCRuntimeNodeWrapper(runtime));
        }
    }
}
