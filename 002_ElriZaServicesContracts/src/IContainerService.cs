/*
 * Returns container entries, filtered by flags for all document types and deleted documents.
 */
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts
{
    public interface IContainerService
    {
        List<ContainerInfo> GetContainerList(bool viewAllDocumentTypes, bool viewDeletedDocuments);
    }
}
