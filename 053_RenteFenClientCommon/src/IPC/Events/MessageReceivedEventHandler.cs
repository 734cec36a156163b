namespace RenteFen.Client.IPC.Events
{
    public delegate void MessageReceivedEventHandler(object sender, MessageReceivedEventArgs e);
}
