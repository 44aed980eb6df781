/*
 * Lets code observe a ProgressReporter's events without being handed its reporting methods.
 * ProgressListener subscribes to a reporter and re-raises each progress value and message through
 * its own events.
 */
using System;

namespace Utility.Progress
{
  public abstract class ProgressListenerBase
  {
    public event ProgressReportedEventHandler ProgressReported;
    public event MessageReportedEventHandler MessageReported;

    protected void OnProgressReported(int prog)
    {
      ProgressReported?.Invoke(prog);
    }

    protected void OnMessageReported(string msg, MessageType msgType)
    {
      MessageReported?.Invoke(msg, msgType);
    }

    protected ProgressListenerBase() { }
  }

  public class ProgressListener : ProgressListenerBase
  {
    public ProgressListener(ProgressReporter reporter)
    {
      reporter.ProgressReported += (p) => OnProgressReported(p);
      reporter.MessageReported += (msg, msgType) => OnMessageReported(msg, msgType);
    }
  }
}
