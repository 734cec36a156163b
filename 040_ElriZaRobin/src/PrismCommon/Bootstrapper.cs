/*
 * A Prism bootstrapper that hosts one module type in its own container without creating a window.
 * Run calls ConfigureModuleCatalog, which registers the given type as an on-demand module and
 * keeps the catalog. After Run, AddModuleDependency can add more on-demand modules to that same
 * catalog. A module added this way is loaded only when an IModuleManager is asked for it by name.
 */
using Prism.Ioc;
using Prism.Modularity;
using Prism.Unity;
using System.Windows;
using System;

namespace ElriZa.Robin.PrismCommon
{
    public class Bootstrapper : PrismBootstrapper
    {
        private readonly Type _moduleType;
        /// <summary>
        /// Set only in ConfigureModuleCatalog during Run; stays null until then.
        /// </summary>
        private IModuleCatalog _moduleCatalog;

        public Bootstrapper(Type moduleType)
        {
            this._moduleType = moduleType;
        }

        protected override DependencyObject CreateShell()
        {
            // Returning null means no shell is created, so this bootstrapper only sets up the
            // container and module catalog.
            return null;
        }

        protected override void ConfigureModuleCatalog(IModuleCatalog moduleCatalog)
        {
            _moduleCatalog = moduleCatalog;

            base.ConfigureModuleCatalog(_moduleCatalog);

            // ModuleName is the type's simple name, so for QuestionsModule the host loads it with
            // LoadModule("QuestionsModule"). OnDemand means Run does not load it.
            _moduleCatalog.AddModule(new ModuleInfo
            {
                ModuleName = _moduleType.Name,
                ModuleType = _moduleType.AssemblyQualifiedName,
                InitializationMode = InitializationMode.OnDemand
            });
        }

        /// <summary>
        /// Nothing is registered here; loaded modules register their own types.
        /// </summary>
        protected override void RegisterTypes(IContainerRegistry containerRegistry)
        {
        }

        /// <summary>
        /// Needs Run to have finished first, since the catalog is captured there.
        /// </summary>
        public void AddModuleDependency(Type moduleType)
        {
            _moduleCatalog.AddModule(new ModuleInfo
            {
                ModuleName = moduleType.Name,
                ModuleType = moduleType.AssemblyQualifiedName,
                InitializationMode = InitializationMode.OnDemand
            });
        }
    }
}
