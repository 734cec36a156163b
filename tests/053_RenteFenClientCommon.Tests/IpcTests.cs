using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Web.Script.Serialization;
using RenteFen.Client.IPC;
using RenteFen.Client.IPC.Message;
using Xunit;

namespace RenteFenClientCommon.Tests
{
    public class IpcTests
    {
        private static Process StartWriter(string mapName)
        {
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IpcPeer.exe");
            var isWindows = Environment.OSVersion.Platform == PlatformID.Win32NT;
            var process = Process.Start(new ProcessStartInfo(isWindows ? exe : "mono", (isWindows ? "" : "\"" + exe + "\" ") + "\"" + mapName + "\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
            });
            Assert.Equal("ready", process.StandardOutput.ReadLine());
            return process;
        }

        [Fact]
        public void MessagesWrittenByOneProcess_ReachTheReaderInAnother()
        {
            var mapName = @"Global\ElvoBexIPC";
            using (var writer = StartWriter(mapName))
            using (var reader = IpcCommunicatorFactory.Open(mapName, 0, 4960))
            {
                var received = new BlockingCollection<IpcMessage>();
                // As the front view reads them: UTF-8 JSON through JavaScriptSerializer.
                reader.OnMessageReceived += (s, e) =>
                    received.Add(new JavaScriptSerializer().Deserialize<IpcMessage>(Encoding.UTF8.GetString(e.Data)));
                reader.StartReader();

                // 60 rounds of two messages go several times round the 4 KB ring.
                for (var i = 1; i <= 60; i++)
                {
                    writer.StandardInput.WriteLine(i);
                    Assert.Equal("sent", writer.StandardOutput.ReadLine());
                    Assert.True(received.TryTake(out var pending, 5000));
                    Assert.Equal(8, pending.MessageType);
                    Assert.Equal(i, pending.GetMessageBodyAs<PendingDocumentsMessage>().PendingCount);
                    Assert.True(received.TryTake(out var action, 5000));
                    Assert.Equal(3, action.MessageType);
                    var body = action.GetMessageBodyAs<ActionMessage>();
                    Assert.Equal("m" + i, body.MessageId);
                    Assert.Equal(ActionStatus.InProgress, body.Status);
                }
                writer.StandardInput.WriteLine("quit");
                writer.WaitForExit(5000);
            }
        }

        [Fact]
        public void Open_ThrowsFileNotFound_WhileNoWriterHasCreatedTheChannel()
        {
            Assert.Throws<FileNotFoundException>(() => IpcCommunicatorFactory.Open(@"Global\NoSuchIpcChannel" + Guid.NewGuid().ToString("N"), 0, 4960));
        }

        [Fact]
        public void Write_RefusesAMessageLargerThanTheChannel()
        {
            var name = @"Global\IpcSizeTest" + Guid.NewGuid().ToString("N");
            using (var writer = IpcCommunicatorFactory.Create(name, 8192L, 4096, 0))
            {
                Assert.Throws<ArgumentException>(() => writer.Write(new byte[4096]));
            }
            File.Delete(Path.Combine(Path.GetTempPath(), name.Replace('\\', '_')));
        }
    }
}
