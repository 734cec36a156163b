/*
 * Looks up a document's creation date by its identifier, using the caller's access token.
 */
using System;
using System.Threading.Tasks;

namespace ElriZa.Core.Services.Contracts
{
    public interface IDocumentCreationDateService
    {
        Task<DateTime> GetDocumentCreationDate(string documentId, string accessToken);
    }
}
