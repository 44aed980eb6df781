/*
 * Serves one mesh-generation request on a connected pipe. It reads the geometry names, mesh
 * settings, perimeter, breakline and cell-area coordinates, and passes them to
 * RASMapperCom.Get2DFlowArea. It then writes the resulting points, cells, faces, centroids, size
 * statistics and status back in a fixed order. Nothing on the wire names a field, so the client
 * must send and read in exactly this order. Reader and writer both leave the pipe open, so one
 * stream carries the request, the reply and the final disconnect. A stopwatch logs the receive,
 * compute and send phases separately.
 */
using RasMapperLib;
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Systems;

namespace PipeServer
{
    public static class GenerateMesh
    {
        public static void Start(NamedPipeServerStream server)
        {
            // leaveOpen is true, so disposing this reader does not close the pipe, which the
            // writer below and server.Disconnect still use.
            using (BinaryReader br = new BinaryReader(server, Encoding.Default, true))
            {
                Stopwatch sw = Stopwatch.StartNew();
                string inputGeo = Pipe.ReadString(br);
                Console.WriteLine($"Geometry Filename: {inputGeo}");

                string inputTitle = Pipe.ReadString(br);
                Console.WriteLine($"Geometry Title: {inputTitle}");

                string meshName = Pipe.ReadString(br);
                Console.WriteLine($"Mesh Name: {meshName}");

                string meshDate = Pipe.ReadString(br);
                Console.WriteLine($"Mesh Date: {meshDate}");

                // The three settings arrive as 4-byte integers, and any nonzero value for the
                // third one means SI units (1 or -1 alike).
                int mapType = br.ReadInt32();
                int meshDiv = br.ReadInt32();
                bool SIUnits = br.ReadInt32() != 0;
                Console.WriteLine($"SI Units: {SIUnits}");
                
                // Perimeter X and Y come as separate arrays, and the point count handed to the
                // mesher is taken from the X array alone.
                double[] perimeterXs = Pipe.ReadArray<double>(br);
                double[] perimeterYs = Pipe.ReadArray<double>(br);
                int perimPts = perimeterXs.Length;
                Console.WriteLine($"{perimPts} perimeter points");
                
                // Breaklines arrive flattened: blCounts has one entry per breakline, and a single
                // X/Y array pair holds the points of all breaklines together.
                int[] blCounts = Pipe.ReadArray<int>(br);
                double[] blPtXs = Pipe.ReadArray<double>(br);
                double[] blPtYs = Pipe.ReadArray<double>(br);
                Console.WriteLine($"{blCounts.Length} breaklines with {blPtXs.Length} points.");
                
                // The cell count is a bare integer sent ahead of the area coordinate arrays, not
                // derived from them.
                int cellCnt = br.ReadInt32();
                double[] areaXs = Pipe.ReadArray<double>(br);
                double[] areaYs = Pipe.ReadArray<double>(br);
                Console.WriteLine($"{cellCnt} cells");

                sw.Stop();
                Console.WriteLine($"Data Transmit: {sw.ElapsedMilliseconds} ms.\n");

                sw.Restart();

                // All outputs start as null or zero and are passed by ref, so they hold whatever
                // Get2DFlowArea assigns when they are written back.
                int[] boundaryCounts = null;   //Num points per 2D boundary polygon                
                int[] boundaryPolys = null;    //Indices of points in shared point array for boundary polys and breakLine polys.
                int[] boundaryStartIndexes = null;

                int pointCount = 0;         //shared points -- used by boundary and breaklines                
                double[] xs = null;            //Shared point x's
                double[] ys = null;            //Shared point y's
                bool[] isInterior = null;  //Tells if points are in the interior of a boundary polygon or not.

                int cellCount = 0;      //Cell Counts...
                int[] firstPtInd = null;
                int[] cellPtCnts = null;
                int[] cellPntInds = null;
                int[] faceCellCnts = null;    
                bool[] notOnBoundary = null;

                int[] faceIndx = null;         //Face pt indices...
                int[] faceVals = null;

                double[] cellXs = null;        //Cell centroid x,y
                double[] cellYs = null;

                int badIndx = 0;            //Bad indices
                float minCellWidth = 0f;     //Level off spacing, 
                float maxCellLength = 0f;    //and 2D area cell size recommendations
                float avgPerimCellLength = 0f;
                int normalAprxIter = 0;         //Surface normal adjustment interations                
                int nBadFaceIndx = 0;
                int[] badFaces = null;          //Faces that have a maximum length that is outside of recommendations.
                string msg = null;

                RASMapperCom rcom = new RASMapperCom();
                // Request values and results share one ref parameter list: the leading arguments
                // carry what was read above, and the rest receive the mesh plus the status text in
                // msg.
                rcom.Get2DFlowArea(mapType, meshDiv, inputGeo, inputTitle, meshName, meshDate, 
                                    ref SIUnits, ref perimPts, 
                                    ref perimeterXs, ref perimeterYs, 
                                    ref blCounts, 
                                    ref blPtXs, ref blPtYs, 
                                    ref cellCnt, 
                                    ref areaXs, ref areaYs,
                                    ref boundaryCounts, ref boundaryStartIndexes, ref boundaryPolys, 
                                    ref pointCount,
                                    ref xs, ref ys,
                                    ref isInterior,  
                                   ref cellCount, 
                                   ref firstPtInd, ref cellPtCnts, ref cellPntInds, 
                                   ref faceCellCnts, 
                                  ref notOnBoundary, 
                                   ref faceIndx, ref faceVals,
                                  ref cellXs, ref cellYs,    
                                   ref badIndx, ref minCellWidth, ref maxCellLength, ref avgPerimCellLength, 
                                   ref normalAprxIter, ref nBadFaceIndx, ref badFaces, 
                                   ref msg);
                sw.Stop();

                Console.WriteLine($"Mesh Compute: {sw.ElapsedMilliseconds} ms.\n");
                sw.Restart();

                using (BinaryWriter bw = new BinaryWriter(server, Encoding.Default, true))
                {
                    // The reply order is the wire contract: boundary data, shared point
                    // coordinates with interior flags, cell point layout, face data, cell
                    // centroids, scalar statistics, status, then bad faces.
                    Pipe.WriteArray<int>(bw, boundaryCounts);

                    Pipe.WriteArray<int>(bw, boundaryStartIndexes);

                    Pipe.WriteArray<int>(bw, boundaryPolys);

                    Pipe.WriteArray<double>(bw, xs);
                    Pipe.WriteArray<double>(bw, ys);

                    Pipe.WriteArrayBool(bw, isInterior);

                    Pipe.WriteArray<int>(bw, firstPtInd);

                    Pipe.WriteArray<int>(bw, cellPtCnts);

                    Pipe.WriteArray<int>(bw, cellPntInds);

                    Pipe.WriteArray<int>(bw, faceCellCnts);

                    Pipe.WriteArrayBool(bw, notOnBoundary);

                    Pipe.WriteArray<int>(bw, faceIndx);

                    Pipe.WriteArray<int>(bw, faceVals);

                    Pipe.WriteArray<double>(bw, cellXs);

                    Pipe.WriteArray<double>(bw, cellYs);

                    // Scalars are written raw, so the client must read them with matching widths:
                    // badIndx and normalAprxIter as 4-byte ints, and the three cell sizes as
                    // 4-byte floats.
                    bw.Write(badIndx);

                    bw.Write(minCellWidth);

                    bw.Write(maxCellLength);

                    bw.Write(avgPerimCellLength);

                    bw.Write(normalAprxIter);

                    Pipe.WriteString(bw, msg);
                    Console.WriteLine($"Status: {msg}");

                    // The bad-face count is always written, and the array follows exactly when the
                    // count is positive, which is when the client reads it.
                    bw.Write(nBadFaceIndx);
                    if (nBadFaceIndx > 0)
                    {
                        Console.WriteLine($"{nBadFaceIndx} bad points found.");
                        Pipe.WriteArray<int>(bw, badFaces);
                    }

                    // Waits until the client has read everything before the pipe is disconnected,
                    // so the reply is not cut short.
                    // Mono's Unix pipes (sockets) have no drain wait; what was written stays readable there.
                    try { server.WaitForPipeDrain(); } catch (PlatformNotSupportedException) { }
                }
                sw.Stop();
                Console.WriteLine($"Data Transmit back: {sw.ElapsedMilliseconds} ms.\n");

            }

            // Disconnect runs after the reader is disposed, because leaveOpen kept the stream
            // alive, and Server's using block disposes the stream afterwards.
            server.Disconnect();
        }
    }
}
