/*
 * Serves row ranges of one float dataset. After the file and dataset names, the client sends start
 * and end row pairs, and each range comes back as a squeezed float array until a negative value
 * ends the loop.
 */
using H5Assist;
using System.IO.Pipes;
using System.Text;
using Utility.Systems;

namespace PipeServer
{
    public static class ReadHDF5
    {
        public static void Start(NamedPipeServerStream server)
        {
            using (System.IO.BinaryReader br = new System.IO.BinaryReader(server, Encoding.Default, true))
            using (System.IO.BinaryWriter bw = new System.IO.BinaryWriter(server, Encoding.Default, true))
            {
                string h5File = Pipe.ReadString(br);
                string ds = Pipe.ReadString(br);
                using (H5Reader h5 = new H5Reader(h5File))
                using (var dsID = h5.OpenDataset(ds, 10485760))
                {
                    while (true)
                    {
                        int strtRow = br.ReadInt32();
                        // A negative start row ends the session before any end row is read, so a
                        // single negative int is enough to stop.
                        if (strtRow < 0)
                        {
                            break;
                        }
                        int endRow = br.ReadInt32();
                        if (endRow < 0)
                        {
                            break;
                        }
                        try
                        {
                            Pipe.WriteSqueezedArray<float>(bw, h5.ReadRows<float>(dsID, strtRow, endRow));
                        }
                        catch
                        {
                            // A failed read still sends a reply, an empty float array, which keeps
                            // requests and replies in step.
                            Pipe.WriteArray<float>(bw, new float[0]);
                        }
                    }
                }
            }

            server.Disconnect();
            server.Dispose();
        }
    }
}
