/*
 * Checks how Client prepares the PipeServer launch and how it fails when the server file is
 * absent, by pointing the static OverrideServerDirectory at a fresh temporary folder. Because that
 * setting is static, Dispose resets it to null for later tests before deleting the folder.
 */
using System;
using System.IO;
using Xunit;

namespace PipeClient.Tests
{
    public class ClientTests : IDisposable
    {
        readonly string _dir = Path.Combine(Path.GetTempPath(), "pipeclienttest_" + Guid.NewGuid().ToString("N"));

        public ClientTests() { Directory.CreateDirectory(_dir); }

        public void Dispose()
        {
            Client.OverrideServerDirectory = null;
            Directory.Delete(_dir, true);
        }

        [Fact]
        public void ServerIsStartedWithCommandAndPipeNameAndNoWindow()
        {
            // An empty file with the server's name is enough here, since the test only inspects
            // the StartInfo.
            File.WriteAllText(Path.Combine(_dir, Client.ServerExeName), "");
            Client.OverrideServerDirectory = _dir;
            Client.ShowServerConsoleWindow = false;

            var si = Client.GetServerProcess("pipe-1", Utility.Systems.Pipe.PipeCommands.ReadHDF5).StartInfo;

            Assert.Equal(Path.Combine(_dir, "PipeServer.exe"), si.FileName);
            // -c carries the command name and -n the pipe name.
            Assert.Equal("-c=ReadHDF5 -n=pipe-1", si.Arguments);
            Assert.True(si.CreateNoWindow);
            Assert.False(si.UseShellExecute);
        }

        [Fact]
        public void MissingServerFailsBeforeAnythingStarts()
        {
            Client.OverrideServerDirectory = _dir;
            // The folder holds no server file, so Launch throws and the message names the path it
            // looked for.
            var ex = Assert.Throws<Exception>(() => ReadHDF5.Launch("plan.p01.hdf", "/Results"));
            Assert.Contains(Path.Combine(_dir, "PipeServer.exe"), ex.Message);
        }
    }
}
