/*
 * Streams result files through a server started with "StreamResultAsync" and records that server's
 * process id in ServerPID. For each existing file, ReadResultAsync sends the name and awaits a
 * zero-byte read on the pipe. It then lets the supplied IStreamableObject read the reply
 * synchronously from the shared reader. Calls must not overlap, since all of them share one pipe
 * and one reader.
 */
using Utility.Files;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Extensions;
using Utility.Systems;
using System.Threading.Tasks;

namespace PipeClient
{
    public static class ResultStreamerAsync
    {
        public static ResultProcessReaderAsync Launch()
        {
            int id =0;
            // The out parameter fills id, which the object initializer then copies into ServerPID.
            return new ResultProcessReaderAsync(Client.StartRemoteAsyncServer(System.Guid.NewGuid().ToString(), "StreamResultAsync",out id)){ ServerPID=id };
        }
    }

    public class ResultProcessReaderAsync : System.IDisposable
    {
        public int ServerPID;
        //private
        private NamedPipeClientStream _client;
        private BinaryReader _br;
        private BinaryWriter _bw;

        internal ResultProcessReaderAsync(NamedPipeClientStream client)
        {
            _client = client;
            _br = new BinaryReader(client, Encoding.Default, true);
            _bw = new BinaryWriter(client, Encoding.Default, true);
        }

        public async Task ReadResultAsync(string filename, IStreamableObject streamer)
        {
            // A missing file returns without writing anything, so the pipe stays in step and the
            // streamer is left untouched.
            if (!Paths.FileExistsLong(filename))
            {
                return;
            }

            _bw.WriteStringA(filename);

            byte[] by = new byte[0];
            await _client.ReadAsync(by, 0, 0);

            // The streamer reads straight from the shared reader and must consume exactly the
            // reply, or the next file's reply is misread.
            streamer.StreamIn(_br);
        }

        public void Dispose()
        {
            // Sent with the 4-byte length the server reads (as the synchronous reader does).
            _bw.WriteStringA("-");
            _bw.Dispose();
            _br.Dispose();
            _client.Dispose();
        }
    }

}
