/*
 * Resolves the schema API address to use for a given token.
 */
namespace ElriZa.Core.Services
{
    public interface ISchemaApiUriResolver
    {
        string GetSchemaApiUri(string token);
    }
}
