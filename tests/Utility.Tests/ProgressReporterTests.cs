/*
 * Tests for the progress reporters and the process helper. The reporter tests check how a wrapped
 * reporter rescales progress, prefixes messages and shares task level and cancellation with its
 * caller. The last test checks that ProcessHelper returns when a child writes heavily to both
 * output streams.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Utility.Processes;
using Utility.Progress;
using Xunit;

namespace Utility.Tests
{
    public class ProgressReporterTests
    {
        [Fact]
        public void MessagesFractionsAndCancelPassFromStepToCaller()
        {
            var progress = new List<int>();
            var messages = new List<string>();
            var caller = new ActionProgressReporter(progress.Add, (msg, type) => messages.Add(type + ":" + msg));

            // The second half of a job: its own 0..100 maps onto 50..100 of the caller's.
            var step = caller.WithProgressModifier(50, 0.5f);
            // Step progress p becomes 50 + 0.5p: 0 → 50, 40 → 70, 100 → 100; the repeated 40 is
            // not passed on again.
            step.ReportProgress(0);
            step.ReportProgress(40);
            step.ReportProgress(40);
            step.ReportProgress(100);
            step.ReportMessage("Writing tiles", MessageType.TaskStart);
            step.ReportError("Disk full");
            // The prefix is joined to the message with a space.
            caller.WithMessageModifier("Terrain:", "").ReportWarning("no projection");

            Assert.Equal(new[] { 50, 70, 100 }, progress);
            Assert.Equal(new[] { "TaskStart:Writing tiles", "FatalError:Disk full", "Warning:Terrain: no projection" }, messages);
            // The TaskStart sent through the step raises the caller's own task level.
            Assert.Equal(1, caller.CurrentTaskLevel);

            Assert.False(step.CancelRequested);
            // Cancellation set on the caller is seen through the step, and clearing it clears it
            // there too.
            caller.RequestCancel();
            Assert.True(step.CancelRequested);
            caller.ClearCancellationRequest();
            Assert.False(step.CancelRequested);
        }

        [Fact]
        public void LimitProgressPassesEveryStepOnceInOrder()
        {
            var progress = new List<int>();
            var caller = new ActionProgressReporter(progress.Add, null);
            // Trace: 3 → 0; 7 adds nothing; 12 → 10; 45 fills in 20, 30, 40; 46 adds nothing; 38 →
            // 30; 100 fills in 40 up to 100.
            var limited = caller.LimitProgress(10);
            foreach (int p in new[] { 3, 7, 12, 45, 46, 38, 100 })
                limited.ReportProgress(p);
            Assert.Equal(new[] { 0, 10, 20, 30, 40, 30, 40, 50, 60, 70, 80, 90, 100 }, progress);
        }

        [Fact]
        public void ProcessWithoutReporterEndsThoughItWritesMoreThanAPipeHolds()
        {
            // About 1 MB on each stream, far more than a pipe buffer holds.
            string args = "-c \"seq 150000; seq 150000 >&2\"";
            // Run is synchronous, so it runs on a task to apply the 30 s limit; hanging here would
            // mean the unread streams blocked the child.
            Assert.True(Task.Run(() => ProcessHelper.Run("sh", args)).Wait(30000), "Run did not return");
            Assert.True(ProcessHelper.RunAsync("sh", args).Wait(30000), "RunAsync did not complete");
        }
    }
}
