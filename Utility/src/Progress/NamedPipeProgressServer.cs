/*
 * Sends this reporter's progress and messages to a connected pipe client as strings. Progress is
 * written as "Progress=<n>" so the matching client can tell progress from messages. Before each
 * report, a client gets up to 10 ms to connect, and the report is dropped if none is connected.
 * Message types are not sent.
 */
using System;
using System.IO.Pipes;
using System.Text;
using Utility.Systems;

namespace Utility.Progress
{
  public class NamedPipeProgressServer : ProgressReporter, IDisposable
  {
    NamedPipeServerStream server;
    public NamedPipeProgressServer(string pipeName)
    {
      this.server = new NamedPipeServerStream(pipeName);
    }

    protected override void OnMessageReported(string msg, MessageType msgType = MessageType.Status)
    {
      base.OnMessageReported(msg, msgType);
      if (AttemptServerConnection())
      {
        // leaveOpen is true, so disposing the writer leaves the pipe open for the next report.
        using (var bw = new System.IO.BinaryWriter(server, Encoding.Default, true))
        {
          Pipe.WriteString(bw, msg);
        }
      }
    }

    protected override void OnProgressReported(int prog)
    {
      base.OnProgressReported(prog);
      if (AttemptServerConnection())
      {
        using (var bw = new System.IO.BinaryWriter(server, Encoding.Default, true))
        {
          Pipe.WriteString(bw, "Progress=" + prog);
        }
      }
    }

    private bool AttemptServerConnection()
    {
      if (!server.IsConnected)
      {
        server.WaitForConnectionAsync().Wait(10);
      }
      return server.IsConnected;
    }

    public void Dispose()
    {
      if (server.IsConnected)
        server.Disconnect();
      server.Dispose();
    }
  }
}
