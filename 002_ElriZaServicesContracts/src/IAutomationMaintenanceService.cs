/*
 * Maintenance calls: an async matter-cache cleanup and a synchronous contacts-folder cleanup, both
 * taking untyped session objects.
 */
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
    public interface IAutomationMaintenanceService
    {
        Task<bool> CleanMatterBasedCache(object currentRDOSession);
        bool CleanContactsFolder(object currentOutlookSession); 
    }
}
