/*
 * Returns a path string for an entity name within the given IContext.
 */
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync.Helper
{
    public interface IDirectoryResolver
    {
        string ResolveByEntity(string entity, IContext context);
    }
}
