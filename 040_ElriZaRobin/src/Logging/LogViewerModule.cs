/*
 * Prism module for the log viewer. Registration maps ILeapPathService to LeapPathService, which
 * LogViewerViewModel's constructor takes. Initialization then pairs LogViewerWindow with
 * LogViewerViewModel.
 */
using ElriZa.Robin.PrismCommon;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.Logging
{
    public class LogViewerModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register<LogViewerWindow, LogViewerViewModel>();
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            containerRegistry.Register<ILeapPathService, LeapPathService>();
        }
    }
}
