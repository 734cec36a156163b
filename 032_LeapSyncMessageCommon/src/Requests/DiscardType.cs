namespace Leap.SyncMessage.Common.Requests
{
    /// <summary>
    /// Which older queued messages a new message replaces.
    /// </summary>
    public enum DiscardType
    {
        None,
        MessageType,
        InstanceIdAndMessageType,
        RecordIdAndMessageType
    }
}
