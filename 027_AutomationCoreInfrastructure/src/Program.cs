using AutomationCore.Application;
using AutomationCore.Application.Commands;
using AutomationCore.Domain;
using AutomationCore.Infrastructure;
using AutomationCore.Infrastructure.Interfaces;
using AutomationCore.Infrastructure.Services.SignalR;
using MediatR;
using Microsoft.AspNetCore.SignalR;
using Microsoft.Extensions.Options;

var builder = WebApplication.CreateBuilder(args);
builder.Services.Configure<WhiteListSettings>(builder.Configuration.GetSection(nameof(WhiteListSettings)));
builder.Services.Configure<AutomationCoreSettings>(builder.Configuration.GetSection(nameof(AutomationCoreSettings)));
builder.Services.AddSingleton(sp => sp.GetRequiredService<IOptions<AutomationCoreSettings>>().Value);
builder.Services.AddSignalR(options => options.AddFilter<AutomationHubFilter>());
builder.Services.AddApplication(builder.Configuration).AddInfrastructure();

var app = builder.Build();
app.MapHub<AutomationHub>("/automationHub");
app.MapPost("/api/message", (SendMessageRequest request, IMediator mediator) => mediator.Send(new SendMessageCommand { Payload = request }));

var pipes = app.Services.GetRequiredService<ILeapPipeSetupService>();
pipes.RegisterMessageReceivedPipeEvent();
pipes.StartLeapPipe();
app.Run();
