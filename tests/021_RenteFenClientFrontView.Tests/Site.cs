using System;
using System.Drawing;
using System.IO;
using System.Collections.Generic;
using System.Xml.Linq;
using BrataNia.Client.Sync.Model;
using Microsoft.Win32;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Session;
using RenteFen.Client.FrontView.Views;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RenteFen.Client.FrontView.Tests
{
    /// <summary>
    /// A machine as the tray client finds it: Mono's registry (MONO_REGISTRY_PATH, set before the first
    /// registry read), the folders it names and a signed-in session written by 053's SessionTracker.
    /// The firm is a ValdaLor firm (ElvoBexAppType 2).
    /// </summary>
    internal static class Site
    {
        public static readonly string Root = Path.Combine(Path.GetTempPath(), "fv-tests-" + Guid.NewGuid().ToString("N"));
        public static readonly string UserData = Path.Combine(Root, "UserData");
        public static readonly string Documents = Path.Combine(UserData, "LEAP Documents and Images", "LEAP Documents");

        static Site()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            var data = Path.Combine(Root, "ElvoBexData");
            var clientData = Path.Combine(Root, "NetClientData");
            foreach (var dir in new[] { data, clientData, Path.Combine(UserData, "Data", "Admin"), Documents })
                Directory.CreateDirectory(dir);
            var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\LEAP Legal Software\");
            key.SetValue("ElvoBexAppType", 2, RegistryValueKind.DWord);
            key.SetValue("ElvoBexData", data);
            key.SetValue("NetClientData", clientData);
            var userId = Guid.NewGuid();
            var tracker = new SessionTracker(clientData);
            tracker.SaveSession(new LogOnSession { FirmId = Guid.NewGuid(), InstanceId = Guid.NewGuid(), UserId = userId, UserDataPath = UserData });
            tracker.SaveAuthInfo(new AuthInfo(new XElement("LastAuth", new XElement("UserId", userId), new XElement("Token", "t"),
                new XElement("ExpiresAt", DateTime.UtcNow.AddDays(1)))));
        }

        public static void Ensure()
        {
        }
    }

    /// <summary>
    /// Stands where MainView stands (its WPF panes do not load under Mono) and writes down what it is told.
    /// </summary>
    internal class RecordingView : INotificationIconView
    {
        public readonly List<string> Calls = new List<string>();
        private IconType _iconType;

        private void Add(string call)
        {
            lock (Calls) Calls.Add(call);
        }

        public int Count
        {
            get { lock (Calls) return Calls.Count; }
        }

        public IconType CurrentIconType { get => _iconType; set { _iconType = value; Add("IconType " + value); } }
        public void ChangeIcon(Icon icon) => Add("ChangeIcon");
        public void ShowOfflineMessage() => Add("Offline");
        public void ShowOnlineMessage() => Add("Online");
        public void ShowServiceStoppedMessage() => Add("ServiceStopped");
        public void ShowServerUnreachableMessage() => Add("ServerUnreachable");
        public void StartSyncAnimation() => Add("StartSync");
        public void StopSyncAnimation() => Add("StopSync");
        public void UploadDocumentRecord(DocumentRecord documentRecord) => Add("Record " + documentRecord.FileName + " " + documentRecord.Uploaded);
        public void UploadDocumentBinary(DocumentBinary documentBinary) => Add("Binary " + documentBinary.FileName + " " + documentBinary.Uploaded);
        public void UpdateSummary(int pendingDocuments) => Add("Pending " + pendingDocuments);
        public void Clear() => Add("Clear");
    }
}
