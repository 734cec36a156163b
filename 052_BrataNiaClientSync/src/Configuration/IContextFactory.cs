/*
 * Builds an IContext from the given ISessionTracker.
 */
using RenteFen.Client.Common.Session;
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync.Configuration
{
    public interface IContextFactory
    {
        IContext Create(ISessionTracker sessionTracker);
    }
}
