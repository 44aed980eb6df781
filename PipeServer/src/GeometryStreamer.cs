/*
 * Streams any number of geometry files over one connection. Each file name the client sends is
 * loaded as a RASGeometry and written back through StreamOut. The loop ends on an empty name, a
 * path that does not exist, or an IOException on the pipe. Testing-utility settings are applied
 * first, and the pipe is disconnected and disposed when the loop ends.
 */
using RasMapperLib;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Files;
using Utility.Systems;

namespace PipeServer
{
    public static class GeometryStreamer
    {
        public static void Start(NamedPipeServerStream server)
        {
            Server.SetupTestingUtilityCode();
            using (BinaryReader br = new BinaryReader(server, Encoding.Default, true))
            using (BinaryWriter bw = new BinaryWriter(server, Encoding.Default, true))
            {
                while (true)
                {
                    // A failure other than IOException while loading or streaming one file is
                    // swallowed, and the loop goes on to read the next name.
                    try
                    {
                        string filename = Pipe.ReadString(br);
                        if (string.IsNullOrEmpty(filename) || !Paths.FileExistsLong(filename))
                        {
                            break;
                        }
                        RASGeometry g = new RASGeometry(filename);
                        g.StreamOut(bw);
                    }
                    catch (IOException)
                    {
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
