/*
 * Reports the server's current local time as the creation date, ignoring both the document id and
 * the access token.
 */
using System;
using System.Threading.Tasks;
using ElriZa.Core.Services.Contracts;

namespace ElriZa.Core.Services
{
    public class DefaultDocumentCreationDateService : IDocumentCreationDateService
    {
        public async Task<DateTime> GetDocumentCreationDate(string documentId, string accessToken)
        {
            return DateTime.Now;
        }
    }
}
