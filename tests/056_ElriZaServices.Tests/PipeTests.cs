using System;
using System.Collections.Generic;
using System.IO.Pipes;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ElriZa.Services.Contracts.PipeCommunication;
using ElriZa.Services.DI;
using ElriZa.Services.RenraRia.Helpers;
using Xunit;

namespace ElriZa.Services.Tests
{
    [Collection("host")]
    public class PipeTests
    {
        private const char Delimiter = '\u0003';

        public PipeTests(LeapHost host)
        {
        }

        /// <summary>
        /// The desktop side, played by this test: it listens on PIPE2LEAP for what the add-in
        /// sends and writes into the add-in's LEAP2 pipe.
        /// </summary>
        [Fact]
        public async Task Messages_go_to_the_desktop_pipe_and_come_back_from_it()
        {
            var service = ServiceLocator.Resolve<ILeapCommunicationService>();
            var affix = ServiceLocator.Resolve<IHostApplicationOptions>().PipeNameAffix;
            var received = new TaskCompletionSource<string>();
            service.MessageReceived += (s, m) => received.TrySetResult(m);

            var fromAddIn = ReadDesktopPipe(PipeNameHelper.BuildFullPipeName("PIPE2LEAP"), "hello desktop");
            service.Start();
            service.SendMessage("hello desktop");
            var sent = await fromAddIn;

            using (var client = new NamedPipeClientStream(".", PipeNameHelper.BuildFullPipeName("LEAP2" + affix), PipeDirection.InOut))
            {
                client.Connect(5000);
                var bytes = Encoding.UTF8.GetBytes("{\"source\":\"leap\",\"action\":\"ping\"}" + Delimiter);
                client.Write(bytes, 0, bytes.Length);
                client.Flush();
                Assert.Same(received.Task, await Task.WhenAny(received.Task, Task.Delay(10000)));
            }

            Assert.Contains("hello desktop", sent);
            Assert.Equal("ping", (string)Newtonsoft.Json.Linq.JObject.Parse(received.Task.Result)["action"]);
        }

        /// <summary>
        /// Accepts connections until the expected message arrives (earlier queued requests, such
        /// as the one-time-code secret request, come first); gives every message read.
        /// </summary>
        private static Task<List<string>> ReadDesktopPipe(string pipeName, string expected)
        {
            return Task.Run(() =>
            {
                var messages = new List<string>();
                var deadline = DateTime.UtcNow.AddSeconds(40);
                while (!messages.Contains(expected) && DateTime.UtcNow < deadline)
                {
                    using (var server = new NamedPipeServerStream(pipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous))
                    {
                        var wait = server.WaitForConnectionAsync();
                        if (!wait.Wait(TimeSpan.FromSeconds(20))) break;
                        var data = new List<byte>();
                        var buffer = new byte[1024];
                        int count;
                        while ((count = server.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            data.AddRange(buffer.Take(count));
                            if (data.Contains((byte)Delimiter)) break;
                        }
                        messages.AddRange(Encoding.UTF8.GetString(data.ToArray()).Split(Delimiter).Where(m => m.Length > 0));
                    }
                }
                return messages;
            });
        }
    }
}
