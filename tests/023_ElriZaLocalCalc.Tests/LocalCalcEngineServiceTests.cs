using ElriZa.LocalCalc;
using LocalCalcEngine;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using ValbeLio.Api;
using ValbeLio.Api.Model;
using Xunit;

namespace ElriZa.LocalCalc.Tests
{
    public class LocalCalcEngineServiceTests
    {
        private const string Matter = "{ \"id\": \"m1\", \"fileNumber\": \"2024-17\", \"client\": { \"name\": \"Ada Smith\" } }";

        // Registered as 056 registers both engine clients, and picked by name as its LocalCalcEngineFactory does.
        private static IEngineService[] Engines(string pipe, string httpPipe)
        {
            var services = new ServiceCollection();
            services.AddNamedPipeJsEngineService(o => { o.Pipe = pipe; o.ApplicationVersion = "1.2"; });
            services.AddHttpViaNamedPipeJsEngineService(o => { o.Pipe = httpPipe; o.ApplicationVersion = "1.2"; });
            var engines = services.BuildServiceProvider().GetServices<IEngineService>().ToList();
            return new[] { engines.Single(e => e.EngineServiceName == pipe), engines.Single(e => e.EngineServiceName == httpPipe) };
        }

        [Fact]
        public async Task CreatesASessionAndEvaluatesTwoPathsOverBothPipes()
        {
            var engine = new CalcEngine();
            string pipe = "LEAP2CALC" + Guid.NewGuid().ToString("N"), httpPipe = "AUTO2DESIGN" + Guid.NewGuid().ToString("N");
            using (new PipeServer(engine, pipe, true))
            using (new PipeServer(engine, httpPipe, false))
            {
                foreach (var service in Engines(pipe, httpPipe))
                {
                    var sessionId = await service.CreateSession(new SessionlessContext { MatterJson = Matter }, "token", "123456");
                    var results = await service.EvaluatePaths<JToken>(new SessionContext { SessionId = sessionId },
                        new[] { "matter.client.name", "matter.fileNumber" }, null, false, null, "token", "123456");

                    Assert.Equal(new[] { "Ada Smith", "2024-17" }, results.Select(r => (string)r.Result));
                    Assert.All(results, r => Assert.Equal("ok", r.Status));
                    Assert.Equal("auto 1.2 calc", (string)engine.LastHeaders["UserAgent"]);
                    Assert.Equal("123456", (string)engine.LastHeaders["LeapDataType"]);
                    await service.DestroySession(sessionId, "token", "123456");
                }
            }
        }

        [Fact]
        public async Task ReportsEngineErrors()
        {
            var engine = new CalcEngine();
            string pipe = "LEAP2CALC" + Guid.NewGuid().ToString("N"), httpPipe = "AUTO2DESIGN" + Guid.NewGuid().ToString("N");
            var service = Engines(pipe, httpPipe)[0];
            var offline = await Assert.ThrowsAsync<CalcEngineException>(() => service.CreateSession(new SessionlessContext { MatterJson = Matter }, "t", ""));
            Assert.Equal("connection_timeout", offline.Code);

            using (new PipeServer(engine, pipe, true))
            {
                var unknownPath = await service.EvaluatePath<JToken>(new SessionlessContext { MatterJson = Matter }, "matter.nosuch.name", null, false, null, "t", "");
                Assert.Equal("error", unknownPath.Status);

                var noSession = await Assert.ThrowsAsync<CalcEngineException>(() => service.DestroySession("gone", "t", ""));
                Assert.Equal("session_not_found", noSession.Code);
                Assert.Equal(404, noSession.StatusCode);
            }
        }

        [Fact]
        public async Task ReadsNonAsciiRepliesWhole()
        {
            string pipe = "LEAP2CALC" + Guid.NewGuid().ToString("N");
            var service = Engines(pipe, "AUTO2DESIGN" + Guid.NewGuid().ToString("N"))[0];
            using (new PipeServer(new CalcEngine(), pipe, true))
            {
                var noSession = await Assert.ThrowsAsync<CalcEngineException>(() => service.DestroySession("Zoë€", "t", ""));
                Assert.Equal("No session Zoë€", noSession.Message);
            }
        }

        [Fact]
        public async Task WithoutAPipeUsesTheRequestAndResponseFolders()
        {
            var requests = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
            var responses = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
            var engine = new CalcEngine();
            engine.Matters["m1"] = JObject.Parse(Matter);
            var listener = new FileMessageListenerService(responses);
            var factory = new CalcServiceCommunicatorFactory(new[] { new FileCalcServiceCommunicator(listener, new FileMessageSenderService(requests)) });
            var service = new LocalCalcEngineService(new ServiceOptions { Pipe = "", ApplicationVersion = "1.2" }, factory, new CalcRequestFactory());
            using (new FolderServer(engine, requests, responses))
            {
                var result = await service.EvaluatePath<JToken>(new SessionlessContext { MatterId = "m1" }, "matter.client.name.toUpperCase()", null, false, null, "t", "");
                Assert.Equal("FILEBASED", service.EngineServiceName);
                Assert.Equal("ADA SMITH", (string)result.Result);
            }
            listener.Stop();
        }
    }
}
