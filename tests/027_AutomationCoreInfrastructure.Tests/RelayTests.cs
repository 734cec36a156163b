using System.IO.Pipes;
using System.Net;
using System.Net.Http.Json;
using System.Text;
using System.Text.Json;
using System.Threading.Channels;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.AspNetCore.SignalR.Client;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace AutomationCore.Infrastructure.Tests;

/// <summary>The relay as Program starts it, on Kestrel at 127.0.0.1 on a free port, with pipe names of its own.</summary>
public class RelayHost : WebApplicationFactory<Program>
{
    public readonly string PipeIn = "TESTIN" + Guid.NewGuid().ToString("N")[..8], PipeOut = "TESTOUT" + Guid.NewGuid().ToString("N")[..8];
    public readonly int Port;

    public RelayHost()
    {
        UseKestrel(o => o.Listen(IPAddress.Loopback, 0));
        StartServer();
        Port = new Uri(Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>().Addresses.First()).Port;
    }

    protected override void ConfigureWebHost(IWebHostBuilder builder) =>
        builder.UseSetting("AutomationCoreSettings:PipeIn", PipeIn).UseSetting("AutomationCoreSettings:PipeOut", PipeOut);
}

public class RelayTests : IClassFixture<RelayHost>
{
    readonly RelayHost _host;
    public RelayTests(RelayHost host) => _host = host;

    record Client(string Session, HubConnection Hub, ChannelReader<JsonElement> Received)
    {
        public async Task<JsonElement> Next() => await Received.ReadAsync().AsTask().WaitAsync(TimeSpan.FromSeconds(10));
    }

    // appsettings.json white-lists "localhost" alone, so a client that reaches the relay as 127.0.0.1 comes from another domain,
    // and so does a page (a client that sends an Origin, as browsers do) from any other site.
    async Task<Client> Connect(string sessionId = null, string host = "localhost", string origin = null)
    {
        sessionId ??= Guid.NewGuid().ToString("N");
        var received = Channel.CreateUnbounded<JsonElement>();
        var hub = new HubConnectionBuilder().WithUrl($"http://{host}:{_host.Port}/automationHub?sessionId={sessionId}", o => { if (origin != null) o.Headers["Origin"] = origin; }).Build();
        hub.On<JsonElement, bool>("ProcessMessage", (payload, _) => received.Writer.TryWrite(payload));
        await hub.StartAsync();
        return new Client(sessionId, hub, received.Reader);
    }

    static object Payload(string sessionId, string action) => new { sessionId, requestId = "R-" + action, action, payload = new { n = 1 } };

    static string Field(JsonElement e, string name) => e.GetProperty(name).GetString();

    [Fact]
    public async Task ClientsOfTwoSessions_ExchangeMessagesBothWays()
    {
        var a = await Connect();
        var b = await Connect();
        await a.Hub.InvokeAsync("ProcessMessage", Payload(b.Session, "toB"), false);
        await b.Hub.InvokeAsync("ProcessMessage", Payload(a.Session, "toA"), false);
        Assert.Equal("toB", Field(await b.Next(), "action"));
        Assert.Equal("toA", Field(await a.Next(), "action"));
    }

    [Fact]
    public async Task MessageForAbsentSession_IsDeliveredWhenItConnects()
    {
        var a = await Connect();
        var absent = Guid.NewGuid().ToString("N");
        await a.Hub.InvokeAsync("ProcessMessage", Payload(absent, "waiting"), false);
        var later = await Connect(absent);
        Assert.Equal("waiting", Field(await later.Next(), "action"));
    }

    [Fact]
    public async Task ApiEndpoint_SendsTheCommandToTheSession()
    {
        var client = await Connect();
        using var http = new HttpClient();
        var response = await http.PostAsJsonAsync($"http://localhost:{_host.Port}/api/message", new { sessionId = client.Session, requestId = "R1", action = "fromApi" });
        response.EnsureSuccessStatusCode();
        Assert.Equal("fromApi", Field(await client.Next(), "action"));
    }

    [Fact]
    public async Task SendToLD_GoesDownThePipeInCamelCase()
    {
        // The desktop's end: a pipe server named PipeIn_Machine_User.
        using var desktop = new NamedPipeServerStream($"{_host.PipeIn}_{Environment.MachineName}_{Environment.UserName}", PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
        var a = await Connect();
        await a.Hub.InvokeAsync("ProcessMessage", Payload(a.Session, "toDesktop"), true);
        await desktop.WaitForConnectionAsync().WaitAsync(TimeSpan.FromSeconds(10));
        var read = new MemoryStream();
        await desktop.CopyToAsync(read);
        var json = JsonDocument.Parse(Encoding.UTF8.GetString(read.ToArray()).TrimEnd('\u0003')).RootElement;
        Assert.Equal(("toDesktop", "automationCore"), (Field(json, "action"), Field(json, "source")));
    }

    [Fact]
    public async Task MessagesFromThePipe_ReachTheirSession_MarkedAsFromTheDesktopUnlessTheyNameASource()
    {
        var a = await Connect();
        using (var desktop = new NamedPipeClientStream(".", _host.PipeOut, PipeDirection.InOut))
        {
            await desktop.ConnectAsync(10000);
            // two framed messages in one write
            var both = $"{{\"sessionId\":\"{a.Session}\",\"requestId\":\"1\",\"action\":\"first\"}}\u0003{{\"sessionId\":\"{a.Session}\",\"requestId\":\"2\",\"action\":\"second\",\"source\":\"other\"}}\u0003";
            await desktop.WriteAsync(Encoding.UTF8.GetBytes(both));
        }
        var first = await a.Next();
        var second = await a.Next();
        Assert.Equal(("first", "nordeDor"), (Field(first, "action"), Field(first, "source")));
        Assert.Equal(("second", "other"), (Field(second, "action"), Field(second, "source")));
    }

    [Fact]
    public async Task ClientFromADomainNotWhiteListed_IsRefused()
    {
        var a = await Connect();
        var outsider = await Connect(host: "127.0.0.1");
        await Assert.ThrowsAnyAsync<Exception>(() => outsider.Hub.InvokeAsync("ProcessMessage", Payload(a.Session, "blocked"), false));
        var page = await Connect(origin: "http://example.org");
        await Assert.ThrowsAnyAsync<Exception>(() => page.Hub.InvokeAsync("ProcessMessage", Payload(a.Session, "blocked"), false));
        await a.Hub.InvokeAsync("ProcessMessage", Payload(a.Session, "allowed"), false);
        Assert.Equal("allowed", Field(await a.Next(), "action"));
    }
}
