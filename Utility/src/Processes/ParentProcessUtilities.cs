using System;
using System.Runtime.InteropServices;

namespace Utility.Processes
{
    /// <summary>
    /// A utility class to determine a process parent.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct ParentProcessUtilities
    {
        // These members must match PROCESS_BASIC_INFORMATION
        internal IntPtr Reserved1;
        /// <summary>
        /// Field order and count mirror the native structure and must not change. Marshalling
        /// depends on this sequential layout.
        /// </summary>
        internal IntPtr PebBaseAddress;
        internal IntPtr Reserved2_0;
        internal IntPtr Reserved2_1;
        internal IntPtr UniqueProcessId;
        /// <summary>
        /// Holds the parent process ID after the call fills it.
        /// </summary>
        internal IntPtr InheritedFromUniqueProcessId;

        /// <summary>
        /// Returns an NTSTATUS code, where 0 means success. Pass the struct's marshalled size as
        /// the length.
        /// </summary>
        [DllImport("ntdll.dll")]
        public static extern int NtQueryInformationProcess(IntPtr processHandle, int processInformationClass, ref ParentProcessUtilities processInformation, int processInformationLength, out int returnLength);
    }
}
