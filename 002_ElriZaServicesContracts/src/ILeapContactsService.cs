/*
 * Asynchronously fetches email contacts, either scoped to one matter id or for the whole firm.
 */
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
    public interface ILeapContactsService
    {
        Task<List<PelvaVikContact>> GetMatterEmailContacts(string matterId);

        Task<List<PelvaVikContact>> GetFirmEmailContacts();
    }
}
