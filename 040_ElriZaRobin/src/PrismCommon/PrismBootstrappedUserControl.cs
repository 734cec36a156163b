/*
 * Base user control that creates and runs a private bootstrapper for a module type, then keeps
 * that container's module manager. Each control instance therefore gets a separate container and
 * separate singletons.
 */
using Prism.Modularity;
using System;
using System.Windows.Controls;

namespace ElriZa.Robin.PrismCommon
{
    public class PrismBootstrappedUserControl : UserControl
    {
        protected Bootstrapper bootstrapper;
        protected IModuleManager moduleManager;

        public PrismBootstrappedUserControl(Type moduleType)
        {
            bootstrapper = new Bootstrapper(moduleType);
            bootstrapper.Run();
            // Taken from this control's own container, so loading modules through it affects only
            // this control.
            moduleManager = bootstrapper.Container.Resolve(typeof(IModuleManager)) as IModuleManager;
        }
    }
}
