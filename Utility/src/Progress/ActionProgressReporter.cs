/*
 * Adapts delegates into a ProgressReporter. The base ReportProgress and ReportMessage do their
 * duplicate filtering and counting, then call the overridden hooks, which pass each value on to
 * the callbacks given at construction. The helper methods on ProgressReporter build these objects
 * as children whose callbacks feed a parent reporter.
 */
using System;

namespace Utility.Progress
{
  public class ActionProgressReporter : ProgressReporter
  {
    readonly Action<int> _reportProgAction;
    /// <summary>
    /// Set only by the second constructor. It receives this reporter, so the callback can read the
    /// reporter's previous progress, as LimitProgress does.
    /// </summary>
    readonly Action<ProgressReporter, int> _otherAction;
    readonly Action<string, MessageType> _reportMsgAction;

    public ActionProgressReporter(Action<int> reportProgress, Action<string, MessageType> reportMessage) : base()
    {
      _reportProgAction = reportProgress;
      _reportMsgAction = reportMessage;
    }

    public ActionProgressReporter(Action<ProgressReporter, int> reportProgress, Action<string, MessageType> reportMessage) : base()
    {
      _otherAction = reportProgress;
      _reportMsgAction = reportMessage;
    }

    public ActionProgressReporter(Action<int> reportProgress, Action<string, MessageType> reportMessage, Func<bool> isCancelRequested) : base(isCancelRequested)
    {
      _reportProgAction = reportProgress;
      _reportMsgAction = reportMessage;
    }

    protected override void OnProgressReported(int prog)
    {
      // Each constructor sets only one of the two progress callbacks, so at most one of these
      // branches runs.
      if (_reportProgAction != null)
      {
        _reportProgAction?.Invoke(prog);
      }
      else if (_otherAction != null)
      {
        _otherAction?.Invoke(this, prog);
      }
    }

    protected override void OnMessageReported(string msg, MessageType msgType = MessageType.Status)
    {
      _reportMsgAction?.Invoke(msg, msgType);
    }
  }
}
