/*
 * Reads rows of a dataset through a server started with the "ReadHDF5" command on a new GUID-named
 * pipe. The file and dataset names are sent once at construction. Each ReadRows call then writes a
 * start row and a count and reads back one float array. Dispose writes -1 where a row number would
 * go before closing.
 */
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Systems;

namespace PipeClient
{
    public static class ReadHDF5
    {
        public static H5ProcessReader Launch(string h5File, string h5Dset)
        {
            return new H5ProcessReader(Client.StartRemoteServer(System.Guid.NewGuid().ToString(), "ReadHDF5"), h5File, h5Dset);
        }
    }

    public class H5ProcessReader : System.IDisposable
    {
        private NamedPipeClientStream _client;
        private BinaryReader _br;
        private BinaryWriter _bw;
        private string _file;
        private string _dataset;

        internal H5ProcessReader(NamedPipeClientStream client, string h5File, string h5Dset)
        {
            _client = client;
            // The reader and writer leave the pipe open when disposed, so Dispose closes the pipe
            // separately, last.
            _br = new BinaryReader(client, Encoding.Default, true);
            _bw = new BinaryWriter(client, Encoding.Default, true);
            _file = h5File;
            _dataset = h5Dset;

            //write file and dataset immediately
            Utility.Systems.Pipe.WriteString(_bw, _file);
            Utility.Systems.Pipe.WriteString(_bw, _dataset);
        }

        public float[] ReadRows(int rowNumber, int rowCount)
        {
            // Order must match the server: int row number, int row count, then the reply array.
            _bw.Write(rowNumber);
            _bw.Write(rowCount);

            return Utility.Systems.Pipe.ReadArray<float>(_br);
        }

        public void Dispose()
        {
            _bw.Write(-1);
            _bw.Dispose();
            _br.Dispose();
            _client.Dispose();
        }
    }
}
