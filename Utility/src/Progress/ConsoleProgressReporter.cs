/*
 * Writes progress and messages to the console, sending fatal errors to standard error and
 * prefixing warnings. A flag records whether the last line written was progress. In overwrite mode
 * this lets a run of progress updates keep replacing one line instead of scrolling.
 */
using System;

namespace Utility.Progress
{
  public class ConsoleProgressReporter : ProgressReporter
  {
    private bool _lastMsgWasProgress;
    private bool _progOverwritesLine;

    /// <param name="progressOverwritesLine">
    /// If true, consecutive progress updates overwrite each other on the console.
    /// </param>
    public ConsoleProgressReporter(bool progressOverwritesLine)
    {
      _progOverwritesLine = progressOverwritesLine;
    }

    protected override void OnProgressReported(int prog)
    {
      base.OnProgressReported(prog);

      string s = "Progress: " + prog + "%";

      if (_progOverwritesLine)
      {
        // WriteLine left the cursor below the previous progress line, so this branch steps up,
        // blanks that row and rewrites it in place. Any message written in between resets the
        // flag, so the next progress starts a fresh line.
        if (_lastMsgWasProgress)
        {
          JumpUpOneLine();
          ClearCurrentConsoleLine();
          Console.WriteLine(s);
        }
        else
        {
          Console.WriteLine(s);
        }
      }
      else
      {
        Console.WriteLine(s);
      }

      _lastMsgWasProgress = true;
    }

    protected override void OnMessageReported(string msg, MessageType msgType = MessageType.Status)
    {
      base.OnMessageReported(msg, msgType);

      if (msgType == MessageType.FatalError)
        Console.Error.WriteLine(msg);
      else if (msgType == MessageType.Warning)
        Console.WriteLine("WARNING: " + msg);
      else
        Console.WriteLine(msg);

      _lastMsgWasProgress = false;
    }

    private static void JumpUpOneLine()
    {
      Console.SetCursorPosition(0, Console.CursorTop - 1);
    }

    /// <summary>
    /// Writing a full buffer width of spaces can wrap the cursor onto the next row, so the saved
    /// row is restored afterwards.
    /// </summary>
    private static void ClearCurrentConsoleLine()
    {
      int currentLineCursor = Console.CursorTop;
      Console.SetCursorPosition(0, Console.CursorTop);
      Console.Write(new string(' ', Console.BufferWidth));
      Console.SetCursorPosition(0, currentLineCursor);
    }
  }
}
