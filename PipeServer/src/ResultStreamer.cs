/*
 * Streams any number of result files over one connection. Each name read from the pipe is opened
 * as RASResults and written back with StreamOut, until an empty or nonexistent name or an
 * IOException on the pipe ends the loop. The process kills itself if its parent exits, and
 * testing-utility settings are applied before any file is read.
 */
using System.IO;
using System.IO.Pipes;
using System.Text;
using RasMapperLib;
using Utility.Extensions;
using Utility.Files;

namespace PipeServer
{
    public static class ResultStreamer
    {
        public static void Start(NamedPipeServerStream server)
        {
            Server.StartSelfKillerThread();
            Server.SetupTestingUtilityCode();
            using (BinaryReader br = new BinaryReader(server, Encoding.Default, true))
            using (BinaryWriter bw = new BinaryWriter(server, Encoding.Default, true))
            {
                while (true)
                {
                    try
                    {
                        string filename = br.ReadStringA();
                        if (string.IsNullOrEmpty(filename) || !Paths.FileExistsLong(filename))
                        {
                            break;
                        }
                        RASResults result = new RASResults(filename);
                        result.StreamOut(bw);
                    }
                    catch (IOException)
                    {
                        // Only IOException ends the session; any other failure for one file is
                        // swallowed and the next name is read.
                        break;
                    }
                    catch { }
                }
            }

            server.Disconnect();
            server.Dispose();
        }
    }
}
