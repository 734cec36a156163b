/*
 * Builds a new MyContext for a given session tracker, using the Windows registry and the auth
 * client resolved from the object builder, so each call has its own cached token.
 */
using RenteFen.Client.Common.Session;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync.Configuration
{
    class MyContextFactory : IContextFactory
    {
        public IContext Create(ISessionTracker sessionTracker)
        {
            return new MyContext(new WindowsRegistryFile(), sessionTracker, 
                ObjectBuilderFactory.Instance().GetBuilder().Get<RenteFen.Client.Common.AuthClient.IAuthClient>());
        }
    }
}
