/*
 * Streams geometry files through a server started with "StreamGeometry" on a GUID-named pipe. Each
 * ReadGeometry call sends a file name and lets the supplied IStreamableObject read the reply from
 * the shared reader. Calls must strictly alternate request and reply. Dispose sends "-" and then
 * closes the pipe.
 */
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Files;
using Utility.Systems;

namespace PipeClient
{
    public static class GeometryStreamer
    {
        public static GeometryProcessReader Launch()
        {
            return new GeometryProcessReader(Client.StartRemoteServer(System.Guid.NewGuid().ToString(), "StreamGeometry"));
        }
    }

    public class GeometryProcessReader : System.IDisposable
    {
        private NamedPipeClientStream _client;
        private BinaryReader _br;
        private BinaryWriter _bw;

        internal GeometryProcessReader(NamedPipeClientStream client)
        {
            _client = client;
            _br = new BinaryReader(client, Encoding.Default, true);
            _bw = new BinaryWriter(client, Encoding.Default, true);
        }

        public void ReadGeometry(string filename, IStreamableObject streamer)
        {
            // Unlike the async result reader, this method does no existence check: the name is
            // sent as given.
            Pipe.WriteString(_bw, filename);
            streamer.StreamIn(_br);
        }

        public void Dispose()
        {
            // The "-" string (no such file) tells the server to stop.
            Pipe.WriteString(_bw, "-");
            _bw.Dispose();
            _br.Dispose();
            _client.Dispose();
        }
    }
}
