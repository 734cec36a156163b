/*
 * Base for file repositories: it holds a context and uses the current ambient context when none is
 * passed.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync.Repositories
{
    public abstract class AbstractFileRepository
    {
        protected readonly IContext context;

        protected AbstractFileRepository(IContext context)
        {
            this.context = context ?? ContextManager.CurrentContext;
        }
    }
}
