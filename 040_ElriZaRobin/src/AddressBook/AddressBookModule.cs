/*
 * Wires the address book window into Prism. RegisterTypes, which Prism calls before OnInitialized,
 * puts the contacts service, the shared Context and an AutoMapper mapper into the container.
 * OnInitialized then attaches the four views to their named regions and pairs each view with its
 * view model. The window resolves the mapper and context and maps its AddressBookInput into that
 * context before InitializeComponent, so the view models built afterwards read the populated
 * state.
 */
using AutoMapper;
using ElriZa.Robin.AddressBook.ContactList;
using ElriZa.Robin.AddressBook.Footer;
using ElriZa.Robin.AddressBook.Recipients;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using Prism.Ioc;
using Prism.Mvvm;
using Prism.Modularity;
using Prism.Regions;
using System.Drawing;
using System.Linq.Expressions;

namespace ElriZa.Robin.AddressBook
{
    public class AddressBookModule : BaseModule, IModule
    {
        #region Constants

        /// <summary>
        /// Keys passed to RegisterViewWithRegion; a region declared under any other name gets no
        /// view.
        /// </summary>
        public const string ContactListRegion = "ContactListRegion";
        public const string FooterRegion = "FooterRegion";
        public const string RecipientRegion = "RecipientRegion";
        public const string FilterContactsRegion = "FilterContactsRegion";

        #endregion Constants

        #region Methods

        public void OnInitialized(IContainerProvider containerProvider)
        {
            var regionManager = containerProvider.Resolve<IRegionManager>();
            // Prism creates each view when its region appears, not at this call.
            regionManager.RegisterViewWithRegion(
                ContactListRegion,
                typeof(ContactListView));
            regionManager.RegisterViewWithRegion(
                FooterRegion,
                typeof(FooterView));
            regionManager.RegisterViewWithRegion(
                RecipientRegion,
                typeof(RecipientView));
            regionManager.RegisterViewWithRegion(
                AddressBookModule.FilterContactsRegion,
                typeof(Robin.AddressBook.FilterContacts.FilterContactsView));

            // Register views and viewmodels locations
            ViewModelLocationProvider.Register(
                typeof(ContactListView).ToString(),
                typeof(ContactListViewModel));
            ViewModelLocationProvider.Register(
                typeof(FooterView).ToString(),
                typeof(FooterViewModel));
            ViewModelLocationProvider.Register(
                typeof(RecipientView).ToString(),
                typeof(RecipientViewModel));
            ViewModelLocationProvider.Register(
                typeof(Robin.AddressBook.FilterContacts.FilterContactsView).ToString(),
                typeof(Robin.AddressBook.FilterContacts.FilterContactsViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            containerRegistry
                .Register<ILeapContactsService, LeapContactsService>();
            containerRegistry
                .Register<IContext, Context>()
                .RegisterSingleton<Context>();

            // Built once; the AddressBookInput map copies members with matching names onto
            // Context, which is how the window fills the shared context.
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig
                    .CreateMap<AddressBookInput, Context>();

                // Icons become bitmaps through their native handle; this converter applies
                // wherever a mapped Icon member meets a Bitmap member.
                mapperConfig
                    .CreateMap<Icon, Bitmap>()
                    .ConvertUsing(icon => Bitmap.FromHicon(icon.Handle));
            });

            // Registered as a factory, so each resolve creates a new mapper from the one shared
            // configuration.
            containerRegistry
                .Register<IMapper>(() => automapperConfig.CreateMapper());
        }

        #endregion Methods
    }
}
