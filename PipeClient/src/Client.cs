/*
 * Starts a separate server executable and connects to it over a named pipe whose name is passed to
 * the server in its command-line arguments. Every StartRemoteServer variant builds the process
 * with GetServerProcess, starts it, then waits for the pipe connection. The variants differ only
 * in what happens next: some hand the stream to a callback and dispose it afterwards, some return
 * the open stream, some report the process id, and some wait for the server to exit. The static
 * ShowServerConsoleWindow and OverrideServerDirectory settings are read each time GetServerProcess
 * runs, so they take effect only if set before a launch.
 */
using System;
using System.IO;
using System.Reflection;
using System.Diagnostics;
using Utility.Systems;
using Utility.Files;
using System.IO.Pipes;

namespace PipeClient
{
    public static class Client
    {
        // This is client code. It connects to the server process. The executable for the server is PipeServer.exe.
        // Some calling app will have this project as a library and use the functions here.

        public static bool ShowServerConsoleWindow;

        /// <summary>
        /// Joined with the chosen directory in GetServerProcess; a missing file makes the launch
        /// throw before any process is created.
        /// </summary>
        public const string ServerExeName = "PipeServer.exe";
        /// <summary>
        /// When null or empty, the directory of the executing assembly is used instead.
        /// </summary>
        public static string OverrideServerDirectory;


        #region Server Startup

        //blocking usings
        public static void StartRemoteServer(string name, string cmd, Action<NamedPipeClientStream> InitiateClient)
        {
            // Passes true, so this call returns only after the server process has exited.
            StartRemoteServer(name, cmd, true, InitiateClient);
        }

        public static void StartRemoteServer(string name, string cmd, bool blockUntilExit, Action<NamedPipeClientStream> InitiateClient)
        {
            Process server = GetServerProcess(name, cmd);
            server.Start();
            // Connection waits until the started server opens the pipe; the stream is disposed as
            // soon as the callback returns, before any wait on the server.
            using (NamedPipeClientStream client = Pipe.StartClientWaitConnection(name))
            {
                InitiateClient(client);
            }

            // With false, the method returns right after the callback finishes and the pipe is
            // closed, while the server may still be running.
            if (blockUntilExit)
            {
                server.WaitForExit();
            }
        }

        public static void StartRemoteServer(string name, string cmd, Action<NamedPipeClientStream> InitiateClient, out int procID)
        {
            Process server = GetServerProcess(name, cmd);
            server.Start();
            using (NamedPipeClientStream client = Pipe.StartClientWaitConnection(name))
            {
                InitiateClient(client);
            }

            // The id is read only after the callback has returned and the pipe is closed.
            procID = server.Id;
        }

        public static T StartRemoteServer<T>(string name, string cmd, Func<NamedPipeClientStream, T> InitiateClient)
        {
            Process server = GetServerProcess(name, cmd);
            server.Start();

            T retValue;
            using (NamedPipeClientStream client = Pipe.StartClientWaitConnection(name))
            {
                retValue = InitiateClient(client);
            }

            // The callback's result is returned only after the server has exited, so callers block
            // for the whole server run.
            server.WaitForExit();
            return retValue;
        }

        public static NamedPipeClientStream StartRemoteServer(string name, string cmd)
        {
            Process server = GetServerProcess(name, cmd);
            server.Start();

            // The caller owns the returned stream and must dispose it; the server is not waited
            // on.
            return Pipe.StartClientWaitConnection(name);
        }

        public static NamedPipeClientStream StartRemoteServer(string name, string cmd, out int PID)
        {
            Process server = GetServerProcess(name, cmd);
            server.Start();
            // The id is taken right after start, before the connection is made.
            PID = server.Id;

            return Pipe.StartClientWaitConnection(name);
        }


        //to allow "Async" on the server side WaitForConnection
        public static NamedPipeClientStream StartRemoteAsyncServer(string name, string cmd, out int PID)
        {
            Process server = GetServerProcess(name, cmd);
            server.Start();
            PID = server.Id;

            return Pipe.StartAsyncClientWaitConnection(name);
        }

        public static Process GetServerProcess(string name, string cmd)
        {
            string location;

            if (string.IsNullOrEmpty(OverrideServerDirectory))
            {
                location = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                Console.WriteLine("Current executing assembly Folder: " + location);
            }
            else
            {
                location = OverrideServerDirectory;
                Console.WriteLine("Server directory manual override: " + location);
            }

            var exe = Path.Combine(location, ServerExeName);
            // The existence check uses the long-path helper and throws a plain Exception naming
            // the full path.
            if (!Paths.FileExistsLong(exe))
            {
                throw new Exception("Server " + exe + " was not found.");
            }

            Console.WriteLine("Server: " + exe);


            var process = new Process();
            // The server's arguments are built from the command and the pipe name, which tells the
            // server which pipe to open.
            var si = new ProcessStartInfo(exe, Pipe.FormatArgs(cmd, name));

            process.StartInfo = si;
            // CreateNoWindow only takes effect with UseShellExecute off; when the window is
            // wanted, both are left at their defaults.
            if (!ShowServerConsoleWindow)
            {
                si.UseShellExecute = false;
                si.CreateNoWindow = true;
            }

            return process;
        }
        #endregion
    }

   

}
