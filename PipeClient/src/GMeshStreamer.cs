/*
 * Runs mesh generation in a server started with the "GenerateMesh" command. Compute writes the
 * MeshInputs fields to the pipe in a fixed order and reads the MeshOutputs fields back in a fixed
 * order. Launch uses the generic StartRemoteServer, so the call blocks until the server process
 * exits and then returns what Compute read. Both sequences must match the server byte for byte, so
 * a change to either one here needs the same change on the server side.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Text;

namespace PipeClient
{
    public static class GenerateMesh
    {
        /// <summary>
        /// The caller chooses the pipe name here, where the other launchers generate a GUID.
        /// </summary>
        public static MeshOutputs Launch(string pipeName, MeshInputs args)
        {
            return Client.StartRemoteServer<MeshOutputs>(pipeName, "GenerateMesh", client => Compute(client, args));
        }
        private static MeshOutputs Compute(NamedPipeClientStream client, MeshInputs args)
        {
            MeshOutputs products = new MeshOutputs();
            // Both wrappers leave the pipe open; StartRemoteServer disposes the pipe after Compute
            // returns.
            using (BinaryReader br = new BinaryReader(client, Encoding.Default, true))
            {
                using (BinaryWriter bw = new BinaryWriter(client, Encoding.Default, true))
                {
                    Utility.Systems.Pipe.WriteString(bw, args.GeomFilename);
                    Utility.Systems.Pipe.WriteString(bw, args.GeomTitle);
                    Utility.Systems.Pipe.WriteString(bw, args.MeshName);
                    Utility.Systems.Pipe.WriteString(bw, args.MeshDate);
                    bw.Write(args.ProgXLocation);
                    bw.Write(args.ProgYLocation);
                    // The bool is sent as a four-byte Int32 via Convert.ToInt32 (true as 1, false
                    // as 0), not as BinaryWriter's one-byte bool.
                    bw.Write(Convert.ToInt32(args.IsSIUnits));
                    Utility.Systems.Pipe.WriteArray(bw, args.PerimeterX);
                    Utility.Systems.Pipe.WriteArray(bw, args.PerimeterY);
                    Utility.Systems.Pipe.WriteArray(bw, args.BreaklinesStartIndex);
                    Utility.Systems.Pipe.WriteArray(bw, args.BreaklineX);
                    Utility.Systems.Pipe.WriteArray(bw, args.BreaklineY);

                    // CellCount goes out as its own int ahead of the CellX and CellY arrays.
                    bw.Write(args.CellCount);
                    Utility.Systems.Pipe.WriteArray(bw, args.CellX);
                    Utility.Systems.Pipe.WriteArray(bw, args.CellY);
                    // Waits until the server has read every input before the reply is read.
                    // Mono's Unix pipes (sockets) have no drain wait; what was written stays readable there.
                    try { client.WaitForPipeDrain(); } catch (PlatformNotSupportedException) { }

                    try
                    {
                        // The reads follow the server's write order exactly; reading one field out
                        // of turn shifts every later value.
                        products.CellFacesCount = Utility.Systems.Pipe.ReadArray<int>(br);
                        products.CellFacesStartIndex = Utility.Systems.Pipe.ReadArray<int>(br);
                        products.CellFaces = Utility.Systems.Pipe.ReadArray<int>(br);

                        products.FacePointX = Utility.Systems.Pipe.ReadArray<double>(br);
                        products.FacePointY = Utility.Systems.Pipe.ReadArray<double>(br);
                        // This field uses ReadArrayBool while FaceIsPerimeter uses
                        // ReadArray<bool>, so each must stay paired with how the server writes
                        // that field.
                        products.FacePointIsPerim = Utility.Systems.Pipe.ReadArrayBool(br);

                        products.FaceFPA = Utility.Systems.Pipe.ReadArray<int>(br);
                        products.FaceFPB = Utility.Systems.Pipe.ReadArray<int>(br);
                        products.FaceCellA = Utility.Systems.Pipe.ReadArray<int>(br);
                        products.FaceCellB = Utility.Systems.Pipe.ReadArray<int>(br);
                        products.FaceIsPerimeter = Utility.Systems.Pipe.ReadArray<bool>(br);

                        products.FaceInternalStartIndex = Utility.Systems.Pipe.ReadArray<int>(br);
                        products.FaceInternalCount = Utility.Systems.Pipe.ReadArray<int>(br);
                        products.FaceInternalX = Utility.Systems.Pipe.ReadArray<double>(br);
                        products.FaceInternalY = Utility.Systems.Pipe.ReadArray<double>(br);

                        // The scalar summary values come after all the arrays.
                        products.CellMaxIndex = br.ReadInt32();
                        products.CellMaxSize = br.ReadSingle();
                        products.CellMinSize = br.ReadSingle();
                        products.CellAvgSize = br.ReadSingle();
                        products.Status = br.ReadInt32();
                        products.StatusMsg = Utility.Systems.Pipe.ReadString(br);
                        products.BadPtCount = br.ReadInt32();
                        // The BadPoints array is expected on the pipe only for a nonzero count;
                        // with a count of 0, BadPoints stays null.
                        if (products.BadPtCount != 0)
                        {
                            products.BadPoints = Utility.Systems.Pipe.ReadArray<int>(br);
                        }
                    }

                    catch (OutOfMemoryException)
                    {
                        // Any partly filled outputs are discarded and replaced with Status -1 and
                        // a message; whatever the server still has unsent is not read.
                        products = new MeshOutputs();
                        products.Status = -1;
                        products.StatusMsg = "System ran out of memory.";
                    }
                }
            }

            return products;
        }
    }

    // MESH PASS ARGS
    public class MeshInputs
    {
        /// <summary>
        /// The fields are declared in the same order Compute writes them, but the wire order is set
        /// by Compute, not by this declaration.
        /// </summary>
        public string GeomFilename;
        public string GeomTitle;
        public string MeshName;
        public string MeshDate;
        public Int32 ProgXLocation;
        public Int32 ProgYLocation;
        public bool IsSIUnits;
        public double[] PerimeterX;
        public double[] PerimeterY;
        public Int32[] BreaklinesStartIndex;
        public double[] BreaklineX;
        public double[] BreaklineY;
        public Int32 CellCount;
        public double[] CellX;
        public double[] CellY;
    }

    // MESH PRODUCTION
    public class MeshOutputs
    {
        public Int32[] CellFacesCount;
        public Int32[] CellFacesStartIndex;
        public Int32[] CellFaces;
        public double[] FacePointX;
        public double[] FacePointY;
        public bool[] FacePointIsPerim;
        public Int32[] FaceFPA;
        public Int32[] FaceFPB;
        public Int32[] FaceCellA;
        public Int32[] FaceCellB;
        public bool[] FaceIsPerimeter;
        public Int32[] FaceInternalStartIndex;
        public Int32[] FaceInternalCount;
        public double[] FaceInternalX;
        public double[] FaceInternalY;
        public Int32 CellMaxIndex;
        public float CellMaxSize;
        public float CellMinSize;
        public float CellAvgSize;
        /// <summary>
        /// StatusMsg is declared last but is read between Status and BadPtCount, so the wire order
        /// follows Compute, not this list.
        /// </summary>
        public Int32 Status;
        public Int32 BadPtCount;
        public Int32[] BadPoints;
        public string StatusMsg;
    }
}
