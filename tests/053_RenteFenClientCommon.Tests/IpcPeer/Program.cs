using System;
using RenteFen.Client.IPC;
using RenteFen.Client.IPC.Message;

namespace IpcPeer
{
    /// <summary>
    /// Creates the channel as the sync service does, says "ready", and on each line read from
    /// stdin writes the pending-documents count and an action message.
    /// </summary>
    internal static class Program
    {
        private static void Main(string[] args)
        {
            using (var communicator = IpcCommunicatorFactory.Create(args[0], 8192L, 4096, 0))
            {
                Console.WriteLine("ready");
                string line;
                while ((line = Console.ReadLine()) != null && line != "quit")
                {
                    communicator.Write(new IpcMessage(IpcMessageType.PendingDocumentCount, new PendingDocumentsMessage { PendingCount = int.Parse(line) }).ToJsonBytes());
                    communicator.Write(new IpcMessage(IpcMessageType.SyncActionMessage,
                        new ActionMessage { ActionTime = DateTime.Now, MessageId = "m" + line, Status = ActionStatus.Start }).ToJsonBytes());
                    Console.WriteLine("sent");
                }
            }
        }
    }
}
