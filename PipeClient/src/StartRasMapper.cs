/*
 * Starts a server with the "Mapper" command, sends it two strings (a file path and an XML text),
 * then closes the pipe. The first Launch returns without waiting for the server to exit, and the
 * second also reports the server's process id. Nothing is read back from the server.
 */
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Files;
using Utility.Systems;

namespace PipeClient
{
    public static class StartRasMapper
    {
        public static void Launch(string pipeName, string rasmapFile, string xml)
        {
            // Passing false means the call returns once both strings are sent, without waiting for
            // the mapper to exit.
            Client.StartRemoteServer(pipeName, "Mapper", false, client => RunClient(client, rasmapFile, xml));

        }

        public static void Launch(string pipeName, string rasmapFile, string xml, out int procID)
        {
            Client.StartRemoteServer(pipeName, "Mapper", client => RunClient(client, rasmapFile, xml), out procID);

        }

        private static void RunClient(NamedPipeClientStream client, string rasmapFile, string xml)
        {
            using (BinaryReader br = new BinaryReader(client, Encoding.Default, true))
            {
                using (BinaryWriter bw = new BinaryWriter(client, Encoding.Default, true))
                {
                    Utility.Systems.Pipe.WriteString(bw, rasmapFile);
                    // The writer leaves the pipe open; StartRemoteServer disposes it once
                    // RunClient returns.
                    Utility.Systems.Pipe.WriteString(bw, xml);                    
                }
            }

        }
    }
}
