using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Xml.Linq;
using BrataNia.Client.Sync.Model;
using RenteFen.Client.FrontView.Events;
using RenteFen.Client.FrontView.Message;
using RenteFen.Client.FrontView.Util;
using RenteFen.Client.IPC;
using RenteFen.Client.IPC.Message;
using Xunit;

namespace RenteFen.Client.FrontView.Tests
{
    public class FrontViewTests
    {
        public FrontViewTests()
        {
            Site.Ensure();
        }

        private static IIpcCommunicator CreateServiceChannel()
        {
            // The sync service's end of the channel, as 052 creates it.
            return IpcCommunicatorFactory.Create("Global\\ElvoBexIPC", 8192L, 4096, 0);
        }

        private static void WaitFor(Func<bool> condition)
        {
            for (var i = 0; i < 100 && !condition(); i++)
                Thread.Sleep(100);
        }

        [Fact]
        public void MessagesOfEachTypeFromTheServiceReachTheView()
        {
            using (var service = CreateServiceChannel())
            {
                var view = new RecordingView();
                var manager = new CommunicationManager(view);
                var id = Guid.NewGuid();
                var messages = new[]
                {
                    new IpcMessage(IpcMessageType.OnlineStatus, new OnlineStatusMessage()),
                    new IpcMessage(IpcMessageType.ActionMessage, new ActionMessage { MessageId = "m", Status = ActionStatus.InProgress, ActionTime = DateTime.Now }),
                    new IpcMessage(IpcMessageType.ActionMessage, new ActionMessage { MessageId = "m", Status = ActionStatus.Completed, ActionTime = DateTime.Now }),
                    new IpcMessage(IpcMessageType.DocumentUploaded, new DocumentRecord { LatestVersionId = id, FileName = "a.docx", Uploaded = true }),
                    new IpcMessage(IpcMessageType.DocumentBinaryUploaded, new DocumentBinary(id + ".docx", true, 10)),
                    new IpcMessage(IpcMessageType.PendingDocumentCount, new PendingDocumentsMessage { PendingCount = 12 }),
                    new IpcMessage(IpcMessageType.ClearMessageQueue, new ClearMessageQueueMessage()),
                    new IpcMessage(IpcMessageType.InstanceChanged, new InstanceChangedMessage { NewInstance = Guid.NewGuid() }),
                    new IpcMessage(IpcMessageType.OfflineStatus, new OfflineStatusMessage()),
                    new IpcMessage(IpcMessageType.ServerUnreachable, new OnlineStatusMessage()),
                    new IpcMessage(IpcMessageType.ServiceStopped, new OnlineStatusMessage()),
                    new IpcMessage(42, new OnlineStatusMessage()),
                    new IpcMessage(IpcMessageType.OnlineStatus, new OnlineStatusMessage()),
                };
                foreach (var message in messages)
                    service.Write(message.ToJsonBytes());
                WaitFor(() => view.Count >= 20);
                manager.Dispose();

                Assert.Equal(new[]
                {
                    "ChangeIcon", "IconType Idle", "Online",
                    "StartSync", "StopSync",
                    "Record a.docx True", "Binary " + id + ".docx True", "Pending 12",
                    "StopSync", "ChangeIcon", "Clear",
                    "ChangeIcon", "Offline",
                    "ChangeIcon", "IconType Warning", "ServerUnreachable",
                    "ServiceStopped",
                    // the unknown type 42 reaches no handler; the reader goes on with the next message
                    "ChangeIcon", "IconType Idle", "Online",
                }, view.Calls);
            }
        }

        [Fact]
        public void SyncAnimationStopsWhenTheLastActionEndsAndClearDropsOpenActions()
        {
            var view = new RecordingView();
            var dispatcher = new NotifyViewNotificationDispatcher(view);
            Action<string, ActionStatus> action = (id, status) => dispatcher.Dispatch(
                new IpcMessage(IpcMessageType.ActionMessage, new ActionMessage { MessageId = id, Status = status, ActionTime = DateTime.Now }));

            action("a", ActionStatus.InProgress);
            action("b", ActionStatus.InProgress);
            action("a", ActionStatus.Completed);
            Assert.Equal(new[] { "StartSync", "StartSync" }, view.Calls);
            action("b", ActionStatus.Completed);
            Assert.Equal("StopSync", view.Calls.Last());

            // "c" never ends: the clear message (through ClearMessagesEvent) drops it from the queue.
            action("c", ActionStatus.InProgress);
            dispatcher.Dispatch(new IpcMessage(IpcMessageType.ClearMessageQueue, new ClearMessageQueueMessage()));
            view.Calls.Clear();
            action("d", ActionStatus.InProgress);
            action("d", ActionStatus.Completed);
            Assert.Equal(new[] { "StartSync", "StopSync" }, view.Calls);
        }

        [Fact]
        public void FailedServiceStartResetsTheIpcChannel()
        {
            using (CreateServiceChannel())
            {
                var manager = new CommunicationManager(new RecordingView());
                var channel = typeof(CommunicationManager).GetField("_ipcCommunicator", BindingFlags.Instance | BindingFlags.NonPublic);
                Assert.NotNull(channel.GetValue(manager));

                DomainEvents.RaiseEvent(new LeapSyncServiceStoppedEvent());
                Assert.NotNull(channel.GetValue(manager));
                DomainEvents.RaiseEvent(new LeapSyncServiceFailedToStartEvent("start service timed out."));
                Assert.Null(channel.GetValue(manager));
                manager.Dispose();
            }
        }

        [Fact]
        public void FolderTrimDeletesLeastRecentlyAccessedDocumentsUntilUnderTheLimit()
        {
            new XElement("Firm", new XElement("MaxFolderSize", 1)).Save(Path.Combine(Site.UserData, "Data", "Admin", "Firm.xml"));
            const long mb = 1024 * 1024;
            // 1.2 GB against 1 GB: the oldest (and smallest) file is enough to free the 0.2 GB over.
            var files = new[] { ("old.pdf", 300 * mb, 3), ("middle.pdf", 400 * mb, 2), ("new.pdf", 500 * mb, 1) };
            foreach (var (name, size, daysAgo) in files)
            {
                var path = Path.Combine(Site.Documents, name);
                using (var stream = File.Create(path))
                    stream.SetLength(size); // sparse: takes no disk
                File.SetLastAccessTime(path, DateTime.Now.AddDays(-daysAgo));
            }

            var monitor = DocFolderMonitor.GetInstance();
            typeof(DocFolderMonitor).GetMethod("CheckDocumentFolder", BindingFlags.Instance | BindingFlags.NonPublic)
                .Invoke(monitor, new object[] { null });

            Assert.Equal(new[] { "middle.pdf", "new.pdf" },
                Directory.GetFiles(Site.Documents).Select(Path.GetFileName).OrderBy(n => n));
        }

        [Fact]
        public void ValdaLorFirmGetsItsNameAndIconsFromTheResources()
        {
            var icons = IconManagerFactory.IconManager;
            Assert.Equal("VALDALOR", icons.ApplicationName);
            Assert.Equal(6, icons.SyncIcons.Length);
            Assert.All(icons.SyncIcons.Concat(new[] { icons.IdleIcon, icons.OfflineIcon, icons.WarningIcon, icons.ErrorIcon }),
                icon => Assert.Equal(32, icon.Width));
        }
    }
}
