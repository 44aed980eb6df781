using Utility.Progress;
using System;
using System.Threading.Tasks;

namespace Utility.Core.Async
{
    /// <summary>
    /// Runs a work delegate on the thread pool so that only the latest request reaches the success
    /// callback. The flags are plain fields with no locking, so DoWork should be called from a
    /// single thread, such as a UI thread.
    /// </summary>
    public class AsyncInvokeOnceHelper<T>
    {
        private bool _threadIsRunning;
        private bool _runningThreadOutOfDate;
        public readonly ProgressReporter Reporter;
        private readonly Action<ProgressReporter> _doWork;
        private readonly Action _onSuccess;



        private readonly Func<ProgressReporter, T> _doWork2;
        private readonly Action<T> _onSuccess2;






        /// <summary>
        /// Action-based constructors leave the Func delegate null, so DoWork takes the DoWork1
        /// path.
        /// </summary>
        public AsyncInvokeOnceHelper(Action<ProgressReporter> doWork, Action onSuccess)
        {
            _doWork = doWork;
            _onSuccess = onSuccess;
            Reporter = new ProgressReporter();
        }
        public AsyncInvokeOnceHelper(Action<ProgressReporter> doWork, Action onSuccess, ProgressReporter reporter)
        {
            _doWork = doWork;
            _onSuccess = onSuccess;
            Reporter = reporter;
        }
        /// <summary>
        /// With these constructors _doWork is null, so DoWork takes the DoWork2 path.
        /// </summary>
        public AsyncInvokeOnceHelper(Func<ProgressReporter, T> doWork, Action<T> onSuccess)
        {
            _doWork2 = doWork;
            _onSuccess2 = onSuccess;
            Reporter = new ProgressReporter();
        }
        public AsyncInvokeOnceHelper(Func<ProgressReporter, T> doWork, Action<T> onSuccess, ProgressReporter reporter)
        {
            _doWork2 = doWork;
            _onSuccess2 = onSuccess;
            Reporter = reporter;
        }







        public async Task DoWork()
        {
            if (_doWork != null)
            {
                await DoWork1();
            }
            else
            {
                await DoWork2();
            }
        }

        private async Task DoWork1()
        {
            if (_threadIsRunning)
            {
                //if the thread is already running, don't start a new thread.
                //Instead, cancel the existing thread, and then rerun this method.
                //This is a pretty heavy-handed approache, and could be optimized to just cancel
                //the running task, but honestly, I use this class a lot, and I don't want to go down
                //that rabbithole right now. This isn't meant to be a robust system.
                Reporter.RequestCancel();
                // Marks the running pass as stale. When it returns, its result is dropped and the
                // work reruns once, however many requests came in meanwhile.
                _runningThreadOutOfDate = true;
                return;
            }

            // Clears any cancel left over from a superseded pass, so the fresh run does not stop
            // at once.
            Reporter.ClearCancellationRequest();
            _threadIsRunning = true;
            _runningThreadOutOfDate = false;
            try
            {
                await Task.Run(() =>
                {
                    _doWork(Reporter);
                });
            }
            finally
            {
                // Cleared even if the work throws, so a later call can start a fresh pass.
                _threadIsRunning = false;
            }

            if (!_runningThreadOutOfDate)
            {
                _onSuccess?.Invoke();
            }
            else
            {
                // The rerun clears the stale flag, so it ends in one success callback unless
                // another request arrives first.
                await DoWork1();
            }
        }




        private async Task DoWork2()
        {
            if (_threadIsRunning)
            {
                //if the thread is already running, don't start a new thread.
                //Instead, cancel the existing thread, and then rerun this method.
                //This is a pretty heavy-handed approache, and could be optimized to just cancel
                //the running task, but honestly, I use this class a lot, and I don't want to go down
                //that rabbithole right now. This isn't meant to be a robust system.
                Reporter.RequestCancel();
                _runningThreadOutOfDate = true;
                return;
            }

            Reporter.ClearCancellationRequest();
            _threadIsRunning = true;
            _runningThreadOutOfDate = false;
            // A result from a pass that was superseded is thrown away, and onSuccess only sees a
            // result from an up-to-date pass.
            T res;
            try
            {
                res = await Task.Run<T>(() =>
                {
                    return _doWork2(Reporter);
                });
            }
            finally
            {
                _threadIsRunning = false;
            }

            if (!_runningThreadOutOfDate)
            {
                _onSuccess2?.Invoke(res);
            }
            else
            {
                await DoWork2();
            }
        }







    }
}
