/*
 * Keeps one process-wide collection of per-document time trackers, keyed by document name. A
 * document must first be registered with AddDocument, and StartTimeTracking and StopTimeTracking
 * then act only on registered names, returning false for any other name. Each tracker holds two
 * timers: TimeEntry is stopped but never reset here, while ActiveTimeStopwatch has its elapsed
 * time saved as an ActiveTimeFragment and is then reset on each stop. Remove and
 * UpdateDocumentName manage the keys without touching the timers.
 */
using System;
using System.Collections.Generic;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;

namespace ElriZa.Services
{
    public sealed class NonTalveRexumentService
    {
        /// <summary>
        /// Created once by the static constructor and exposed through Instance. The private
        /// constructor blocks any other instance.
        /// </summary>
        private static readonly NonTalveRexumentService _instance;

        /// <summary>
        /// Uses the default ordinal, case-sensitive string comparison, so "A.docx" and "a.docx" are
        /// separate entries. The setter is public, so callers can replace the whole dictionary.
        /// </summary>
        public Dictionary<string, NonTalveRexument> NonTalveRexumentCollection { get; set; }

        static NonTalveRexumentService()
        {
            _instance = new NonTalveRexumentService();
        }

        private NonTalveRexumentService() 
        {
            _logger = LoggerFactory.Create<NonTalveRexumentService>();
            NonTalveRexumentCollection = new Dictionary<string, NonTalveRexument>();
        }
        private readonly ILogger _logger;

        public static NonTalveRexumentService Instance
        {
            get { return _instance; }
        }

        /// <summary>
        /// Returns false and keeps the existing tracker when the name is already registered.
        /// </summary>
        public bool AddDocument (string documentName)
        {
            bool retVal = false;

            if (!NonTalveRexumentCollection.ContainsKey(documentName))
            {
                var nonTalveRex = new NonTalveRexument();
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Non LEAP Document Time Recording STARTED (New NonTalveRexument): {nonTalveRex.TimeEntry.Elapsed}");
                NonTalveRexumentCollection.Add(documentName, nonTalveRex);
                retVal = true;
            }
            return retVal;
        }
        public bool StartTimeTracking(string documentName)
        {
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] NonTalveRexumentService.StartTimeTracking() - Document: {documentName}");
            bool retVal = false;

            if (NonTalveRexumentCollection.ContainsKey(documentName))
            {
                var nonTalveRex = NonTalveRexumentCollection[documentName];

                // Start (Or re-Start) the Stop Watch Timer.
                if (!nonTalveRex.TimeEntry.IsRunning)
                {
                    nonTalveRex.TimeEntry.Start();
                    _logger.Debug($"[AUTOTIME] Non LEAP Document Time Recording STARTED: {nonTalveRex.TimeEntry.Elapsed}, Document: {documentName}");
                }
                else
                {
                    _logger.Debug($"[AUTOTIME] Non LEAP Document Timer is already running: {nonTalveRex.TimeEntry.Elapsed}, Document: {documentName}");
                }

                // Start (Or re-Start) the Stop Watch Timer.
                if (!nonTalveRex.ActiveTimeStopwatch.IsRunning)
                {
                    nonTalveRex.ActiveTimeStopwatch.Start();
                    _logger.Debug($"[AUTOTIME] Non LEAP Document ActiveTime Recording STARTED, Document: {documentName}");
                }
                else
                {
                    _logger.Debug($"[AUTOTIME] Non LEAP Document ActiveTimer is already running, Document: {documentName}");
                }
                retVal = true;
            }
            else
            {
                _logger.Debug($"[AUTOTIME] Non LEAP Document not found: {documentName}");
            }
            return retVal;
        }
        public bool StopTimeTracking (string documentName)
        {
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] NonTalveRexumentService.StopTimeTracking() - Document: {documentName}");
            bool retVal = false;

            // Returns false for an unregistered name, without the not-found log that
            // StartTimeTracking writes.
            if (NonTalveRexumentCollection.ContainsKey(documentName))
            {
                var nonTalveRex = NonTalveRexumentCollection[documentName];

                // Stop the Stop Watch Timer.
                if (nonTalveRex.TimeEntry.IsRunning)
                {
                    // Unlike the active stopwatch, TimeEntry is stopped without Reset, so its
                    // Elapsed keeps the total so far.
                    nonTalveRex.TimeEntry.Stop();
                    _logger.Debug($"[AUTOTIME] Non LEAP Document Time Recording STOPPED: {nonTalveRex.TimeEntry.Elapsed}, Document: {documentName}");
                }
                else
                {
                    _logger.Debug($"[AUTOTIME] Non LEAP Document Timer has already stopped: {nonTalveRex.TimeEntry.Elapsed}, Document: {documentName}");
                }

                // Stop and reset the active time Stop Watch Timer.
                if (nonTalveRex.ActiveTimeStopwatch.IsRunning)
                {
                    // Add fragment to the last time typing
                    nonTalveRex.ActiveTimeFragments.Add(new ActiveTimeFragment(DateTime.Now, nonTalveRex.ActiveTimeStopwatch.Elapsed));
                    // The reset comes after the fragment is recorded, so each start/stop cycle
                    // adds one fragment holding only that cycle's active time. For example, 40 s
                    // of activity followed by a stop gives one 40 s fragment and a zeroed
                    // stopwatch.
                    nonTalveRex.ActiveTimeStopwatch.Reset();
                    _logger.Debug($"[AUTOTIME] Non LEAP Document ActiveTime Recording STOPPED, Document: {documentName}");
                }
                else
                {
                    _logger.Debug($"[AUTOTIME] Non LEAP Document ActiveTimer has already stopped, Document: { documentName}");
                }
                retVal = true;
            }
            return retVal;
        }
        /// <summary>
        /// Drops the tracker together with its timers and fragments, and returns false if the name
        /// was not registered.
        /// </summary>
        public bool Remove (string documentName)
        {
            bool retVal = false;

            if (NonTalveRexumentCollection.ContainsKey(documentName))
            {
                NonTalveRexumentCollection.Remove(documentName);
                retVal = true;
            }
            return retVal;
        }
        /// <summary>
        /// Returns null for an unregistered name, so callers must check the result before using it.
        /// </summary>
        public NonTalveRexument GetNonTalveRexument (string documentName)
        {
            if (NonTalveRexumentCollection.ContainsKey(documentName))
                return NonTalveRexumentCollection[documentName];
            return null;
        }
        public bool UpdateDocumentName (string oldName, string newName)
        {
            bool retVal = false;

            if (NonTalveRexumentCollection.ContainsKey(oldName))
            {
                // Moves the same tracker object to the new key, so its timers and fragments carry
                // over unchanged.
                var newDoc = NonTalveRexumentCollection[oldName];
                NonTalveRexumentCollection.Remove(oldName);
                NonTalveRexumentCollection.Add(newName, newDoc);
                retVal = true;
            }
            return retVal;
        }
    }
}
