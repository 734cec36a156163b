/*
 * Prism module for the code editor, which maps the editor view to its view model and registers the
 * facade service.
 */
using ElriZa.Robin.Facade;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.CodeEditor
{
    public class CodeEditorModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            // Maps the view, keyed by its full type name, to CodeEditorViewModel for Prism's
            // view-model locator.
            ViewModelLocationProvider.Register(typeof(CodeEditorView).ToString(), typeof(CodeEditorViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            // Makes two registrations: the facade interface mapped to its implementation, and a
            // separate singleton registration of the concrete type.
            containerRegistry.Register<IUIApplicationFacadeService, UIApplicationFacadeService>().RegisterSingleton<UIApplicationFacadeService>();
        }
    }
}
