/*
 * Keeps one shared manager that owns an IdleTimeDetectionService and a periodic check timer, and
 * tracks which document or email has focus. Initialize must run first; until then the Set methods
 * return without storing anything. Giving focus to a document or email starts the service, and
 * clearing focus stops it. For documents flagged by IsTalveRexument, a resume check reads the
 * dynamic Document's timer fields and, if its timer is paused, publishes restart and state-changed
 * events through the shared Prism event aggregator.
 */
using Prism.Events;
using System;
using System.Threading;

namespace ElriZa.Services
{
    public class IdleDetectionServiceManager
    {
        private readonly Logging.ILogger _logger;
        private bool _hasBeenInitialized;
        /// <summary>
        /// Created by Initialize; each re-initialization disposes the previous timer before
        /// replacing it. Its callbacks run on thread-pool threads and read the same Document and
        /// IsTalveRexument that the Set methods write.
        /// </summary>
        private Timer _documentStateCheckTimer;
        private IdleTimeDetectionService _service;
        public bool HasBeenInitialized { get => _hasBeenInitialized; set => _hasBeenInitialized = value; }

        private IdleDetectionServiceManager()
        {
            _logger = Logging.LoggerFactory.Create<IdleDetectionServiceManager>();
        }

        private static IdleDetectionServiceManager instance = null;
        private static readonly object padlock = new object();

        public static IdleDetectionServiceManager Instance
        {
            get
            {
                // Every read takes the lock, so concurrent first reads still create only one
                // instance.
                lock (padlock)
                {
                    if (instance == null)
                    {
                        instance = new IdleDetectionServiceManager();
                    }
                    return instance;
                }
            }
        }

        public void Initialize(Action notifyOnIdleAction, Action notifyOnActivityAction, double idleTimeInMilliseconds, double activityDetectionIntervalMs)
        {
            // A second call stops the existing service before a new one replaces it.
            if (_hasBeenInitialized)
            {
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] Already initialized, stopping IdleTimeDetectionService.");
                _service.Stop();
            }
            try
            {
                _hasBeenInitialized = true;
                _service = new IdleTimeDetectionService(notifyOnIdleAction, notifyOnActivityAction, idleTimeInMilliseconds, activityDetectionIntervalMs);
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] Idle detection initialized: idleTime:{idleTimeInMilliseconds} ms, activityDetection:{activityDetectionIntervalMs} ms");
                _service.Start();
                // The check timer fires at once and then once per activity interval; for example,
                // 5000 ms gives a check immediately and then one every five seconds.
                StartPeriodicDocumentStateCheck(activityDetectionIntervalMs);
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "[AUTOTIME] [Idle Detection] Cannot start IdleTimeDetectionService.");
                throw;
            }
        }

        private string _activeDocumentWindowName;
        public string ActiveDocumentWindowName => _activeDocumentWindowName;
        /// <summary>
        /// Dynamic, so members such as IsTimerPaused and TimeEntry.Elapsed are bound at run time; a
        /// missing member throws inside the try blocks below, where it is logged.
        /// </summary>
        public dynamic Document { get; set; }
        public bool IsTalveRexument { get; set; }

        /// <summary>
        /// Clears through SetActiveDocument with a null document and an empty name, which stops the
        /// service.
        /// </summary>
        public void ClearActiveDocument(bool allowsAutoTimeDetection = false)
        {
            SetActiveDocument(false, null, string.Empty);
        }

        public void SetActiveDocument(bool isTalveRexument, dynamic document, string activeDocumentWindowName)
        {
            if (!HasBeenInitialized)
            {
                return;
            }
            IsTalveRexument = isTalveRexument;
            Document = document;
            _activeDocumentWindowName = activeDocumentWindowName;

            // A null or empty name means no document window has focus. The stored state is already
            // cleared, and the service stops instead of running the resume check.
            if (string.IsNullOrEmpty(activeDocumentWindowName))
            {
                _service.Stop();
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] No Document Window has focus.");
                return;
            }
            // Runs the check once with auto-resume on, so a paused timer on the newly focused
            // document is restarted before idle detection starts.
            PeriodicDocumentStateCheck(true);
            _service.Start();
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] ACTIVEWINDOWDOCUMENTNAME: {activeDocumentWindowName}, IsTalveRexument: {isTalveRexument}");
        }

        private string _entryIdOrDocumentId;
        public string EntryIdOrDocumentId => _entryIdOrDocumentId;

        public void ClearActiveEmail()
        {
            SetActiveEmail(null, string.Empty, string.Empty, false);
        }

        public void SetActiveEmail(dynamic email, string emailName, string entryIdOrDocumentId, bool isMatterBased)
        {
            if (!HasBeenInitialized)
            {
                return;
            }
            // Shares Document with the document path but leaves IsTalveRexument as it is, so a true
            // value left by an earlier document still lets the state check read this object.
            Document = email;
            _activeDocumentWindowName = emailName;
            _entryIdOrDocumentId = entryIdOrDocumentId;

            // Focus is judged by the entry id, not the name: an empty id stops the service even
            // when a name is given.
            if (string.IsNullOrEmpty(entryIdOrDocumentId))
            {
                _service.Stop();
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] No Email Window has focus. IsMatterBased:{isMatterBased}");
                return;
            }
            _service.Start();
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] ACTIVEWINDOWEMAILNAME: {emailName}, IsMatterBased:{isMatterBased}");
        }

        private void StartPeriodicDocumentStateCheck(double intervalMs)
        {
            if (_documentStateCheckTimer != null)
            {
                _documentStateCheckTimer.Dispose();
            }

            // The discard ignores the timer's state object. The callback passes no argument, so
            // periodic checks run with auto-resume off.
            _documentStateCheckTimer = new Timer(_ => PeriodicDocumentStateCheck(), null, TimeSpan.Zero, TimeSpan.FromMilliseconds(intervalMs));
        }

        private void PeriodicDocumentStateCheck(bool autoResumeWithoutPeriodicCheck = false)
        {
            // Only a non-null Document is checked, and only while IsTalveRexument is true; email
            // focus leaves that flag as it was.
            if (!IsTalveRexument || Document == null)
            {
                return;
            }
            try
            {
                if (Document.IsTimerPaused)
                {
                    // Only the call from SetActiveDocument passes true; periodic timer calls reach
                    // the else branch and just log.
                    if (autoResumeWithoutPeriodicCheck)
                    {
                        if (EventAggregatorService.Instance == null)
                        {
                            EventAggregatorService.Initialize(new EventAggregator());
                        }

                        var eventAggregator = EventAggregatorService.Instance;
                        var timerRestartEvent = eventAggregator.GetEvent<EventAggregatorService.RestartTimerEvent>();
                        // Copies the document's running flag, last-update time and elapsed time,
                        // so subscribers can resume from them.
                        var timerPayload = new EventAggregatorService.TimerRestartPayload
                        {
                            IsTimerRunning = Document.IsTimerRunning,
                            TimerLastUpdatedAt = Document.TimerLastUpdatedAt,
                            ElapsedTime = Document.TimeEntry.Elapsed
                        };
                        timerRestartEvent.Publish(timerPayload);

                        var timerStateChangedEvent = eventAggregator.GetEvent<EventAggregatorService.TimerStateChangedEvent>();
                        // Then announces the timer as running, not cancelled and not manually
                        // paused, tagged with source Tab and the document's staff id.
                        var timerStateChangedPayload = new EventAggregatorService.TimerStateChangedPayload
                        {
                            IsTimerRunning = true,
                            Source = "Tab",
                            ElapsedTime = Document.TimeEntry.Elapsed,
                            IsTimerInCancelState = false,
                            IsManuallyPaused = false,
                            TimeRecordingStaffId = Document.StaffGUID.ToString()
                        };
                        timerStateChangedEvent.Publish(timerStateChangedPayload);
                    }
                    else
                    {
                        _logger.Debug("TimerLastUpdatedAt is not initialized.");
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "[AUTOTIME] Error during periodic document state check.");
            }
        }
        public void PauseAutoTimer(dynamic talveRexument)
        {
            // Stores the argument before checking, so a null argument clears Document and returns
            // with nothing published. IsTalveRexument still comes from the last SetActiveDocument
            // call.
            Document = talveRexument;
            if (!IsTalveRexument || Document == null)
            {
                return;
            }
            try
            {
                // Pause the timer
                if (EventAggregatorService.Instance == null)
                {
                    EventAggregatorService.Initialize(new EventAggregator());
                }

                var eventAggregator = EventAggregatorService.Instance;
                var timerPausedEvent = eventAggregator.GetEvent<EventAggregatorService.TimerStateChangedEvent>();
                // A pause is sent as a state change with IsTimerRunning false and the current
                // elapsed time; no restart payload is sent.
                var timerPausedPayload = new EventAggregatorService.TimerStateChangedPayload
                {
                    IsTimerRunning = false,
                    IsTimerInCancelState = false,
                    ElapsedTime = Document.TimeEntry.Elapsed,
                    Source = "Tab"
                };
                timerPausedEvent.Publish(timerPausedPayload);
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "[AUTOTIME] Error while pausing the timer: The document is not in focus.");
            }


        }


    }
}
