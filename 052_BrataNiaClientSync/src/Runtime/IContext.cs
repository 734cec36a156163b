/*
 * Runtime context for the sync client: file storage, the application root and version, an optional
 * firm id, the access token, the sync configuration and the last logon session.
 */
using System;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Contracts.DataContracts;
using RenteFen.Client.Common.Models;

namespace BrataNia.Client.Sync.Runtime
{
    public interface IContext
    {
        IFileStorage Storage { get; }
        string AppRoot { get; }
        string Version { get; }
        /// <summary>
        /// Nullable, so code must handle a context that has no firm id.
        /// </summary>
        Guid? FirmId { get; }
        AccessToken Token { get; }
        ClientSyncConfig SyncConfiguration { get; }
        LogOnSession LastLogin { get; }
    }
}
