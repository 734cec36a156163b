/*
 * Logs on with an access token, reporting the result as a bool, and fetches user metadata for the
 * same token; it is disposable.
 */
using System;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Services
{
    public interface ISyncAuthService : IDisposable
    {
        bool LogOn(AccessToken token);
        UserMetaData GetUserMetaData(AccessToken token);
    }
}
