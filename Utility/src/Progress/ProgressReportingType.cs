/*
 * Lists where progress is reported: the console, shared data messages, a popup window, or nowhere.
 */
namespace Utility.Progress
{
    public enum ProgressReportingType
    {
        ConsoleWriteline,
        SharedDataReportMessage,
        PopupWindow,
        None
    }
}
