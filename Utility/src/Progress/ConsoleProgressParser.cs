/*
 * Collects a process's output one character at a time. Every character goes into the
 * StandardOutText or StandardErrorText transcript. A separate per-stream line buffer gathers text
 * until a carriage return or line feed arrives, and the finished line is then reported as a
 * message: Status for standard output, FatalError for standard error.
 */
using System;
using System.Text;

namespace Utility.Progress
{
  public class ConsoleProgressParser : ProgressReporter
  {
    public virtual void ReportStdOut(char c)
    {
      this.StandardOutText.Append(c);
      ReportLineIfComplete(c, this._stdOutLine, MessageType.Status);
    }

    public virtual void ReportStdErr(char c)
    {
      this.StandardErrorText.Append(c);
      ReportLineIfComplete(c, this._stdErrLine, MessageType.FatalError);
    }

    private void ReportLineIfComplete(char c, StringBuilder sb, MessageType msgType)
    {
      // For a CR LF pair, the second break finds an empty line buffer, so only one message is
      // sent, and blank lines are never reported.
      if (c == '\r' || c == '\n')
      {
        string s = sb.ToString();
        if (s.Length > 0)
          ReportMessage(s, msgType);
        sb.Clear();
      }
      else
      {
        sb.Append(c);
      }

    }

    /// <summary>
    /// Clears both transcripts and any partial lines, but leaves the reporter's counters and last
    /// progress unchanged.
    /// </summary>
    public void Reset()
    {
      this.StandardOutText.Clear();
      this.StandardErrorText.Clear();
      this._stdOutLine.Clear();
      this._stdErrLine.Clear();
    }

    protected static void ClearCurrentConsoleLine()
    {
      int currentLineCursor = Console.CursorTop;
      Console.SetCursorPosition(0, Console.CursorTop);
      Console.Write(new string(' ', Console.BufferWidth));
      Console.SetCursorPosition(0, currentLineCursor);
    }

    public StringBuilder StandardOutText = new StringBuilder();
    public StringBuilder StandardErrorText = new StringBuilder();
    private StringBuilder _stdOutLine = new StringBuilder();
    private StringBuilder _stdErrLine = new StringBuilder();
  }
}
