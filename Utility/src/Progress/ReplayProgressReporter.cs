/*
 * Records every progress value and message it receives, in order, and can later send that same
 * sequence to another reporter; Reset starts a new empty recording.
 */
using System;
using System.Collections.Generic;

namespace Utility.Progress
{
	public class ReplayProgressReporter : ProgressReporter
	{
		protected override void OnProgressReported(int prog)
		{
			_reports.Add(prog);
		}

		protected override void OnMessageReported(string msg, MessageType msgType = MessageType.Status)
		{
			_reports.Add(new System.Tuple<string, MessageType>(msg, msgType));
		}

		public void Replay(ProgressReporter other)
		{
			for (int i = 0; i < _reports.Count; i++)
			{
				object item = _reports[i];
				// Items are told apart by type: an int is a progress value, and a string and
				// message-type tuple is a message.
				if (item is int prog)
				{
					other.ReportProgress(prog);
				} else if (item is System.Tuple<string, MessageType> tuple)
				{
					other.ReportMessage(tuple.Item1, tuple.Item2);
				}
			}
		}

		public void Reset()
		{
			_reports = new List<object>();
		}

		private List<object> _reports = new List<object>();
	}
}
