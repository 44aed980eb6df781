/*
 * Starts an action on a BackgroundWorker, optionally running a callback when it completes, and
 * returns the already-started worker.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Linq.Expressions;

namespace Utility.Processes
{
	internal static class BackgroundWorkerHelper
	{
		public static BackgroundWorker Run(Action work, Action whenDone = null)
		{
			var bw = new BackgroundWorker();
			bw.DoWork += (object ob, DoWorkEventArgs ev) => work();
			if (whenDone != null)
			{
				bw.RunWorkerCompleted += (object ob, RunWorkerCompletedEventArgs ev) => whenDone();
			}
			bw.RunWorkerAsync();
			return bw;
		}
	}
}
