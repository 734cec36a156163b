namespace BrataNia.Client.Sync.Helper
{
    using System;
    using System.Threading;
    using log4net;

    /// <summary>
    /// This class is mainly to share a same lock for many timers. Only one 
    /// operation between imports, exports, logouts, login, works at a time.
    /// </summary>
    public abstract class MutuallyExclusiveRecurringTask
    {
        private Timer _timer;
        private readonly object _syncRoot;
        protected readonly ILog Log;

        protected MutuallyExclusiveRecurringTask(object syncRoot)
        {
            if (syncRoot == null) throw new ArgumentNullException("syncRoot");
            _syncRoot = syncRoot;
            Log = LogManager.GetLogger(GetType().Name);
        }

        /// <summary>
        /// Only one import/export at a time
        /// </summary>  
        public void Execute(object state)
        {
            // A tick that finds the lock held is dropped and not retried, so a run can be lost.
            if (!Monitor.TryEnter(_syncRoot))
            {
                return;
            }
            try
            {
                DoTask(state);
            }
            catch(Exception e)
            {
                // Exceptions are logged and swallowed, so a failing task is not stopped and keeps
                // running on later ticks.
                Log.Error(e);
            }
            finally
            {
                Monitor.Exit(_syncRoot);
            }
        }

        protected virtual void DoTask(object state)
        {
        }

        /// <summary>
        /// Times are in milliseconds. Calling Start again reschedules the existing timer and does
        /// not create a second one.
        /// </summary>
        public MutuallyExclusiveRecurringTask Start(int dueTime, int interval)
        {
            if (_timer == null)
            {
                _timer = new Timer(Execute, null, dueTime, interval);
            }
            else
            {
                _timer.Change(dueTime, interval);
            }
            return this;
        }

        public MutuallyExclusiveRecurringTask Stop()
        {
            // An infinite due time halts the timer without firing Execute again. Stop throws if Start was never
            // called.
            _timer.Change(Timeout.Infinite, Timeout.Infinite);
            return this;
        }

        public void Dispose()
        {
            _timer.Dispose();
        }
    }
}
