using System.IO;
using System.IO.Pipes;
using System.Text;
using System.Threading.Tasks;
using RasMapperLib;
using Utility.Extensions;
using Utility.Files;

namespace PipeServer
{
    /// <summary>
    /// Async variant of result streaming; filenames arrive as a 4-byte length message followed by a
    /// separate ASCII name message.
    /// </summary>
    public static class ResultStreamerAsync
    {
        public static async Task Start(NamedPipeServerStream server)
        {
            Server.StartSelfKillerThread();
            Server.SetupTestingUtilityCode();

            byte[] filenameBuf = new byte[1024];
            var enc = new System.Text.ASCIIEncoding();
            using (BinaryReader br = new BinaryReader(server, Encoding.Default, true))
            using (BinaryWriter bw = new BinaryWriter(server, Encoding.Default, true))
            {
                while (true)
                {
                    try
                    {
                        // The length must arrive as its own 4-byte read; any other byte count ends
                        // the loop.
                        // Not resumed on a captured context: reading a result creates controls, which
                        // install a window message context on this thread that no loop here pumps.
                        int rx = await server.ReadAsync(filenameBuf, 0, 4).ConfigureAwait(false);
                        if (rx != 4)
                        {
                            break;
                        }
                        var len = System.BitConverter.ToInt32(filenameBuf, 0);
                        // The name read's byte count is not checked, so the length from the prefix
                        // decides how many bytes become the string.
                        await server.ReadAsync(filenameBuf, 0, len).ConfigureAwait(false);
                        string filename = enc.GetString(filenameBuf, 0, len);
                        
                        if (string.IsNullOrEmpty(filename) || !Paths.FileExistsLong(filename))
                        {
                            break;
                        }
                        RASResults result = new RASResults(filename);
                        result.StreamOut(bw);
                    }
                    catch { }
                }
            }

            server.Disconnect();
            server.Dispose();
        }
    }
}
