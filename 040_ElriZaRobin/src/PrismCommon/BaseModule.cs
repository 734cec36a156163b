/*
 * Base for modules that fetches service options from the global service locator when it is built.
 */
using ElriZa.Services.DI;

namespace ElriZa.Robin.PrismCommon
{
    public class BaseModule
    {
        protected IServiceOptions serviceOptions;

        public BaseModule()
        {
            serviceOptions = ServiceLocator.Resolve<IServiceOptions>();
        }
    }
}
