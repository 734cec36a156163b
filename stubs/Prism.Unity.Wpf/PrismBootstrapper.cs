// Stand-in for Prism.Unity.Wpf's PrismBootstrapper and Unity container extension: only the members the parts call.
using System;
using System.Windows;
using Prism.Events;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;
using Prism.Services.Dialogs;
using Unity;

namespace Prism.Unity
{
    public class UnityContainerExtension : IContainerExtension
    {
        public UnityContainerExtension() : this(new UnityContainer()) { }

        public UnityContainerExtension(IUnityContainer container)
        {
            Instance = container;
        }

        public IUnityContainer Instance { get; }

        public object Resolve(Type type) => Instance.Resolve(type);

        public IContainerRegistry Register(Type from, Type to)
        {
            Instance.RegisterType(from, to);
            return this;
        }

        public IContainerRegistry Register(Type type, Func<object> factoryMethod)
        {
            Instance.RegisterFactory(type, c => factoryMethod());
            return this;
        }

        public IContainerRegistry RegisterSingleton(Type from, Type to)
        {
            Instance.RegisterSingleton(from, to);
            return this;
        }

        public IContainerRegistry RegisterInstance(Type type, object instance)
        {
            Instance.RegisterInstance(type, instance);
            return this;
        }

        public void FinalizeExtension() { }
    }

    /// <summary>Builds the container, the module catalog and the Prism services, then the shell, then loads the modules that are due at start.</summary>
    public abstract class PrismBootstrapper
    {
        private IContainerExtension _containerExtension;

        public IContainerProvider Container => _containerExtension;

        public void Run()
        {
            _containerExtension = new UnityContainerExtension();
            var moduleCatalog = new ModuleCatalog();
            _containerExtension.RegisterInstance(typeof(IContainerExtension), _containerExtension);
            _containerExtension.RegisterInstance(typeof(IContainerProvider), _containerExtension);
            _containerExtension.RegisterInstance(typeof(IModuleCatalog), moduleCatalog);
            _containerExtension.RegisterSingleton<IEventAggregator, EventAggregator>();
            _containerExtension.RegisterSingleton<IModuleManager, ModuleManager>();
            _containerExtension.RegisterSingleton<IRegionManager, RegionManager>();
            _containerExtension.RegisterSingleton<IDialogService, DialogService>();
            ViewModelLocationProvider.SetDefaultViewModelFactory(type => _containerExtension.Resolve(type));
            RegisterTypes(_containerExtension);
            _containerExtension.FinalizeExtension();
            ConfigureModuleCatalog(moduleCatalog);
            var shell = CreateShell();
            if (shell is Window window)
                window.Show();
            _containerExtension.Resolve<IModuleManager>().Run();
        }

        protected abstract DependencyObject CreateShell();

        protected abstract void RegisterTypes(IContainerRegistry containerRegistry);

        protected virtual void ConfigureModuleCatalog(IModuleCatalog moduleCatalog) { }
    }
}
