/*
 * Watches the time of the user's last input, calling one callback when the user becomes idle and
 * another when input resumes. A single non-repeating timer drives it: each tick runs the check for
 * the current mode and then rearms the timer. In idle mode the timer is aimed at the moment the
 * idle threshold would be reached. Once idle, the mode flips to activity mode, which polls at a
 * fixed interval until input newer than the saved snapshot appears, then flips back. Start arms
 * the first tick, and Stop halts rescheduling.
 */
using Microsoft.CSharp;
using System;
using System.Timers;
using System.Windows;

namespace ElriZa.Services
{
    public class IdleTimeDetectionService
    {
        private readonly LastInputTimeService _lastInputTimeService;
        private readonly Action _notifyOnIdleAction;
        private readonly Action _notifyOnActivityAction;
        private readonly double _idleTimeIntervalMs;
        private readonly double _activityDetectionIntervalMs;
        private readonly Logging.ILogger _logger;

        /// <summary>
        /// Snapshot of the last input: refreshed on every idle check, but held fixed in activity
        /// mode so new input can be measured against it.
        /// </summary>
        private LastInputInfo _lastInputInfo;
        private enum DetectionMode { IdleTime, Activity }
        private DetectionMode _mode;
        private Timer _timer;
        private bool _isRunning;

        public IdleTimeDetectionService(Action notifyOnIdleAction, Action notifyOnActivityAction, double idleTimeInMilliseconds, double activityDetectionIntervalMs)
        {
            _logger = Logging.LoggerFactory.Create<IdleTimeDetectionService>();
            _notifyOnIdleAction = notifyOnIdleAction;
            _notifyOnActivityAction = notifyOnActivityAction;
            _idleTimeIntervalMs = idleTimeInMilliseconds;
            _activityDetectionIntervalMs = activityDetectionIntervalMs;
            _mode = DetectionMode.IdleTime;

            _lastInputTimeService = new LastInputTimeService();
            _isRunning = false;
        }

        private void Timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // A tick already queued when Stop ran exits here, so it neither detects nor rearms the
            // timer.
            if(!_isRunning)
            {
                return;
            }

            try
            {
                switch (_mode)
                {
                    case DetectionMode.IdleTime:
                        DetectIdleTime();
                        break;
                    case DetectionMode.Activity:
                        DetectActivity();
                        break;
                }
            }
            catch(Exception ex)
            {
                _logger.Error(ex, $"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME][Idle Detection] Error:{ex.Message}");
            }
            finally
            {
                // AutoReset is off, so the timer only fires again if rearmed here; the finally
                // keeps polling alive after an error in a check or a callback.
                SetTimer();
            }
        }

        private void DetectIdleTime()
        {
            _lastInputInfo = _lastInputTimeService.GetLastInputInfo();
            var idleTimeMs = DateTime.Now.Subtract(_lastInputInfo.LastInputTime).TotalMilliseconds;
            if (idleTimeMs >= _idleTimeIntervalMs)
            {
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME][Idle Detection] Idle time detected : idle for:{idleTimeMs} ms, last {_lastInputInfo.InputType} input:{_lastInputInfo.LastInputTime:hh:mm:ss.ff}");
                // The mode changes before the callback so the SetTimer in Timer_Elapsed picks the
                // activity interval next.
                _mode = DetectionMode.Activity;
                _notifyOnIdleAction.Invoke();
            }
            else
            {
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME][Idle Detection] Idle time NOT detected : idle only for:{idleTimeMs} ms, last {_lastInputInfo.InputType} input:{_lastInputInfo.LastInputTime:hh:mm:ss.ff}");
            }
        }

        private void DetectActivity()
        {
            var lastInputInfo = _lastInputTimeService.GetLastInputInfo();
            // Input counts as activity only when it is more than 500 ms later than the snapshot
            // from idle mode; a new input time 400 ms after the snapshot is ignored.
            if (lastInputInfo.LastInputTime.Subtract(_lastInputInfo.LastInputTime).TotalMilliseconds > 500)
            {
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME][Idle Detection] Activity detected : last {lastInputInfo.InputType} input:{lastInputInfo.LastInputTime:hh:mm:ss.ff}");
                _lastInputInfo = lastInputInfo;
                _mode = DetectionMode.IdleTime;
                _notifyOnActivityAction.Invoke();
            }
        }

        private void SetTimer()
        {
            if (_timer == null)
            {
                _timer = new Timer();
                _timer.AutoReset = false;
                _timer.Elapsed += Timer_Elapsed;
            }

            switch (_mode)
            {
                case DetectionMode.IdleTime:
                    var idleForMs = DateTime.Now.Subtract(_lastInputInfo.LastInputTime).TotalMilliseconds;
                    // Example: a 60000 ms threshold after 45000 ms idle gives 15000 ms, so the
                    // check lands when the threshold is reached; after 70000 ms idle it gives
                    // -10000, so the full threshold is used and the interval stays positive.
                    var timerInterval = _idleTimeIntervalMs - (idleForMs);
                    _timer.Interval = (timerInterval) > 0 ? timerInterval : _idleTimeIntervalMs;
                    break;
                case DetectionMode.Activity:
                    _timer.Interval = _activityDetectionIntervalMs;
                    break;
            }
            _timer.Start();
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME][Idle Detection] Next {_mode} detection in {_timer.Interval} ms, last {_lastInputInfo.InputType} input:{_lastInputInfo.LastInputTime:hh:mm:ss.ff}");
        }


        public void Start()
        {
            if(_isRunning) { return; }

            _mode = DetectionMode.IdleTime;
            // Treating now as the last input makes the first check fire after the full threshold.
            _lastInputInfo = new LastInputInfo() { LastInputTime = DateTime.Now };
            _isRunning = true;
            SetTimer();
        }

        public void Stop()
        {
            _isRunning = false;
            // The timer is stopped but kept, so a later Start rearms the same instance.
            _timer?.Stop();
        }

        ~IdleTimeDetectionService()
        {
            _timer?.Stop();
            _timer?.Dispose();
        }

    }
}
