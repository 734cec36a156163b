using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;

namespace ElriZa.Robin.MultiplePrint
{
    /// <summary>
    /// MultiplePrintModule
    /// </summary>
    /// <seealso cref="ElriZa.Robin.PrismCommon.BaseModule" />
    /// <seealso cref="Prism.Modularity.IModule" />
    public class MultiplePrintModule : BaseModule, IModule
    {
        #region IModule

        /// <summary>
        /// modules the on initialized.
        /// </summary>
        /// <param name="containerProvider">The container provider.</param>
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register("MultiplePrintWindow", typeof(MultiplePrintWindowViewModel));
        }

        /// <summary>
        /// modules the register types.
        /// </summary>
        /// <param name="containerRegistry">The container registry.</param>
        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                // MatterId matches by name. WindowTitle is copied only if the input has a property
                // with the same name; otherwise it stays null.
                mapperConfig.CreateMap<MultiplePrintInput, Context>();
            });

            // As a singleton, every resolve of IContext gets the one mapped instance.
            containerRegistry.RegisterSingleton<IContext, Context>();
            // Each resolve of IMapper creates a new mapper from the shared configuration.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }



        #endregion IModule

    }
}
