using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace Utility
{
    /// <summary>
    /// Some static methods to help with parallel loop operations
    /// </summary>
    public static class Parallel
    {
        /// <summary>
        /// Default chunk length for SmartFor, in loop iterations.
        /// </summary>
        public const int DefaultLoopSize = 4000;

        /// <summary>
        /// Allows faster operation on loops, by splitting the loop into chunks that
        /// fit in L1 cache. This takes a loop of 'count' size, in single loops.
        /// This means that rather than Parallel.For(0, int.MaxValue) -- which
        /// splits int.MaxValue loops up; this does Parallel.For(0, int.MaxValue/LoopSize)
        /// which means the inner loop body process is called LoopSize times.
        /// 
        /// The L1 cache is 64-bytes, so (as long as the body doenst make a lot of copies)
        /// the operations in the inner loop should roughly equal 64 byte or less operations
        /// for maximum speed.
        /// </summary>
        /// <param name="count">Amount of elements to loop over</param>
        /// <param name="StartToEndSubLoop">Inner loop start to end, stride of 1 operation</param>
        /// <param name="loopSize">optional, amount of inner loop executions to do</param>
        public static void SmartFor(int count, Action<int, int> StartToEndSubLoop, int loopSize = DefaultLoopSize)
        {
            //count/loopSize == outer loop count; If the remainder is not zero, exec on the remainder as well
            int numLoops = (int)System.Math.Ceiling((double)count / (double)loopSize);
            // Ranges are inclusive. A count of 10000 with loopSize 4000 gives 3 chunks: 0–3999,
            // 4000–7999 and 8000–9999, the last clamped to last. A count of 0 gives no chunks and
            // no calls.
            int last = count - 1;
            // A single chunk runs on the calling thread without starting parallel work.
            if (numLoops == 1)
            {
                StartToEndSubLoop(0, count - 1);
            }
            else
            {
                System.Threading.Tasks.Parallel.For(0, numLoops, n =>
                {
                    var start = n * loopSize;
                    var end = (n + 1) * loopSize - 1;
                    if (end > last) end = last;
                    StartToEndSubLoop(start, end);
                });
            }

        }

        /// <summary>
        /// Limits the total thread tasks operating to a maximum amount
        /// Less traffic jamming
        /// </summary>
        /// <param name="tasks"></param>
        /// <param name="parallelLimitCount"></param>
        /// <returns></returns>
        public static async Task LimitAsyncLoadBalanced(IList<Task> tasks, int parallelLimitCount = 8)
        {
            //dot nothing case
            if (parallelLimitCount < 1)
                throw new ArgumentException("Parallel limit set too low.");

            int ctTotal = 0;

            // Exactly parallelLimitCount workers run. Each one atomically claims the next
            // unclaimed index, so every task runs exactly once. Tasks must not be started yet,
            // because RunSynchronously throws on a started task.
            Task[] actives = new Task[parallelLimitCount];
            for (int i = 0; i < parallelLimitCount; i++)
            {
                actives[i] = Task.Run(() =>
               {
                   while (true)
                   {
                       int arrIdx = Interlocked.Increment(ref ctTotal) - 1;
                       // Workers beyond the task count exit at once. A faulted task does not stop
                       // its worker; its exception stays on that task.
                       if (arrIdx >= tasks.Count) break;
                       tasks[arrIdx].RunSynchronously();
                   }
               });
            }

            await Task.WhenAll(actives);
        }

        /// <summary>
        /// Processes a given enumeration of tasks, but limits the total amount being processed at a time.
        /// 
        /// Warning -- this was a semi-failed experiment. It works, it does the job, however, it can be subject to a peculiar traffic jamming issue
        ///  If heterogenous tasks are passed in that have different (in any way) processing times, the pattern is not LRU. It is in fact, failing
        ///  to return task lanes to the pool for reuse in a timely manner. Because of that, it is O(n) + TimeOfWaiting on that stale thread
        /// </summary>
        /// <param name="NextTask"></param>
        /// <param name="parallelLimitCount"></param>
        /// <returns></returns>
        public static async Task LimitAsyncWorse(Func<IEnumerable<Task>> NextTask, int parallelLimitCount = 8)
        {
            //dot nothing case
            if (parallelLimitCount < 1)
                throw new ArgumentException("Parallel limit set too low.");

            int ctActive = 0;
            int ctTotal = 0;
            Task[] actives = new Task[parallelLimitCount];
            List<Task> asyncTasks = new List<Task>();

            foreach (var t in NextTask())
            {
                if (t == null) continue;

                // Tasks go round-robin into parallelLimitCount lanes, and each starts when the
                // previous task in its lane completes, faulted or not. With a limit of 2, tasks A,
                // B, C, D start A and B at once, then C after A and D after B. Null entries are
                // skipped and take no lane. Tasks must not be started yet.
                var idx = ctTotal % parallelLimitCount;

                if (actives[idx] == null)
                {
                    actives[idx] = t;
                    t.Start();
                    Interlocked.Increment(ref ctActive);
                }
                else
                {
                    actives[idx].ContinueWith((Task prevTask) =>
                    {
                        //The next spot in actives is equal to us, replace it so that we can start up
                        t.Start();
                        Interlocked.Increment(ref ctActive);
                    });

                    actives[idx] = t;
                }

                t.ContinueWith(tDone =>
                {
                    Interlocked.Decrement(ref ctActive);
                });

                asyncTasks.Add(t);
                ctTotal++;
            }

            await Task.WhenAll(asyncTasks);
        }

        public static ParallelOptions GetReasonableParallelOptions()
        {
            // At most 32 loop bodies run at once, whatever the core count.
            return new ParallelOptions() { MaxDegreeOfParallelism = 32 };
        }

        public static ParallelOptions FORCE_SERIAL_OPTIONS()
        {
            // A degree of 1 runs loop bodies one at a time.
            return new ParallelOptions() { MaxDegreeOfParallelism = 1 };
        }
    }
}
