/*
 * Read-only endpoint configuration in which each of the fifteen getters yields one string setting,
 * mostly a base address or URL, such as the docs, schema and calc APIs, login pages and
 * localisation. Consumers can only read these values through this interface.
 */
namespace ElriZa.Services.Contracts
{
    public interface IDnsConfigService
    {
        string ByLawyersLandingPage { get; }

        string DocsApi { get; }

        string ContentAppManagementApi { get; }

        string ObvoLioIntegratorApi { get; }

        string PrecedentUsageApi { get; }

        string ContentGatewayApi { get; }

        string SchemaApi { get; }

        string RenraRiaApi { get; }

        string SuperDiaryApi { get; }

        string MsTeamsIntegrationUrl { get; }

        string LEAPAuthUrl { get; }

        string LEAP365LoginUrl { get; }

        string CalcApiUrl { get; }

        string MatterAppsUrl { get; }

        string Localisation { get; }
    }
}
