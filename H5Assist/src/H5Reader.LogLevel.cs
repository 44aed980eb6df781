using H5Assist.Identifiers;

namespace H5Assist
{
    public partial class H5Reader
    {
        /// <summary>
        /// The logging flags as LogType: WriteAttribute is the recording flag, SafetyChecks the safety checks.
        /// </summary>
        protected static LogType LogLevel => (LogType)(int)_log;
    }
}
