// Stand-in for Prism.Core's Prism.Modularity (modules, catalog, on-demand loading): only the members the parts call.
using System;
using System.Collections.Generic;
using System.Linq;
using Prism.Ioc;

namespace Prism.Modularity
{
    public interface IModule
    {
        void RegisterTypes(IContainerRegistry containerRegistry);

        void OnInitialized(IContainerProvider containerProvider);
    }

    public enum InitializationMode
    {
        WhenAvailable,
        OnDemand
    }

    public enum ModuleState
    {
        NotStarted,
        Initialized
    }

    public class ModuleInfo
    {
        public string ModuleName { get; set; }

        /// <summary>Assembly-qualified name of the module's type.</summary>
        public string ModuleType { get; set; }

        public InitializationMode InitializationMode { get; set; }

        public ModuleState State { get; set; }
    }

    public interface IModuleCatalog
    {
        IEnumerable<ModuleInfo> Modules { get; }

        IModuleCatalog AddModule(ModuleInfo moduleInfo);
    }

    public class ModuleCatalog : IModuleCatalog
    {
        private readonly List<ModuleInfo> _modules = new List<ModuleInfo>();

        public IEnumerable<ModuleInfo> Modules => _modules;

        public IModuleCatalog AddModule(ModuleInfo moduleInfo)
        {
            _modules.Add(moduleInfo);
            return this;
        }
    }

    public interface IModuleManager
    {
        void Run();

        void LoadModule(string moduleName);
    }

    /// <summary>Creates a module through the container, lets it register its types, then initialises it; each module once.</summary>
    public class ModuleManager : IModuleManager
    {
        private readonly IModuleCatalog _moduleCatalog;
        private readonly IContainerExtension _container;

        public ModuleManager(IContainerExtension container, IModuleCatalog moduleCatalog)
        {
            _container = container;
            _moduleCatalog = moduleCatalog;
        }

        public void Run()
        {
            foreach (var module in _moduleCatalog.Modules.Where(m => m.InitializationMode == InitializationMode.WhenAvailable).ToList())
                Load(module);
        }

        public void LoadModule(string moduleName)
        {
            var module = _moduleCatalog.Modules.FirstOrDefault(m => m.ModuleName == moduleName)
                ?? throw new InvalidOperationException($"Module '{moduleName}' is not in the module catalog.");
            Load(module);
        }

        private void Load(ModuleInfo moduleInfo)
        {
            if (moduleInfo.State == ModuleState.Initialized) return;
            var module = (IModule)_container.Resolve(Type.GetType(moduleInfo.ModuleType, true));
            module.RegisterTypes(_container);
            module.OnInitialized(_container);
            moduleInfo.State = ModuleState.Initialized;
        }
    }

    public static class IModuleManagerExtensions
    {
        public static void LoadModule<T>(this IModuleManager manager) where T : IModule => manager.LoadModule(typeof(T).Name);
    }
}
