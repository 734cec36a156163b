/*
 * Fetches editor typings as a string, given a content-development-enabled flag.
 */
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
    public interface ICodeEditorService
    {
        Task<string> GetTypings(bool contentDevelopmentEnabled);
    }
}
