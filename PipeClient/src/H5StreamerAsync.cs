/*
 * Reads 2-D float datasets through a server started with "StreamHDF5Async" and records its process
 * id in ServerPID. SetFile sends a file name after checking that the file exists. Each ReadDataset
 * call then sends a dataset name and reads one float[,] back. Dispose sends an empty string before
 * closing.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Extensions;
using Utility.Files;

namespace PipeClient
{
    internal class H5Streamer { }

    public static class H5StreamerAsync
    {
        public static H5AsyncStreamReader Launch()
        {
            int id = 0;
            return new H5AsyncStreamReader(Client.StartRemoteAsyncServer(System.Guid.NewGuid().ToString(), "StreamHDF5Async", out id)) { ServerPID = id };
        }
    }

    public class H5AsyncStreamReader : IDisposable
    {
        public int ServerPID;
        /// <summary>
        /// The public stream shares the pipe with the private reader and writer; writing to it
        /// directly would desync the protocol.
        /// </summary>
        public NamedPipeClientStream Client;
        private BinaryReader _br;
        private BinaryWriter _bw;

        internal H5AsyncStreamReader(NamedPipeClientStream client)
        {
            Client = client;
            _br = new BinaryReader(client, Encoding.Default, true);
            _bw = new BinaryWriter(client, Encoding.Default, true);
        }

        public void SetFile(string filename)
        {
            if (!Paths.FileExistsLong(filename))
            {
                // Throws with no message, and nothing is written, so the server's current file is
                // unchanged.
                throw new FileNotFoundException();
            }

            _bw.WriteStringA(filename);

        }

        public float[,] ReadDataset(string dset)
        {
            _bw.WriteStringA(dset);

            float[,] retVar = null;
            // retVar starts null and is passed by ref, so ReadArray can assign the array it reads.
            _br.ReadArray(ref retVar);
            return retVar;

        }


        public void Dispose()
        {
            // The empty name is the closing message, sent before the writers and the pipe are
            // disposed.
            _bw.WriteStringA("");
            _bw.Dispose();
            _br.Dispose();
            Client.Dispose();
            Console.WriteLine("Client Disposed");
        }
    }

}
