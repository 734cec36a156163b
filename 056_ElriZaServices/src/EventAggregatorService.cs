/*
 * Holds one process-wide Prism event aggregator and defines the timer events and payloads
 * published through it. Initialize must run before Instance is read, or Instance returns null. A
 * later Initialize call replaces the shared aggregator for every caller.
 */
using System;
using Prism.Events;

namespace ElriZa.Services
{
    public static class EventAggregatorService
    {
        private static IEventAggregator _eventAggregator;

        public static void Initialize(IEventAggregator eventAggregator)
        {
            _eventAggregator = eventAggregator;
        }

        public static IEventAggregator Instance => _eventAggregator;

        public enum RibbonAction
        {
            Pause,
            Resume
        }

        public enum TimerStateSource
        {
            Tab,
            Ribbon
        }

        /// <summary>
        /// Published with the running flag, last update time and elapsed time, so a timer can be
        /// restarted from a known state.
        /// </summary>
        public class RestartTimerEvent : PubSubEvent<TimerRestartPayload>
        {
        }

        public class TimerStateChangedEvent : PubSubEvent<TimerStateChangedPayload>
        {
        }

        public class TimerRestartPayload
        {
            public bool IsTimerRunning { get; set; }
            public DateTime TimerLastUpdatedAt { get; set; }
            public TimeSpan ElapsedTime { get; set; }
        }

        public class TimerStateChangedPayload
        {
            public bool IsTimerRunning { get; set; }
            public bool IsManuallyPaused { get; set; }
            /// <summary>
            /// Plain string rather than the TimerStateSource enum, so publishers and subscribers
            /// must agree on the text.
            /// </summary>
            public string Source { get; set; }
            public TimeSpan ElapsedTime { get; set; }
            public TimeSpan OriginalElapsedTimeWhenPaused { get; set; }
            public bool IsTimerInCancelState { get; set; }
            public string TimeRecordingStaffId { get; set; }
        }
    }
}
