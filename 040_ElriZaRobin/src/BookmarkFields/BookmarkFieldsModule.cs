/*
 * Sets up the bookmark-fields module in the Prism container. It registers an AutoMapper
 * configuration that copies BookmarkFieldsUserControlInput onto IContext, a factory that makes a
 * new mapper on each resolve, one shared IContext, and the view-model class for the view name.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.BookmarkFields
{
	class BookmarkFieldsModule : BaseModule, IModule
	{
        public void OnInitialized(IContainerProvider containerProvider)
		{
            ViewModelLocationProvider.Register("BookmarkFieldsUserControl", typeof(BookmarkFieldsUserControlViewModel));
		}

		public void RegisterTypes(IContainerRegistry containerRegistry)
		{
            MapperConfiguration automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<BookmarkFieldsUserControlInput, IContext>();
            });
            containerRegistry.Register<IMapper>(() =>
            {
                return automapperConfig.CreateMapper();
            });
            // Singleton, so the context instance the control fills is the same one every later
            // resolve returns.
            containerRegistry.RegisterSingleton<IContext, Context>();
        }
    }
}
