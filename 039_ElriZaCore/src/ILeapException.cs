/*
 * Exposes an HTTP status code, an error message and a code string that an exception can carry.
 */
using System.Net;

namespace ElriZa.Core
{
    public interface ILeapException
    {
        HttpStatusCode StatusCode { get; set; }
        string ErrorMessage { get; set; }
        string Code { get; set; }
    }
}
