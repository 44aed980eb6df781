/*
 * Writes messages to the console, indented by a fixed six spaces. Fatal errors go to standard
 * error, warnings get a prefix, and progress prints as PROGRESS= followed by the value.
 */
using System;

namespace Utility.Progress
{
	public class TabbedConsoleProgressReporter : ProgressReporter
	{
		public TabbedConsoleProgressReporter()
		{

		}

		protected override void OnMessageReported(string msg, MessageType msgType = MessageType.Status)
		{
			int level = CurrentTaskLevel;
			string tab = "      ";
			if (msgType == MessageType.FatalError)
			{
				Console.Error.WriteLine(tab + msg);
			} else if (msgType == MessageType.Warning)
			{
				Console.WriteLine(tab + "WARNING: " + msg);
			} else
			{
				Console.WriteLine(tab + msg);
			}
		}

		protected override void OnProgressReported(int prog)
		{
			Console.WriteLine("PROGRESS=" + prog);
		}
	}
}
