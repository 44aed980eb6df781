/*
 * Starts a result-streaming server on a pipe named by a fresh GUID and wraps the connected pipe in
 * a reader that serves many files over one connection. Each ReadResult call sends a filename and
 * lets the streamer consume the reply. Dispose sends a stop string and then closes everything.
 */
using Utility.Files;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Extensions;
using Utility.Systems;

namespace PipeClient
{
    public static class ResultStreamer
    {
        public static ResultProcessReader Launch()
        {
            int id = 0;
            // The server's process id comes back through the out parameter and is stored in
            // ServerPID.
            return new ResultProcessReader(Client.StartRemoteServer(System.Guid.NewGuid().ToString(), "StreamResult", out id)){ServerPID = id};
        }
    }

    public class ResultProcessReader : System.IDisposable
    {
        public int ServerPID;
        //private
        private NamedPipeClientStream _client;
        private BinaryReader _br;
        private BinaryWriter _bw;

        internal ResultProcessReader(NamedPipeClientStream client)
        {
            _client = client;
            _br = new BinaryReader(client, Encoding.Default, true);
            _bw = new BinaryWriter(client, Encoding.Default, true);
        }

        public void ReadResult(string filename, IStreamableObject streamer)
        {
            // A missing file is skipped without error and without sending anything, so the
            // streamer gets no data.
            if (!Paths.FileExistsLong(filename))
            {
                return;
            }
            _bw.WriteStringA(filename);
            // StreamIn must consume the server's whole reply for this file, or the next request
            // reads misaligned data.
            streamer.StreamIn(_br);
        }

        public void Dispose()
        {
            // The "-" string tells the server to stop serving files.
            _bw.WriteStringA("-");
            // The stop string is written before the writer and pipe are disposed, so the server
            // receives it.
            _bw.Dispose();
            _br.Dispose();
            _client.Dispose();
        }
    }
}
