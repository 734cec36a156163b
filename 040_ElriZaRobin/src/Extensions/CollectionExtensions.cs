using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Threading;

namespace ElriZa.Robin
{
    /// <summary>
    /// Small helpers the view models use on collections and tasks.
    /// </summary>
    public static class CollectionExtensions
    {
        /// <summary>
        /// Adds the items one by one, so a bound view sees each addition.
        /// </summary>
        public static void AddRange<T>(this ObservableCollection<T> collection, IEnumerable<T> items)
        {
            foreach (var item in items)
            {
                collection.Add(item);
            }
        }

        /// <summary>
        /// Waits for the task and rethrows its first exception. On a WPF UI thread the dispatcher
        /// keeps running meanwhile, so continuations the task posts back to this thread can run
        /// instead of deadlocking.
        /// </summary>
        public static void Await(this Task task)
        {
            if (!task.IsCompleted && SynchronizationContext.Current is DispatcherSynchronizationContext)
            {
                var frame = new DispatcherFrame();
                task.ContinueWith(_ => frame.Continue = false, TaskScheduler.Default);
                Dispatcher.PushFrame(frame);
            }
            task.GetAwaiter().GetResult();
        }
    }
}
