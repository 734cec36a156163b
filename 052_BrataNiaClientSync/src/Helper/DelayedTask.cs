/*
 * Runs an action once, on the thread pool, after a delay given in seconds, unless Cancel comes
 * first. Cancel stops the wait, blocks until the task has ended, then disposes the token source
 * and the task.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace BrataNia.Client.Sync.Helper
{
    public class DelayedTask
    {
        private readonly Task _task;
        private readonly CancellationTokenSource _source = new CancellationTokenSource();
        private readonly object _taskLock = new object();

        public DelayedTask(Action action, double seconds)
        {
            _task = Task.Run(async () =>
            {
                await Task.Delay(TimeSpan.FromSeconds(seconds), _source.Token);
                action();
            }, _source.Token);
        }

        public void Cancel()
        {
            lock (_taskLock)
            {
                // The lock and this check turn every Cancel after the first into a no-op.
                if (_source.IsCancellationRequested) return;
                _source.Cancel();
                try
                {
                    // If the action is already running, this waits for it to return; a cancelled
                    // delay surfaces as an AggregateException, which is swallowed.
                    _task.Wait();
                }
                catch (AggregateException) { }
                finally
                {
                    _source.Dispose();
                    _task.Dispose();
                }
            }
        }
    }
}
