/*
 * Settable service configuration: API settings, calculation request and response paths, class
 * path, currency code, environment, region, brand, user name and server type.
 */
using ValbeLio.Api.Model;

namespace ElriZa.Services.DI
{
    public interface IServiceOptions
    {
        ApiSettings ApiSettings { get; set; }
        string CalcRequestPath { get; set; }
        string CalcResponsePath { get; set; }
        string ClassPath { get; set; }
        string CurrencyCode { get; set; }
        Environment Environment { get; set; }
        Region Region { get; set; }
        Brand Brand { get; set; }
        string Username { get; set; }
        string ServerType { get; set; }
    }
}
