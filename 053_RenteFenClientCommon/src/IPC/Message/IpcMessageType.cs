namespace RenteFen.Client.IPC.Message
{
    /// <summary>
    /// Type codes of IpcMessage, as the front view's handlers test them.
    /// </summary>
    public static class IpcMessageType
    {
        public const int ServerUnreachable = -1;
        public const int OfflineStatus = 1;
        public const int OnlineStatus = 2;
        public const int ActionMessage = 3;
        public const int SyncActionMessage = ActionMessage;
        public const int ClearMessageQueue = 4;
        public const int ServiceStopped = 5;
        public const int DocumentUploaded = 6;
        public const int DocumentBinaryUploaded = 7;
        public const int PendingDocumentCount = 8;
        public const int InstanceChanged = 9;
    }
}
