/*
 * Receives progress from another process over a named pipe. The constructor starts a
 * BackgroundWorker that connects as a client and reads strings while the pipe stays connected.
 * Lines of the form "Progress=<int>" become progress reports and all other lines become Status
 * messages, and every event is raised on the worker's thread.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Systems;

namespace Utility.Progress
{
  public class NamedPipeProgressClient : ProgressReporter
  {
    public NamedPipeProgressClient(string pipeName)
    {
      BackgroundWorker worker = new BackgroundWorker();
      worker.DoWork += ListenStream;
      worker.RunWorkerAsync(pipeName);
    }

    private void ListenStream(object sender, DoWorkEventArgs e)
    {
      // Any exception ends the listener without a report.
      try
      {
        using (NamedPipeClientStream selfProgInPipe = new NamedPipeClientStream(e.Argument as string))
        {
          // Blocks until a server with this pipe name accepts the connection.
          selfProgInPipe.Connect();
          using (BinaryReader br = new BinaryReader(selfProgInPipe, Encoding.Default, true))
          {
            while (selfProgInPipe.IsConnected)
            {
              string line = Pipe.ReadString(br);
              if (line.StartsWith("Progress="))
              {
                string strInt = line.Substring("Progress=".Length);
                int newProg = 0;
                // A line like "Progress=abc" fails to parse and is passed on whole as a message.
                if (int.TryParse(strInt, out newProg))
                  ReportProgress(newProg);
                else
                  ReportMessage(line);
              }
              else
              {
                ReportMessage(line);
              }
            }
          }
        }
      }
      catch (Exception)
      {
      }
    }
  }
}
