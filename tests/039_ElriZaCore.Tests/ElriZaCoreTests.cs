using DocumentBuilder.Services;
using ElriZa.Content;
using ElriZa.Content.Contracts;
using ElriZa.Content.Evaluator;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Core.Config;
using ElriZa.Core.DTOs;
using ElriZa.Core.Models;
using ElriZa.Core.Services;
using ElriZa.Core.Services.Contracts;
using ElriZa.JS;
using ElriZa.JS.Contracts.Models;
using ElriZa.Content.SelriTixter;
using ElriZa.LocalCalc;
using ElriZa.Utilities.Extensions;
using LocalCalcEngine;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using Microsoft.Extensions.Options;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace ElriZa.Core.Tests
{
    public class ElriZaCoreTests : IDisposable
    {
        private readonly CalcEngine _engine = new CalcEngine();
        private readonly string _pipe = "AUTO2DESIGN" + Guid.NewGuid().ToString("N");
        private readonly PipeServer _server;
        private readonly ServiceProvider _provider;
        private static readonly IUserInfo User = new UserInfo { AccessToken = Jwt("{\"countryCode\":\"UK\"}"), TOTP = "123456", FirmId = Guid.NewGuid() };

        public ElriZaCoreTests()
        {
            _engine.Matters["m1"] = JObject.Parse("{ 'id': 'm1', 'fileNumber': '2024-17', 'client': { 'name': 'Ada Smith' } }");
            _server = new PipeServer(_engine, _pipe, false);
            var services = new ServiceCollection();
            services.AddSingleton(typeof(ILogger<>), typeof(NullLogger<>));
            services.AddHttpViaNamedPipeJsEngineService(o => { o.Pipe = _pipe; o.ApplicationVersion = "1.0"; });
            services.AddSingleton<ISelriTixter>(new ElriZa.Content.SelriTixter.SelriTixter("en-AU"));
            services.AddSingleton<ITemplateDataEvaluator, TemplateDataEvaluator>();
            services.AddSingleton<IValueProvider, JSRunner>();
            services.AddElriZaCoreServices();
            _provider = services.BuildServiceProvider();
        }

        public void Dispose() => _server.Dispose();

        private static string Jwt(string payload)
        {
            Func<string, string> b64 = s => Convert.ToBase64String(Encoding.UTF8.GetBytes(s)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
            return b64("{\"alg\":\"none\",\"typ\":\"JWT\"}") + "." + b64(payload) + ".";
        }

        [Fact]
        public async Task CreatesACalcSessionAndEvaluatesTwoPathsOfAMatter()
        {
            var calculation = _provider.GetRequiredService<ICalculationService>();
            var sessionId = await calculation.CreateSession(User, new CreateSessionRequest { MatterId = "m1" });
            var results = (await calculation.EvaluatePaths(User, new ElriZa.Core.DTOs.EvaluatePathsRequest { SessionId = sessionId,
                Paths = new List<string> { "matter.client.name", "matter.fileNumber", "matter.nosuch" } })).ToList();

            Assert.Equal(new[] { "Ada Smith", "2024-17" }, results.Take(2).Select(r => (string)r.Result));
            Assert.Equal("error", results[2].Status);
            await calculation.DestroySession(User, sessionId);
        }

        private static string Part<T>(IList<T> items) => XmlConverterFactory.GetXmlConverter<T>().ToXml(items, null).Base64Encode();

        [Fact]
        public async Task UpdatesTheCustomXmlPartsOfADocument()
        {
            var fields = new List<AlbeRel>
            {
                new AlbeRel { Id = "f1", Mapping = "matter.client.name" },
                new AlbeRel { Id = "f2", Mapping = "matter.fileNumber" }
            };
            var request = new UpdateCustomXmlPartsRequest
            {
                MatterId = "m1",
                AlbeRelsXml = Part(fields),
                LeapTableFieldsXml = Part(new List<LeapTableField>()),
                LeapConditionalFieldsXml = Part(new List<LeapConditionalField>()),
                LeapBookmarkFieldsXml = Part(new List<LeapBookmarkField>()),
                LeapAsksXml = Part(new List<LeapAsk>()),
                LeapFunctionsXml = Part(new List<LeapFunction>()),
                LeapTemplateDataXml = "<TemplateData/>".Base64Encode()
            };

            var response = await _provider.GetRequiredService<ICustomXmlPartService>().UpdateCustomXmlPartsAsync(User, request);

            var updated = XmlConverterFactory.GetXmlConverter<AlbeRel>().ToListOfModel(response.AlbeRelsXml.Base64Decode());
            Assert.Equal(new[] { "Ada Smith", "2024-17" }, updated.Select(f => f.Value));
        }

        private static UpdateCustomXmlPartsPartialRequest FunctionChangedRequest(string name, string code) => new UpdateCustomXmlPartsPartialRequest
        {
            MatterId = "m1",
            LeapAsksXml = Part(new List<LeapAsk>()),
            LeapFunctionsXml = Part(new List<LeapFunction> { new LeapFunction { Id = "fn1", Name = name, Code = code.Base64Encode() } }),
            LeapTemplateDataXml = "<TemplateData/>".Base64Encode(),
            ChangedFields = new List<string> { "fn1" }
        };

        [Fact]
        public async Task UpdatesTheFunctionsAChangedFieldAffects()
        {
            var request = FunctionChangedRequest("Shout", "return matter.client.name.toUpperCase();");

            var response = await _provider.GetRequiredService<ICustomXmlPartService>().UpdateCustomXmlPartsPartialWithChangedFieldsAsync(User, request);

            var updated = XmlConverterFactory.GetXmlConverter<LeapFunction>().ToListOfModel(response.LeapFunctionsXml.Base64Decode());
            Assert.Equal("ADA SMITH", updated.Single().Value);
        }

        [Fact]
        public async Task AFailedUpdateStillDestroysTheSessionItCreated()
        {
            var request = FunctionChangedRequest("Broken", "return matter.nosuch.name;");

            await Assert.ThrowsAnyAsync<Exception>(() => _provider.GetRequiredService<ICustomXmlPartService>().UpdateCustomXmlPartsPartialWithChangedFieldsAsync(User, request));

            var sessions = (System.Collections.ICollection)typeof(CalcEngine).GetField("_sessions", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(_engine);
            Assert.Empty(sessions);
        }

        [Fact]
        public void ReadsTheCountryFromTheTokenAndFallsBackWithoutIt()
        {
            var resolver = new SchemaApiUriResolver(Options.Create(new SchemaOptions
            {
                ApiUri = "http://127.0.0.1:1/schema/",
                ApiUris = new Dictionary<string, string> { ["uk"] = "http://127.0.0.1:2/schema/" }
            }));
            var noClaims = Jwt("{\"sub\":\"u1\"}");

            Assert.Equal("uk", User.AccessToken.GetCountryCodeFromToken());
            Assert.Null(noClaims.GetCountryCodeFromToken());
            Assert.Equal("", noClaims.GetRegionFromToken());
            Assert.Equal("http://127.0.0.1:2/schema/", resolver.GetSchemaApiUri(User.AccessToken));
            Assert.Equal("http://127.0.0.1:1/schema/", resolver.GetSchemaApiUri(noClaims));
        }
    }
}
