/*
 * Entry point of a command-line pipe server. It parses a pipe name and a command, and looks the
 * command up first among the synchronous handlers and then among the async ones. It then opens the
 * named pipe, waits for a client and runs that one handler before the pipe is disposed, so each
 * process serves one command on one connection. It also holds helpers the handlers share:
 * testing-utility flags, a watcher that kills this process when its parent exits, and a
 * length-prefixed string reader.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO.Pipes;
using System.Threading.Tasks;
using Utility.Extensions;
using Utility.Systems;

#endregion
//-----------------------------------------------------------
//-------------The very simple named pipe server-------------
//-----------------------------------------------------------


namespace PipeServer
{
    public static class Server
    {                
        private delegate void ServerAction(NamedPipeServerStream s);
        private delegate Task ServerActionAsync(NamedPipeServerStream s);
        /// <summary>
        /// Command names are matched exactly by the dictionary's default comparer, and this
        /// synchronous table is checked before the async one.
        /// </summary>
        private static Dictionary<string, ServerAction> AvailableSynchronousCommands = new Dictionary<string, ServerAction>
        {
            {"Mapper", RASMapper.Start }, {"GenerateMesh", GenerateMesh.Start}, 
            {"ImportMetRasterData", ImportMetData.Start}, {"StreamGeometry", GeometryStreamer.Start},
            {"StreamResult", ResultStreamer.Start}, {"ReadHDF5", ReadHDF5.Start},
            {"GenerateTerrain", GenerateTerrain.Start}
        };

        private static Dictionary<string, ServerActionAsync> AvailableAsyncCommands = new Dictionary<string, ServerActionAsync>
        {
            {"StreamResultAsync", ResultStreamerAsync.Start}, {"StreamHDF5Async", H5StreamerAsync.Start}
        };

        /// <summary>
        /// A single-threaded apartment is needed for the Windows Forms window that the Mapper
        /// command runs on this thread.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            try
            {                
                if (!ParseArgs(args, out string pipeName, out string command)) 
                {                    
                    Usage(); 
                    return;
                }

                // Wait blocks until the command finishes, and a handler's exception arrives
                // wrapped in an AggregateException whose message is printed after the usage text.
                IssueCommand(pipeName, command).Wait();
            }
            catch(Exception ex)
            {                
                Usage();
                Console.Error.WriteLine(ex.Message + Environment.NewLine + ex.StackTrace);
            }            
        }

        private static bool ParseArgs(string[] args, out string pipeName, out string command)
        {
            pipeName = "";
            command = "";
            foreach (string s in args)
            {
                // Each argument is a two-character switch, one separator and a value, and
                // Substring(3) skips the separator: "-c=GenerateMesh" gives command
                // "GenerateMesh".
                if (s.Length < 4)
                {
                    Console.WriteLine($"Argument not recognized: {s}");
                    continue;
                }
                if (s.Substring(0,2) == "-c")
                {
                    command = s.Substring(3);
                }
                else if(s.Substring(0,2) == "-n")
                {
                    pipeName = s.Substring(3);
                }
                else
                {
                    Console.WriteLine($"Argument not recognized: {s}");
                    continue;
                }
            }
            // Both values are required, and a repeated switch keeps its last value.
            return !string.IsNullOrEmpty(pipeName) && !string.IsNullOrEmpty(command);
        }

        private static void Usage()
        {
            Console.WriteLine("PipeServer.exe -c=COMMAND -n=NAME" +
                Environment.NewLine + "COMMAND: Server operation - e.g. \'MeshGen\'" +
                Environment.NewLine + "NAME: Pipe name for client connection - must be unique.");                        
        }

        /// <summary>
        /// The streaming handlers call this before opening any file.
        /// </summary>
        public static void SetupTestingUtilityCode()
        {
            RasMapperLib.SharedData.IsTestingUtility = true;
            RasMapperLib.SharedData.ListenForSourceFileChanges = false;
        }

        private static async Task IssueCommand(string pipeName, string command)
        {            
            Console.WriteLine($"Pipe Name: {pipeName}");
            Console.WriteLine($"Command: {command}");
            
            if (AvailableSynchronousCommands.TryGetValue(command, out var sAction))
            {
                using (NamedPipeServerStream server = Pipe.StartServerWaitConnection(pipeName))
                {
                    sAction.Invoke(server);
                }
                Console.WriteLine($"Server Disposed.");
            }
            else if(AvailableAsyncCommands.TryGetValue(command, out var aAction))
            {
                using (NamedPipeServerStream server = Pipe.StartAsyncServerWaitConnection(pipeName))
                {                    
                    await aAction.Invoke(server);
                }

                Console.WriteLine($"Server Disposed.");
            }
            else
            {                
                Console.WriteLine("Command not recognized.");
            }
        }


        /// <summary>
        /// Ties this server's lifetime to its parent process; when no parent is found, the server
        /// keeps running on its own.
        /// </summary>
        public static void StartSelfKillerThread()
        {
            Process parent;
            // Mono's performance counters give no creating process id (0), so no parent is found there.
            try { parent = Process.GetCurrentProcess().Parent(); } catch (ArgumentException) { parent = null; }
            if (parent == null)
            {
                return;
            }
            // Exited is raised only once EnableRaisingEvents is set.
            parent.EnableRaisingEvents = true;
            parent.Exited += Parent_Exited;
        }

        private static void Parent_Exited(object sender, EventArgs e)
        {
            Process.GetCurrentProcess().Kill();
        }

        /// <summary>
        /// Reads a 4-byte length, then that many ASCII bytes. For example, on a little-endian
        /// machine the bytes 04 00 00 00 followed by "exit" return "exit". A first read that does
        /// not return exactly 4 bytes yields "", which callers treat as the end of the session. A
        /// length larger than bufSize makes ReadAsync throw.
        /// </summary>
        public static async Task<string> TryReadStringAsync(NamedPipeServerStream server, int bufSize = 1024)
        {
            byte[] filenameBuf = new byte[bufSize];            
            var enc = new System.Text.ASCIIEncoding();
            
            int rx = await server.ReadAsync(filenameBuf, 0, 4);
            if (rx != 4)
            {
                return "";
            }
            
            var len = System.BitConverter.ToInt32(filenameBuf, 0);
            await server.ReadAsync(filenameBuf, 0, len);
            return enc.GetString(filenameBuf, 0, len);
        }
    }
}
