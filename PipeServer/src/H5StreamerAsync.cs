/*
 * Serves float datasets from HDF5 files. The first string opens a file, and each later string is
 * either a path that switches to another file or a dataset name whose 2-D float contents are
 * written back. A missing dataset gets an empty 0×0 array, so the client still receives one reply
 * for each name. An empty string (including one from a short read), a name matching "exit" via
 * RoughlyEquals, or an exception ends the session. The watcher started first kills this process if
 * its parent exits.
 */
using System;
using System.IO.Pipes;
using System.Text;
using System.Threading.Tasks;
using H5Assist;
using Utility.Extensions;
using Utility.Files;

namespace PipeServer
{
    public static class H5StreamerAsync
    {
        public static async Task Start(NamedPipeServerStream server)
        {
            Server.StartSelfKillerThread();
            using (System.IO.BinaryReader br = new System.IO.BinaryReader(server, Encoding.Default, true))
            using (System.IO.BinaryWriter bw = new System.IO.BinaryWriter(server, Encoding.Default, true))
            {
                H5Reader h5 = null;
                string file = await Server.TryReadStringAsync(server);
                if (!string.IsNullOrEmpty(file))
                {
                    h5 = new H5Reader(file);
                    try
                    {
                        while (true)
                        {
                            string name = await Server.TryReadStringAsync(server);
                            if (string.IsNullOrEmpty(name) || name.RoughlyEquals("exit"))
                            {
                                break;
                            }
                            // A name that is an existing file is treated as a file switch before
                            // any dataset lookup, so such a name is never read as a dataset.
                            if (Paths.FileExistsLong(name))
                            {
                                h5.Dispose();
                                h5 = new H5Reader(name);
                                continue;
                            }
                            if (!h5.ExistsAsDataset(name))
                            {
                                bw.WriteArray<float>(new float[0, 0]);
                                continue;
                            }

                            float[,] ft = default;
                            h5.ReadDataset(name, ref ft);
                            bw.WriteArray<float>(ft);
                        }
                    }
                    catch { h5.Dispose(); }
                    h5 = null;
                }
            }
        }
    }
}
