/*
 * Pairs a snippet name with its code, both as plain strings.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class JavaScriptSnippet
    {
        public string? Name { get; set; }
        public string? Code { get; set; }
    }
}
