using System;
using System.Threading;
using System.Threading.Tasks;

namespace ElriZa.Services.Utils
{
    /// <summary>
    /// Runs an async method to completion from synchronous code (add-in event handlers) on a
    /// pool thread, so a captured UI context cannot deadlock it; the first inner exception is
    /// rethrown.
    /// </summary>
    public static class AsyncUtil
    {
        private static readonly TaskFactory _taskFactory = new TaskFactory(CancellationToken.None,
            TaskCreationOptions.None, TaskContinuationOptions.None, TaskScheduler.Default);

        public static TResult RunSync<TResult>(Func<Task<TResult>> func)
        {
            return _taskFactory.StartNew(func).Unwrap().GetAwaiter().GetResult();
        }

        public static void RunSync(Func<Task> func)
        {
            _taskFactory.StartNew(func).Unwrap().GetAwaiter().GetResult();
        }
    }
}
