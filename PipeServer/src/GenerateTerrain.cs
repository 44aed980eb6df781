/*
 * Ends a terrain connection without exchanging any data, logging how long the drain wait takes
 * before it disconnects.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Text;

namespace PipeServer
{
    /// <summary>
    /// Handles the "GenerateTerrain" command; it reads nothing and only drains the pipe and disconnects.
    /// </summary>
    public static class GenerateTerrain
    {
        public static void Start(NamedPipeServerStream server)
        {
            using (BinaryReader br = new BinaryReader(server, Encoding.Default, true))
            {
                Stopwatch sw = Stopwatch.StartNew();

                using (BinaryWriter bw = new BinaryWriter(server, Encoding.Default, true))
                {
                    // This wait is not guarded locally, so a PlatformNotSupportedException here
                    // propagates to Main's handler.
                    server.WaitForPipeDrain();
                }
                sw.Stop();
                Console.WriteLine($"Data Transmit back: {sw.ElapsedMilliseconds} ms.\n");

            }

            server.Disconnect();
        }
    }
}
