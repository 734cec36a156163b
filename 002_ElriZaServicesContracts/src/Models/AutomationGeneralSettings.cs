/*
 * Groups general automation options with their defaults: a history limit of 100, a search cap of
 * 500, server as the document list source and five idle minutes.
 */
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Services.Contracts.Models
{
    public class AutomationGeneralSettings
    {
        public int DebugQueueHistoryLimit { get; set; } = 100;

        public ElvoBexDocListSource DocListSource { get; set; } = ElvoBexDocListSource.Server;

        public int MaxSearchRecords { get; set; } = 500;

        /// <summary>
        /// This is a plain field rather than a property, unlike every other member here, and with
        /// no initializer it starts false.
        /// </summary>
        public bool CorruptSettingsDetected;

        public bool IsInsertRapidpayVisible { get; set; }

        public bool WriteDebugView { get; set; } = false;

        public bool SendDebugEmails { get; set; } = false;

        public bool SkipSavingDraftOnTimeAndSend { get; set; }

        public bool DebugEmailsSentForUser { get; set; }

        public int AutoTimeIdleTimeInMinutes { get; set; } = 5;
    }
}
