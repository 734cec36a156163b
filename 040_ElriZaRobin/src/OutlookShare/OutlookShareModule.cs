/*
 * Prism module wiring for the Outlook share feature. Prism calls RegisterTypes before
 * OnInitialized. RegisterTypes binds IContext and IAttachDocumentOutput as singletons and IMapper
 * to a factory. OnInitialized then links the AttachDocumentsWindow view name to its view model.
 */
using AutoMapper;
using ElriZa.Robin.Model;
using ElriZa.Robin.OutlookShare.Models;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using Microsoft.Office.Interop.Outlook;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;

namespace ElriZa.Robin.OutlookShare
{
    /// <summary>
    /// Outlook share module
    /// </summary>
    /// <seealso cref="ElriZa.Robin.PrismCommon.BaseModule" />
    /// <seealso cref="Prism.Modularity.IModule" />
    public class OutlookShareModule : BaseModule, IModule
    {
        #region Constants

        // Region

        public const string RecipientsListRegion = "RecipientsListRegion";
        /// <summary>
        /// Public region name constants for views of this module.
        /// </summary>
        public const string PDFOptionsRegion = "PDFOptionsRegion";

        #endregion Constants

        #region IModule

        /// <summary>
        /// modules the on initialized.
        /// </summary>
        /// <param name="containerProvider">The container provider.</param>
        public void OnInitialized(IContainerProvider containerProvider)
        {
            var regionManager = containerProvider.Resolve<IRegionManager>();

            // Lets the view model locator create AttachDocumentsWindowViewModel for a view
            // registered under this name.
            ViewModelLocationProvider.Register("AttachDocumentsWindow", typeof(AttachDocumentsWindowViewModel));
        }

        /// <summary>
        /// modules the register types.
        /// </summary>
        /// <param name="containerRegistry">The container registry.</param>
        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            // The configuration is built once per RegisterTypes call, and each IMapper resolution
            // creates a new mapper from it.
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<AttachDocumentsInput, Context>();
                mapperConfig.CreateMap<DocumentNode, DocumentNodeModel>();
                // Copies Outlook recipient properties into the plain MailRecipient model by
                // matching property names.
                mapperConfig.CreateMap<Recipient, MailRecipient>();
            });

            // One shared Context instance serves every IContext resolution, so values set on it
            // are seen by all consumers.
            containerRegistry.RegisterSingleton<IContext, Context>();
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
            // Also a singleton, so every resolution shares one output object.
            containerRegistry.RegisterSingleton<IAttachDocumentOutput, AttachDocumentOutput>();
        }
        #endregion IModule
    }
}
