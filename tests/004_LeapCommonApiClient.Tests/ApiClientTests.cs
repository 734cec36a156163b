using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Leap.Common.ApiClient.Tests
{
    // A typed client as the parts write one (006's SuperDiaryClient): options, interface, ApiClientBase subclass.
    public class NotesClientOptions : ApiClientOptions { }
    public interface INotesClient : IApiClient { }
    public class NotesClient : ApiClientBase<NotesClientOptions>, INotesClient
    {
        public NotesClient(IHttpClientFactory f, IOptionsMonitor<NotesClientOptions> o) : base(f, o) { }
    }
    public class Note { public int Id { get; set; } public string Text { get; set; } }

    public class ApiClientTests
    {
        private static INotesClient Register(Action<IServiceCollection> register)
        {
            var services = new ServiceCollection();
            register(services);
            return services.BuildServiceProvider().GetRequiredService<INotesClient>();
        }

        [Fact]
        public async Task RegisteredClient_SendsJsonCallsToServiceUrlBase()
        {
            using (var server = new LocalServer(r => (200, r.Method == "GET" ? "{\"id\":7,\"text\":\"hello\"}" : r.Body)))
            {
                var client = Register(s => s.AddLeapApiClient<INotesClient, NotesClient, NotesClientOptions>(o => o.ServiceUrlBase = server.BaseUri));

                Note got = await client.GetJsonAsync<Note>("notes/7");
                Note posted = await client.PostJsonAsync<Note>("notes", new Note { Id = 8, Text = "new" });
                Note put = await client.PutJsonAsync<Note>("notes/8", new Note { Id = 8, Text = "changed" });
                (await client.DeleteAsync("notes/8", new { reason = "old" })).Dispose();

                Assert.Equal("hello", got.Text);
                Assert.Equal("new", posted.Text);
                Assert.Equal("changed", put.Text);
                var seen = server.Requests.ToList();
                Assert.Equal(new[] { "GET /api/notes/7", "POST /api/notes", "PUT /api/notes/8", "DELETE /api/notes/8" },
                    seen.Select(r => r.Method + " " + r.Path));
                Assert.Equal("changed", (string)JObject.Parse(seen[2].Body)["Text"]);
                Assert.Equal("old", (string)JObject.Parse(seen[3].Body)["reason"]);
                Assert.Equal(typeof(INotesClient).FullName, ((NotesClient)client).Options.CurrentValue.ClientName);
            }
        }

        [Fact]
        public async Task ConfigurationOverload_BindsSectionNamedAfterOptionsClass()
        {
            using (var server = new LocalServer(r => (200, "\"pong\"")))
            {
                var config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
                {
                    ["NotesClientOptions:ServiceUrlBase"] = server.BaseUri.ToString(),
                }).Build();
                var client = Register(s => s.AddLeapApiClient<INotesClient, NotesClient, NotesClientOptions>("notes", config));

                Assert.Equal("pong", await client.GetJsonAsync<string>("ping"));
                Assert.Equal("notes", ((NotesClient)client).Options.CurrentValue.ClientName);
            }
        }

        [Fact]
        public async Task TransientError_IsRetried()
        {
            int calls = 0;
            using (var server = new LocalServer(r => ++calls == 1 ? (503, "") : (200, "{\"id\":1}")))
            {
                var client = Register(s => s.AddLeapApiClient<INotesClient, NotesClient, NotesClientOptions>(o => o.ServiceUrlBase = server.BaseUri));

                Note note = await client.GetJsonAsync<Note>("notes/1");

                Assert.Equal(1, note.Id);
                Assert.Equal(2, calls);
            }
        }

        [Fact]
        public async Task ErrorStatus_ThrowsApiClientExceptionWithServerMessage()
        {
            using (var server = new LocalServer(r => r.Path.EndsWith("bad") ? (400, "{\"message\":\"Note text is required\"}") : (404, "<html>not json</html>")))
            {
                var client = Register(s => s.AddLeapApiClient<INotesClient, NotesClient, NotesClientOptions>(o => o.ServiceUrlBase = server.BaseUri));

                var withMessage = await Assert.ThrowsAsync<ApiClientException>(() => client.PostJsonAsync("notes/bad", new Note()));
                var notJson = await Assert.ThrowsAsync<ApiClientException>(() => client.GetJsonStringAsync("notes/missing"));

                Assert.Equal("Note text is required", withMessage.ApiError);
                Assert.Equal(HttpStatusCode.BadRequest, withMessage.StatusCode);
                Assert.Equal(new Uri(server.BaseUri, "notes/bad"), withMessage.RequestUri);
                Assert.Null(notJson.ApiError);
                Assert.IsAssignableFrom<JsonException>(notJson.InnerException);
                Assert.Contains("Unknown API error", notJson.Message);
                Assert.Equal(HttpStatusCode.NotFound, notJson.StatusCode);
            }
        }

        [Fact]
        public async Task DeserializeAsync_ReadsJsonAndGivesDefaultForEmptyContent()
        {
            var full = await new StringContent("{\"id\":3,\"text\":\"x\"}").DeserializeAsync<Note>();
            var empty = await new StringContent("").DeserializeAsync<Note>();

            Assert.Equal(3, full.Id);
            Assert.Null(empty);
        }
    }
}
