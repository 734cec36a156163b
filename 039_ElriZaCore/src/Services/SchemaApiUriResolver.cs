/*
 * Picks the schema API address for a caller: the country code read from the token selects an entry
 * in the configured ApiUris, otherwise the default ApiUri is returned.
 */
using ElriZa.Core.Config;
using ElriZa.Core.Services.Contracts;
using Microsoft.Extensions.Options;

namespace ElriZa.Core.Services
{
    public class SchemaApiUriResolver : ISchemaApiUriResolver
    {
        private readonly IOptions<SchemaOptions> _schemaOptions;

        public SchemaApiUriResolver(IOptions<SchemaOptions> schemaOptions)
        {
            _schemaOptions = schemaOptions;
        }

        public string GetSchemaApiUri(string token)
        {
            var countryCode = TokenService.GetCountryCodeFromToken(token);

            // Example: a token yielding code X, with ApiUris holding key X, returns that entry; a
            // null code, missing dictionary or missing key falls back to ApiUri.
            if (countryCode != null && _schemaOptions.Value?.ApiUris != null && _schemaOptions.Value.ApiUris.ContainsKey(countryCode))
            {
                return _schemaOptions.Value.ApiUris[countryCode];
            }

            return _schemaOptions.Value.ApiUri;
        }
    }
}
