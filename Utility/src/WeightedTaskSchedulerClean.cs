using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;


namespace Utility
{
    public class WeightedTask : Task
    {
        /// <summary>
        /// Always at least 1, because the constructor rejects smaller values.
        /// </summary>
        readonly int _weight = 1;

        public int Weight { get { return _weight; } }

        public WeightedTask(Action action, int weight) : base(action)
        {
            if (weight < 1) throw new ArgumentOutOfRangeException("weight");
            _weight = weight;
        }
    }

    public class WeightedTaskScheduler : TaskScheduler
    {
        /// <summary>
        /// Per-thread flag that is set while a pool thread drains this scheduler's queue; inlining
        /// is allowed only on such threads. It must have no initializer, because an initializer
        /// would run on one thread only.
        /// </summary>
        [ThreadStatic]
        static bool _currentThreadIsProcessingItems;

        //Task descendants set themselves apart by 
        //supplying an additional weight associated
        //with each task.

        /// <summary>
        /// The maximum concurrency level allowed by this scheduler. 
        /// </summary>
        readonly int _maxDegreeOfParallelism;
        readonly int _maxWeight;

        //The list of tasks to be executed. 
        readonly LinkedList<Task> _tasks = new LinkedList<Task>();

        //Indicates whether the scheduler is currently processing work items.
        int _delegatesQueuedOrRunning;
        int _runningDelegateWeightSum;

        bool _shouldQuitWeightEngine;

        ManualResetEvent _wakeUpEngine = new ManualResetEvent(false);
        List<WaitHandle> _waitHandles;

        Dictionary<Task, WaitHandle> _waitHandle2 = new Dictionary<Task, WaitHandle>();

        ManualResetEvent _taskCompleted = new ManualResetEvent(false);

        public override sealed int MaximumConcurrencyLevel { get { return _maxDegreeOfParallelism; } }

        public WeightedTaskScheduler(int maxWeight)
        {
            if (maxWeight < 1) throw new ArgumentOutOfRangeException("maxWeight");

            // With int.MaxValue as the cap, QueueTask posts a pool work item for every queued
            // task.
            _maxDegreeOfParallelism = int.MaxValue;
            _maxWeight = maxWeight;
        }

        protected sealed override void QueueTask(Task task)
        {
            // _tasks also guards _delegatesQueuedOrRunning. Workers decrement it under the same
            // lock when they find the queue empty.
            lock (_tasks)
            {
                var wTask = task as WeightedTask;
                if (wTask != null)
                {
                    var taskWeight = wTask.Weight;
                }
                
                _tasks.AddLast(task);

                if (_delegatesQueuedOrRunning < _maxDegreeOfParallelism)
                {
                    ++_delegatesQueuedOrRunning;
                    NotifyThreadPoolOfPendingWork();
                }
            }
        }

        private void AllocateThread(Task t, int weight)
        {
            var theWaitHandle = new ManualResetEvent(false);

            ThreadPool.UnsafeQueueUserWorkItem(_ =>
            {
                _currentThreadIsProcessingItems = true;
                try
                {
                    Task item;
                    lock (_tasks)
                    {
                        // When there are no more items to be processed,
                        // note that we're done processing, and get out.
                        if (_tasks.Count == 0)
                        {
                            --_delegatesQueuedOrRunning;
                            return;
                        }

                        // Get the next item from the queue
                        item = _tasks.First.Value;
                        _tasks.RemoveFirst();
                    }

                    // Execute the task we pulled out of the queue
                    TryExecuteTask(item);
                }
                // We're done processing items on the current thread
                finally
                { _currentThreadIsProcessingItems = false; }

                theWaitHandle.Set();

            }, null);
        }

        private void OnTaskCompleted()
        {

        }

        // Inform the ThreadPool that there's work to be executed for this scheduler.
        private void NotifyThreadPoolOfPendingWork()
        {
            // UnsafeQueueUserWorkItem does not flow the caller's execution context. Each task runs
            // under its own captured context through TryExecuteTask.
            ThreadPool.UnsafeQueueUserWorkItem(_ =>
                {
                    // Note that the current thread is now processing work items.
                    // This is necessary to enable inlining of tasks into this thread.
                    _currentThreadIsProcessingItems = true;
                    try
                    {
                        // Process all available items in the queue.
                        while (true)
                        {
                            Task item;
                            // Dequeue under the lock but execute outside it, so other threads can
                            // queue, dequeue or inline while a task runs.
                            lock (_tasks)
                            {
                                // When there are no more items to be processed,
                                // note that we're done processing, and get out.
                                if (_tasks.Count == 0)
                                {
                                    // The decrement happens under the same lock as QueueTask's
                                    // check, so a task queued just after this exit still gets a
                                    // worker.
                                    --_delegatesQueuedOrRunning;
                                    break;
                                }

                                // Get the next item from the queue
                                item = _tasks.First.Value;
                                _tasks.RemoveFirst();
                            }

                            // Execute the task we pulled out of the queue
                            TryExecuteTask(item);
                        }
                    }
                    // We're done processing items on the current thread
                    finally { 
                        _currentThreadIsProcessingItems = false;
                        
                    }
                }, null);
        }

        //Attempt to execute the task on the current thread, 
        //if it's not already been queued to a thread... 
        protected sealed override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
        {
            // If this thread isn't already processing a task, we don't support inlining this task.
            //If it's currently not being processed, Execute it on the thread
            //currently requesting execution.
            //If it's been queued to a thread and this thread is processing 
            //tasks, remove it from the queue and execute it too
            if (!_currentThreadIsProcessingItems) return false;

            // A previously queued task must be removed from the queue first. If TryDequeue fails,
            // a worker already has the task and it is left to that worker.
            return taskWasPreviouslyQueued ?
                // NOTE: The call to TryExecuteTask will handle errors
                // appropriately, so we can just return the return value.

                TryDequeue(task) && TryExecuteTask(task)
                :
                TryExecuteTask(task);
        }

        //Attempt to remove a previously scheduled task from the scheduler. 
        //This is successful only in the case where we're removing from the queue.
        protected sealed override bool TryDequeue(Task task)
        {
            // LinkedList.Remove scans the list, so this takes time linear in the queue length.
            lock (_tasks) return _tasks.Remove(task);
        }

        //Helps to debug the construct beacuse we can inspect the scheduled tasks.
        protected sealed override IEnumerable<Task> GetScheduledTasks()
        {
            bool lockTaken = false;
            try
            {
                // Debuggers call this. It does not wait for the lock and throws
                // NotSupportedException when the lock is busy, which debuggers treat as the list
                // being unavailable.
                Monitor.TryEnter(_tasks, ref lockTaken);
                if (lockTaken) return _tasks;
                else throw new NotSupportedException();
            }
            finally
            {
                if (lockTaken) Monitor.Exit(_tasks);
            }
        }
    }
}
