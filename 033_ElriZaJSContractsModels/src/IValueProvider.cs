/*
 * Runs a named function with positional parameter values under a context, token and totp.
 */
using ValbeLio.Api.Model;
using ElriZa.Content.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.JS.Contracts.Models
{
    public interface IValueProvider
    {
        /// <summary>
        /// Whatever returnDataType asks for, the awaited result comes back as a string.
        /// </summary>
        Task<string> ExecuteAsync(IContext context, string token, string totp, string func, object[] paramValues, DataType returnDataType);
    }
}
