/*
 * Base progress reporter. ReportProgress and ReportMessage first call virtual hooks for
 * subclasses, then raise events, and they track the last progress value, the message count, task
 * nesting and cancellation. Helper methods build ActionProgressReporter children whose callbacks
 * feed back into this instance, either rescaling progress, rewriting messages or thinning updates.
 * ListenTo subscribes this instance to another reporter's events. Static factories return
 * ready-made console and string sinks.
 */
using System;
using System.Diagnostics;
using System.Text;

namespace Utility.Progress
{
  // Summary:
  //     Provides an System.IProgress<T> that invokes callbacks for each reported progress
  //     value.
  public class ProgressReporter : System.IProgress<int>
  {
    #region builtins
    public ProgressReporter() : base() { }
    /// <summary>
    /// When a callback is given, CancelRequested asks the callback instead of the local flag, so
    /// RequestCancel no longer affects the result.
    /// </summary>
    public ProgressReporter(Func<bool> isCancelRequested) : base()
    {
      this._isCancelRequested = isCancelRequested;
    }
    /// <summary>
    /// Maps the child's range onto part of this one. With start 50 and fraction 0.5, a child value
    /// of 40 reports 50 + 20 = 70, and the cast truncates any fraction. The child asks this
    /// reporter for cancellation.
    /// </summary>
    public ActionProgressReporter WithProgressModifier(int startProgressValue, float fractionOfTotal)
    {
      return new ActionProgressReporter(i => this.ReportProgress((int)(startProgressValue + (i * fractionOfTotal))), ReportMessage, () => CancelRequested);
    }
    public Action<int> AsAction()
    {
      return delegate (int i) { this.ReportProgress(i); };
    }

    /// <summary>
    /// A space is added between prefix, message and suffix when missing, so prefix "Tile" with
    /// message "done" gives "Tile done". A null or empty prefix or suffix adds nothing.
    /// </summary>
    public ActionProgressReporter WithMessageModifier(string prefix, string suffix)
    {
      if (!string.IsNullOrEmpty(prefix))
      {
        if (!prefix.EndsWith(" "))
        {
          prefix = prefix + " ";
        }
      }
      if (!string.IsNullOrEmpty(suffix))
      {
        if (!suffix.StartsWith(" "))
        {
          suffix = " " + suffix;
        }
      }
      return new ActionProgressReporter(ReportProgress, (msg, msgType) => ReportMessage(prefix + msg + suffix, msgType));
    }

    public ActionProgressReporter WithMessageModifier(Func<string, MessageType, string> modifier)
    {
      return new ActionProgressReporter(ReportProgress, (msg, msgType) => ReportMessage(modifier(msg, msgType), msgType));
    }

    /// <summary>
    /// Subscribes this reporter to the child's events, which fire after the child's own hooks, and
    /// returns the child so calls can be chained.
    /// </summary>
    public T ListenTo<T>(T reporter) where T : ProgressReporter
    {
      reporter.MessageReported += (m, mt) => ReportMessage(m, mt);
      reporter.ProgressReported += (p) => ReportProgress(p);
      return reporter;
    }
    public T ListenWith<T>() where T : ProgressReporter, new()
    {
      T reporter = new T();
      return ListenTo<T>(reporter);
    }
    public ConsoleProgressParser ListenToConsole()
    {
      return ListenTo<ConsoleProgressParser>(new ConsoleProgressParser());
    }
    public GDALConsoleProgressParser ListenToGDALConsole()
    {
      return ListenTo(new GDALConsoleProgressParser());
    }
    #endregion

    #region Event Handlers

    public event ProgressReportedEventHandler ProgressReported;

    public event MessageReportedEventHandler MessageReported;

    #endregion

    #region Reportings

    /// <summary>
    /// Routes IProgress&lt;int&gt; reports through ReportProgress so they get the same duplicate
    /// filtering.
    /// </summary>
    void IProgress<int>.Report(int value)
    {
      ReportProgress(value);
    }

    public void ReportProgress(int prog)
    {
      // Repeated values are dropped. _prevProg starts at int.MinValue, so the first report always
      // passes.
      if (_prevProg == prog)
        return;

      // The hook runs before _prevProg is updated, so during the hook MostRecentProgress still
      // holds the previous value. LimitProgress depends on this.
      OnProgressReported(prog);
      this._prevProg = prog;
      ProgressReported?.Invoke(prog);
    }

    protected virtual void OnProgressReported(int prog)
    {

    }

    public void ReportMessage(string msg, MessageType msgType = MessageType.Status)
    {
      OnMessageReported(msg, msgType);
      MessageReported?.Invoke(msg, msgType);
      // The counters change only after hooks and handlers run, so a TaskStart handler still sees
      // the level from before the task.
      this.MessageCount++;
      if (msgType == MessageType.TaskStart)
        this.CurrentTaskLevel++;
      if (msgType == MessageType.TaskEnd)
        this.CurrentTaskLevel--;
    }

    protected virtual void OnMessageReported(string msg, MessageType msgType = MessageType.Status)
    {

    }

    public void ReportExternalProcess(Process p)
    {
      _externalProcess = p;
      OnExternalProcessReported(p);
    }

    protected virtual void OnExternalProcessReported(Process p)
    {
    }

    #endregion

    #region State & Properties

    int _prevProg = int.MinValue;
    string _prevMsg = "";
    MessageType _prevMsgType = MessageType.Status;
    protected int MostRecentProgress { get { return this._prevProg; } }
    protected string MostRecentMessage { get { return this._prevMsg; } }
    protected MessageType MostRecentMessageType { get { return this._prevMsgType; } }
    public int MessageCount { get; private set; }
    public int CurrentTaskLevel { get; private set; }
    Process _externalProcess;
    protected Process ExternalProcess { get { return _externalProcess; } }
    Func<bool> _isCancelRequested;
    public bool CancelRequested { get => _isCancelRequested == null ? _cancelRequested : _isCancelRequested(); }
    bool _cancelRequested = false;
    public void RequestCancel()
    {
      _cancelRequested = true;
    }
    public void ClearCancellationRequest()
    {
      _cancelRequested = false;
    }

    #endregion

    #region extensions
    public void ReportError(string msg)
    {
      ReportMessage(msg, MessageType.FatalError);
    }

    public void ReportWarning(string msg)
    {
      ReportMessage(msg, MessageType.Warning);
    }
    /// <summary>
    /// The progress call may be skipped as a duplicate, but the message is always reported.
    /// </summary>
    public void Report(int progress, string msg, MessageType msgType)
    {
      ReportProgress(progress);
      ReportMessage(msg, msgType);
    }

    /// <summary>
    /// If task throws, the exception propagates with no TaskEnd message, which leaves
    /// CurrentTaskLevel one higher.
    /// </summary>
    public virtual void TimedTask(string taskName, Action task)
    {
      Stopwatch sw = Stopwatch.StartNew();
      ReportMessage(taskName, MessageType.TaskStart);
      task();
      ReportMessage(taskName, MessageType.TaskEnd);
    }

    /// <summary>
    /// Returns a child whose progress reaches this reporter only at multiples of everyNPercent,
    /// which must be nonzero. With a step of 10, a first report of 37 sends 30. Moving from 23 to
    /// 57 sends 30, 40 and 50 in turn. Falling back from 57 to 12 sends just 10.
    /// </summary>
    public ActionProgressReporter LimitProgress(int everyNPercent)
    {
      return new ActionProgressReporter(
        delegate (ProgressReporter pr, int prog)
        {
          // A negative value includes the initial int.MinValue, which the child holds before its
          // first report.
          if (pr.MostRecentProgress < 0)
          {
            ReportProgress((prog / everyNPercent) * everyNPercent); // floor prog to something that is a multiple of everyNPercent, floor entire value!
            return;
          }
          int pastProg = pr.MostRecentProgress / everyNPercent;
          int nextProg = prog / everyNPercent;
          if (nextProg != pastProg)
          {
            if (nextProg < pastProg)
            {
              ReportProgress(nextProg * everyNPercent);
            }
            else
            {
              for (int i = pastProg + 1; i <= nextProg; i++)
              {
                ReportProgress(i * everyNPercent);
              }
            }
          }
        }, (msg, msgType) => ReportMessage(msg, msgType));
    }
    #endregion

    #region commons

    public static ProgressReporter None()
    {
      return new ProgressReporter();
    }
    public static ActionProgressReporter ConsoleWrite()
    {
      return new ActionProgressReporter(prog => Console.WriteLine("PROGRESS=" + prog), (msg, msgType) => { if (msgType == MessageType.FatalError) Console.Error.WriteLine(msg); else if (msgType == MessageType.Warning) Console.WriteLine("WARNING: " + msg); else Console.WriteLine(msg); });
    }
    /// <summary>
    /// Prints progress as a fraction of one, so 45 becomes 0.45.
    /// </summary>
    public static ActionProgressReporter ConsoleWriteFraction()
    {
      return new ActionProgressReporter(prog => Console.WriteLine("PROGRESS=" + (prog / 100f)), (msg, msgType) => { if (msgType == MessageType.FatalError) Console.Error.WriteLine(msg); else if (msgType == MessageType.Warning) Console.WriteLine("WARNING: " + msg); else Console.WriteLine(msg); });
    }
    public static ActionProgressReporter ConsoleWriteRasParseable()
    {
      // Prints the same fraction, but prefixes fatal errors with "ERROR: " and prefixes task
      // starts and status lines with "LAYER=".
      return new ActionProgressReporter(prog => Console.WriteLine("PROGRESS=" + (prog / 100f)), (msg, msgType) => { if (msgType == MessageType.FatalError) Console.Error.WriteLine("ERROR: " + msg); else if (msgType == MessageType.Warning) Console.WriteLine("WARNING: " + msg); else if (msgType == MessageType.TaskStart || msgType == MessageType.Status) Console.WriteLine("LAYER=" + msg); else Console.WriteLine(msg); });
    }
    public static ActionProgressReporter DebugPrint()
    {
      return new ActionProgressReporter(prog => { }, (msg, msgType) => { if (msgType != MessageType.FatalError) { } });
    }
    /// <summary>
    /// Appends every message as a line, with a prefix for errors and warnings, and discards
    /// progress.
    /// </summary>
    public static ActionProgressReporter BuildString(StringBuilder sb)
    {
      return new ActionProgressReporter(prog => { }, (msg, msgType) => { string s = ""; if (msgType == MessageType.FatalError) s = "ERROR: "; else if (msgType == MessageType.Warning) s = "WARNING: "; sb.AppendLine(s + msg); });
    }

    #endregion
  }
}
