using System;
using System.Threading;
using System.Windows.Threading;
using ElriZa.Robin.AutoTimeActivityProperties;
using ElriZa.Services;
using Prism.Events;
using Xunit;

namespace ElriZa.Robin.Tests
{
    /// <summary>
    /// The auto-time panel's view model, run on this thread's dispatcher as the panel runs on the
    /// UI thread: its clock ticks each second.
    /// </summary>
    [Collection("host")]
    public class AutoTimeActivityTests
    {
        public AutoTimeActivityTests(RobinHost host)
        {
            if (EventAggregatorService.Instance is null)
            {
                EventAggregatorService.Initialize(new EventAggregator());
            }
        }

        // Mono's WindowsBase has no DispatcherSynchronizationContext: awaits come back to the
        // dispatcher through this one, as they do on the UI thread.
        private class DispatcherContext : SynchronizationContext
        {
            private readonly Dispatcher _dispatcher = Dispatcher.CurrentDispatcher;

            public override void Post(SendOrPostCallback callback, object state) => _dispatcher.BeginInvoke(DispatcherPriority.Normal, callback, state);
        }

        private static void Wait(double seconds)
        {
            var frame = new DispatcherFrame();
            var timer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(seconds) };
            timer.Tick += (sender, e) => { timer.Stop(); frame.Continue = false; };
            timer.Start();
            Dispatcher.PushFrame(frame);
        }

        [Fact]
        public void Hours_typed_while_the_clock_runs_are_kept_and_the_clock_runs_on_from_them()
        {
            var testContext = SynchronizationContext.Current;
            SynchronizationContext.SetSynchronizationContext(new DispatcherContext());
            try
            {
                var panel = new AutoTimeActivityUserControlViewModel(new Context { IsTimerRunning = true, TimeElapsed = TimeSpan.FromMinutes(10) });
                Wait(1.5);

                panel.Hours = "02";
                panel.KeyUpCommand.Execute();
                Wait(3.5);

                Assert.Equal("02", panel.Hours);
                Assert.Equal("10", panel.Minutes);
                var seconds = int.Parse(panel.Seconds);
                Wait(1.5);
                Assert.NotEqual(seconds, int.Parse(panel.Seconds));
            }
            finally
            {
                SynchronizationContext.SetSynchronizationContext(testContext);
            }
        }
    }
}
