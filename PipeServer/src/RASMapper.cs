/*
 * Opens the mapper window for a project on the client's request. It reads the project file and
 * window title, asks the shared RasMapperCom to show the mapper, and runs a message loop on the
 * shared form. Only after that form closes does it disconnect and dispose the pipe.
 */
using RasMapperLib;
using System.IO.Pipes;
using System.Windows.Forms;
using Utility.Systems;

namespace PipeServer
{
    public static class RASMapper
    {
        public static void Start(NamedPipeServerStream server)
        {
            using (System.IO.BinaryReader br = new System.IO.BinaryReader(server, System.Text.Encoding.Default, true))
            using (System.IO.BinaryWriter bw = new System.IO.BinaryWriter(server, System.Text.Encoding.Default, true))
            {
                string projectFile = Pipe.ReadString(br);
                string windowTitle = Pipe.ReadString(br);

                RASMapperCom rmc = new RASMapperCom();
                SharedData.RasMapperCom.ShowRasMapper(projectFile, windowTitle);

                Application.Run(SharedData.RasMapper);
            }

            server.Disconnect();
            server.Dispose();
        }
    }
}
