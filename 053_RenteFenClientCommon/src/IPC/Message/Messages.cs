using System;

namespace RenteFen.Client.IPC.Message
{
    /// <summary>
    /// Progress of one sync action or request. The sync service's start names stand for
    /// InProgress and its end names for Completed, the two states the front view tells apart.
    /// </summary>
    public enum ActionStatus
    {
        InProgress,
        Completed,
        Start = InProgress,
        StartSync = InProgress,
        Over = Completed,
        SyncComplete = Completed
    }

    public class ActionMessage
    {
        public string MessageId { get; set; }
        public ActionStatus Status { get; set; }
        public DateTime ActionTime { get; set; }
    }

    public class OnlineStatusMessage
    {
    }

    public class OfflineStatusMessage
    {
    }

    public class ClearMessageQueueMessage
    {
    }

    public class PendingDocumentsMessage
    {
        public int PendingCount { get; set; }
    }

    public class InstanceChangedMessage
    {
        public Guid? OldInstance { get; set; }
        public Guid? NewInstance { get; set; }
    }
}
