/*
 * Callback signatures for progress given as an int and for text messages tagged with a
 * MessageType.
 */
namespace Utility.Progress
{
    public delegate void ProgressReportedEventHandler(int prog);
    public delegate void MessageReportedEventHandler(string msg, MessageType msgType);
}
