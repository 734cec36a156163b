using System;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using RenteFen.Client.FrontView.DocumentUpload.Helper;
using Xunit;

namespace RenteFen.Client.FrontView.DocumentUpload.Tests
{
    public class SyncCountWatcherTests
    {
        [Fact]
        public void TooltipShowsThePendingCountTheServiceWritesWhileOnline()
        {
            // The sync service's data folder, named in Mono's registry (MONO_REGISTRY_PATH) as 021 finds it.
            var root = Path.Combine(Path.GetTempPath(), "fv-upload-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(root, "registry"));
            Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Leap Legal Software\").SetValue("ElvoBexData", root);
            var countFile = Path.Combine(root, "SyncMessageCount.txt");
            File.WriteAllText(countFile, "0");

            SyncCountWatcher.RunSyncCountWatcher();
            Assert.Null(SyncCountWatcher.Message);

            Func<string, string> write = count =>
            {
                File.WriteAllText(countFile, count);
                for (var i = 0; i < 30 && SyncCountWatcher.Message == null; i++)
                    Thread.Sleep(100);
                return SyncCountWatcher.Message;
            };
            // Below ten nothing is shown.
            Assert.Null(write("9"));
            Assert.Equal("Sync messages left: 12", write("12"));
            // Unreadable content keeps the last count.
            Assert.Equal("Sync messages left: 12", write("twelve"));
            SyncCountWatcher.IsOnline = false;
            Assert.Null(SyncCountWatcher.Message);
            SyncCountWatcher.IsOnline = true;
        }
    }
}
