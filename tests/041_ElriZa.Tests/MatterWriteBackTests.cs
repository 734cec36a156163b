using DocumentBuilder.Services.Contracts;
using ElriZa.Core.Models;
using ElriZa.Core.Services;
using ElriZa.Core.Services.Contracts;
using ElriZa.LocalCalc;
using ElriZa.WriteBack;
using ElriZa.WriteBack.DTOs;
using ElriZa.WriteBack.Services.Contracts;
using LocalCalcEngine;
using MatterWebApis;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using ValbeLio.Api;
using ValbeLio.Api.Model;
using Xunit;

namespace ElriZa.WriteBack.Tests
{
    public class MatterWriteBackTests : IDisposable
    {
        private const string Matter = @"{ 'id': 'm1', 'matterTypeId': 'MT1', 'state': 'NSW', 'client': { 'name': 'Ada Smith' },
            'definableTables': [ { '__id': 'v1', '__className': 'Vehicle', '__tableId': 'T9', '__fileOrder': 1, '__displayOrder': 1000, 'make': 'Ford' } ] }";
        private readonly CalcEngine _engine = new CalcEngine();
        private readonly string _pipe = "LEAP2CALC" + Guid.NewGuid().ToString("N");
        private readonly PipeServer _pipeServer;
        private readonly MatterWebApiServer _apis = new MatterWebApiServer();
        private readonly ServiceProvider _provider;

        public MatterWriteBackTests()
        {
            _pipeServer = new PipeServer(_engine, _pipe, true);
            _apis.Store["content/au/test/Content/tables/content/T9"] = JObject.Parse(
                "{ 'tableId': 'T9', 'jsName': 'Vehicle', 'layouts': [ { 'matterTypeId': 'MT1', 'state': 'NSW', 'descriptionFieldId': null } ] }");
            _apis.Store["content/au/test/Content/tables/content/Party"] = JObject.Parse("{ 'tableId': 'Party', 'jsName': 'Party', 'layouts': [] }");
            _provider = Provider(_apis.BaseUrl + "diary/");
        }

        // Joined as 056 joins them: the engine client, IValueService and the write-back with its API addresses.
        private ServiceProvider Provider(string superDiaryApi)
        {
            var services = new ServiceCollection();
            services.AddSingleton(typeof(ILogger<>), typeof(NullLogger<>));
            services.AddNamedPipeJsEngineService(o => { o.Pipe = _pipe; o.ApplicationVersion = "1.0"; });
            services.AddSingleton<IValueService, ValueService>();
            services.AddMatterWriteBackService(o =>
            {
                o.Region = "AU";
                o.Environment = "Test";
                o.Culture = "en-AU";
                o.DocsApi = _apis.BaseUrl + "docs/";
                o.SchemaApi = _apis.BaseUrl + "schema/";
                o.SuperDiaryApi = superDiaryApi;
                o.RenraRiaApi = _apis.BaseUrl + "content/";
            });
            return services.BuildServiceProvider();
        }

        public void Dispose()
        {
            _pipeServer.Dispose();
            _apis.Dispose();
        }

        // A token without a countryCode claim: the content API is asked in the configured region (au).
        private static readonly IUserInfo User = new UserInfo { AccessToken = Jwt("{\"sub\":\"u1\"}"), TOTP = "123456", StaffId = Guid.NewGuid() };

        private static string Jwt(string payload)
        {
            Func<string, string> b64 = s => Convert.ToBase64String(Encoding.UTF8.GetBytes(s)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
            return b64("{\"alg\":\"none\",\"typ\":\"JWT\"}") + "." + b64(payload) + ".";
        }

        private async Task<string> Session() => await _provider.GetRequiredService<IValueService>()
            .CreateSession(User, new ElriZa.Core.DTOs.DocumentBuilderContext { MatterJson = Matter }, false);

        private async Task<string> Read(string sessionId, string path) => (string)(await _provider.GetRequiredService<IEngineService>()
            .EvaluatePath<JToken>(new SessionContext { SessionId = sessionId }, path, null, false, null, User.AccessToken, User.TOTP)).Result;

        [Fact]
        public async Task WritesAValueBackAndReadsItAgain()
        {
            var sessionId = await Session();
            var values = _provider.GetRequiredService<IMatterValueService>();

            await values.SetValue(User, new UpdateMatterValueRequest { MatterId = "m1", SessionId = sessionId, MatterValuePath = "make", Value = "Volvo",
                DefinableTablePath = "matter.vehicleList[0]", DefinableTableClassName = "Vehicle", RootObjectId = "v1" });
            var created = await values.SetValue(User, new UpdateMatterValueRequest { MatterId = "m1", SessionId = sessionId, MatterValuePath = "name",
                Value = "Bob", DefinableTablePath = "matter.partyList[0]", DefinableTableClassName = "Party" });

            Assert.Equal("Volvo", await Read(sessionId, "matter.vehicleList[0].make"));
            Assert.Equal("Bob", await Read(sessionId, "matter.partyList[0].name"));
            var saved = (JArray)_apis.Store["docs/api/v1/matters/m1/definables"];
            Assert.Equal(new[] { "Volvo", "Bob" }, saved.Select(t => (string)(t["make"] ?? t["name"])));
            Assert.Equal(created.RootObjectId, (string)saved[1]["__id"]);
            Assert.Equal(1001000, (int)saved[1]["__displayOrder"]);
        }

        [Fact]
        public async Task ANewObjectTakesTheDisplayOrderGiven()
        {
            var sessionId = await Session();
            await _provider.GetRequiredService<IMatterValueService>().SetValueByRootObject(User, new UpdateMatterValueRequest { MatterId = "m1",
                SessionId = sessionId, MatterValuePath = "name", Value = "Bob", DefinableTablePath = "matter.partyList[0]", DefinableTableClassName = "Party",
                DisplayOrder = 7000 });

            var saved = (JArray)_apis.Store["docs/api/v1/matters/m1/definables"];
            Assert.Equal(7000, (int)saved.Single()["__displayOrder"]);
        }

        [Fact]
        public async Task ACriticalDateTheDiaryCannotTakeIsReported()
        {
            const string Dated = @"{ 'id': 'm1', 'matterTypeId': 'MT1', 'state': 'NSW', 'criticalDates': { 'cd1': { 'id': 'cd1', 'date': '2024-01-02' } } }";
            string closed;
            using (var gone = new MatterWebApiServer()) closed = gone.BaseUrl;
            var provider = Provider(closed + "diary/");
            var sessionId = await provider.GetRequiredService<IValueService>()
                .CreateSession(User, new ElriZa.Core.DTOs.DocumentBuilderContext { MatterJson = Dated }, false);

            await Assert.ThrowsAsync<InvalidOperationException>(() => provider.GetRequiredService<IMatterValueService>().SetValue(User, new UpdateMatterValueRequest
                { MatterId = "m1", SessionId = sessionId, MatterValuePath = "matter.criticalDates.cd1.date", Value = "3/04/2024" }));
        }

        [Fact]
        public async Task AnUnknownRootObjectIsReportedAndNothingIsSaved()
        {
            var sessionId = await Session();
            var response = await _provider.GetRequiredService<IMatterValueService>().SetValueByRootObject(User, new UpdateMatterValueRequest
            {
                MatterId = "m1", SessionId = sessionId, MatterValuePath = "make", Value = "Volvo", DefinableTablePath = "matter.vehicleList[0]",
                DefinableTableClassName = "Vehicle", RootObjectId = "nosuch", RootObjectExpectedToExist = true
            });

            Assert.False(response.ExpectedObjectExists);
            Assert.Null(response.RootObjectId);
            Assert.False(_apis.Store.ContainsKey("docs/api/v1/matters/m1/definables"));
            Assert.Equal("Ford", await Read(sessionId, "matter.vehicleList[0].make"));
        }

        [Fact]
        public async Task ACardNeitherInTheSessionNorSavedReportsTheFetchError()
        {
            var sessionId = await Session();

            await Assert.ThrowsAsync<ArgumentNullException>(() => _provider.GetRequiredService<IMatterDetailsService>().GetCard(User, sessionId, "nosuch"));
        }

        [Fact]
        public void SchemaApiIsRegisteredAndResolvesWithoutCountryClaim()
        {
            var schema = _provider.GetRequiredService<ISchemaApiService>();
            Assert.Equal(_apis.BaseUrl + "schema/", schema.GetSchemaApiUri(User.AccessToken));
        }
    }
}
