/*
 * Prism module for the share-document window. It registers no types, and on initialisation it
 * links the window's full type name to its view model for view-model location.
 */
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Mvvm;
using Prism.Modularity;

namespace ElriZa.Robin.ShareDocument
{
    public class ShareDocumentModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register(typeof(ShareDocumentWindow).ToString(), typeof(ShareDocumentWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
        }
    }
}
