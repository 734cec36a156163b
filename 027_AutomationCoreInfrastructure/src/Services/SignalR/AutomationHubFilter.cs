using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;
using Microsoft.AspNetCore.SignalR;
using AutomationCore.Domain;

namespace AutomationCore.Infrastructure.Services.SignalR;
/// <summary>
/// Runs around every hub method invocation. It works out the caller's domain, and if that domain is
/// not on the configured whitelist, it aborts the HTTP connection and returns null without calling
/// the method. When no whitelist is configured, every call is refused. Connection and disconnection
/// events are not checked here.
/// </summary>
public class AutomationHubFilter : IHubFilter
{
    private readonly ILogger<AutomationHubFilter> _logger;
    private List<string>? _allowedDomains;
    public AutomationHubFilter(IOptions<WhiteListSettings> whiteListSettings, ILogger<AutomationHubFilter> logger)
    {
        _logger = logger;
        _allowedDomains = whiteListSettings.Value.WhiteListedDomains;
    }

    private bool IsDomainAllowed(string domain)
    {
        // The match is exact and case-sensitive against the whitelist entries.
        if (_allowedDomains != null)
            return _allowedDomains.Contains(domain);
        return false;
    }

    public async ValueTask<object> InvokeMethodAsync(
    HubInvocationContext invocationContext, Func<HubInvocationContext, ValueTask<object>> next)
    {
        var context = invocationContext.Context.GetHttpContext();
        // A page's domain is its Origin, which the browser sets; a client that sends none goes by the Host it reached.
        var origin = context?.Request.Headers.Origin.ToString();
        var domain = string.IsNullOrEmpty(origin) ? context?.Request.Host.Host : Uri.TryCreate(origin, UriKind.Absolute, out var uri) ? uri.Host : origin;
        if (!IsDomainAllowed(domain))
        {
            _logger.LogWarning("{Domain} tried to connect but is not on the white list", domain);
            context?.Abort();
            return null;
        }

        // Exceptions from the hub method are logged and then rethrown, so SignalR still reports
        // the error to the caller.
        try
        {
            return await next(invocationContext);
        }
        catch (Exception ex)
        {
            _logger.LogError($"Exception calling '{invocationContext.HubMethodName}': {ex}");
            throw;
        }
    }
}
