using AutomationCore.Application;
using AutomationCore.Application.Commands;
using AutomationCore.Domain;
using MediatR;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace AutomationCore.Application.Tests;

public class SendMessageCommandTests
{
    class RecordingMessageService : IAPIMessageService
    {
        public List<(AutomationCorePayload Payload, bool SendToLD)> Sent = new();
        public Task SendMessage(AutomationCorePayload payload, bool sendToLD) { Sent.Add((payload, sendToLD)); return Task.CompletedTask; }
    }

    [Fact]
    public async Task SendMessageCommand_MapsTheRequestAndHandsItToTheMessageService()
    {
        var service = new RecordingMessageService();
        var services = new ServiceCollection().AddLogging().AddSingleton<IAPIMessageService>(service);
        services.AddApplication(new ConfigurationBuilder().Build());
        var mediator = services.BuildServiceProvider().GetRequiredService<IMediator>();

        await mediator.Send(new SendMessageCommand { Payload = new SendMessageRequest { SessionId = "S1", RequestId = "R1", Action = "openDocument", Payload = 42, SendToLD = true } });

        var (payload, sendToLD) = Assert.Single(service.Sent);
        Assert.True(sendToLD);
        Assert.Equal(("S1", "R1", "openDocument", (object)42, (string)null), (payload.SessionId, payload.RequestId, payload.Action, payload.Payload, payload.Source));
    }
}
