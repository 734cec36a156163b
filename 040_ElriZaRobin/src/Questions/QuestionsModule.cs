/*
 * Prism module that registers the mapping setup, the shared context, the mapping input and the UI
 * facade as container types. On initialisation it pairs the questions control and the add/edit
 * window with their view models. Both methods run when the module is loaded on demand.
 */
using AutoMapper;
using ElriZa.Robin.Facade;
using ElriZa.Robin.Mapping;
using Prism.Ioc;
using Prism.Modularity;

namespace ElriZa.Robin.Questions
{
    public class QuestionsModule : PrismCommon.BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            // Pairs each view's type name with its view model type for Prism's view-model locator.
            Prism.Mvvm.ViewModelLocationProvider.Register(typeof(QuestionsUserControl).Name, typeof(QuestionsUserControlViewModel));
            Prism.Mvvm.ViewModelLocationProvider.Register(typeof(AddEditQuestionWindow).Name, typeof(AddEditQuestionWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            // Built once per registration; it maps control input onto the shared context, then
            // that context onto MappingInput.
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<QuestionsUserControlInput, IContext>(); ;
                mapperConfig.CreateMap<IContext, MappingInput>();
            });
            // A factory registration, so each resolve creates a new mapper from the same
            // configuration.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
            // Singletons, so the control and its view models share one Context and one
            // MappingInput within this container.
            containerRegistry.RegisterSingleton<IContext, Context>();
            containerRegistry.RegisterSingleton<MappingInput>();
            containerRegistry.RegisterSingleton<IUIApplicationFacadeService, UIApplicationFacadeService>();
        }
    }
}
