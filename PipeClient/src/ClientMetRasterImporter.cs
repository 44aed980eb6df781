/*
 * Runs a met raster import in a separate server process and reports its outcome. Launch hands
 * Compute to Client.StartRemoteServer, which calls it with the connected pipe. Compute writes the
 * request and waits for the pipe to drain. It then reads a success flag and a summary string. If
 * the reply fails to read, the failure comes back as data in the outputs instead of as an
 * exception.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Systems;

namespace PipeClient
{
    public static class ImportMetData
    {
        public static MetImporterOutputs Launch(string pipeName, MetImporterInputs args)
        { 
            // Blocks until the import finishes and the server exits.
            return Client.StartRemoteServer<MetImporterOutputs>(pipeName, "ImportMetRasterData", client => Compute(client, args));
        }
        private static MetImporterOutputs Compute(NamedPipeClientStream client, MetImporterInputs args)
        {
            MetImporterOutputs outputs = new MetImporterOutputs();
            // Both reader and writer are built with leaveOpen true, so disposing them here leaves
            // the pipe stream open for Client.
            using (BinaryReader br = new BinaryReader(client, Encoding.Default, true))
            {
                using (BinaryWriter bw = new BinaryWriter(client, Encoding.Default, true))
                {
                    Utility.Systems.Pipe.WriteString(bw, args.OutputFilename);
                    Utility.Systems.Pipe.WriteString(bw, args.OutputDataset);
                    Utility.Systems.Pipe.WriteString(bw, args.Variable);
                    // Six values go in this fixed order, which the server reads the same way.
                    Utility.Systems.Pipe.WriteStringArray(bw, args.CandidateFiles);
                    Utility.Systems.Pipe.WriteString(bw, args.SubDatasetName);
                    Utility.Systems.Pipe.WriteString(bw, args.Title);
                    // Mono's Unix pipes (sockets) have no drain wait; what was written stays readable there.
                    try { client.WaitForPipeDrain(); } catch (PlatformNotSupportedException) { }

                    try
                    {
                        // The reply is a Boolean followed by a string, read in that order.
                        outputs.Success = br.ReadBoolean();
                        outputs.Summary = Utility.Systems.Pipe.ReadString(br);
                    }

                    catch (Exception e)
                    {
                        // If the reply can't be read, for example when the server closes the pipe
                        // early, the error text becomes the Summary and Success is false.
                        outputs.Success = false;
                        outputs.Summary = e.Message;
                    }
                }
            }

            return outputs;
        }
    }

    /// <summary>
    /// The fields follow the order in which Compute writes them.
    /// </summary>
    public class MetImporterInputs
    {
        public string OutputFilename;
        public string OutputDataset;
        public string Variable;
        public string[] CandidateFiles;
        public string SubDatasetName;
        public string Title;
    }

    public class MetImporterOutputs
    {
        public bool Success;
        public string Summary;
    }
}
