/*
 * Finds a process's parent through Windows performance counters. The Process counter category
 * names instances by process name plus "#n" for duplicates, so FindIndexedProcessName tries each
 * suffix until the instance's ID Process value equals the pid. Parent then reads that instance's
 * Creating Process ID counter and looks up the process with that id.
 */
using System.Diagnostics;

namespace Utility.Extensions
{
	public static class ProcessExtensions
	{
		private static string FindIndexedProcessName(int pid)
		{
			var processName = Process.GetProcessById(pid).ProcessName;
			var processesByName = Process.GetProcessesByName(processName);
			string processIndexdName = null;

			for (var index = 0; index < processesByName.Length; index++)
			{
				processIndexdName = index == 0 ? processName : processName + "#" + index;
				var processId = new PerformanceCounter("Process", "ID Process", processIndexdName);
				if ((int)processId.NextValue() == pid)
				{
					return processIndexdName;
				}
			}

			// If no instance matches, the last name tried is returned, or null when no process has
			// that name.
			return processIndexdName;
		}

		private static Process FindPidFromIndexedProcessName(string indexedProcessName)
		{
			var parentId = new PerformanceCounter("Process", "Creating Process ID", indexedProcessName);
			// GetProcessById throws if no running process has the parent's id.
			return Process.GetProcessById((int)parentId.NextValue());
		}

		public static Process Parent(this Process process)
		{
			return FindPidFromIndexedProcessName(FindIndexedProcessName(process.Id));
		}

	}
}
