/*
 * Prism module for the insert fields pane. It builds one AutoMapper configuration that copies an
 * InsertFieldsPaneInput into IContext and into each child control's input type. It also registers
 * the shared services and hands out mappers through the container. After initialization it pairs
 * the pane's user control with its view model by name.
 */
using AutoMapper;
using ElriZa.Robin.Facade;
using ElriZa.Robin.TemplateData;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using ElriZa.Robin.PrismCommon;
using ElriZa.Robin.Questions;
using ElriZa.Robin.ConditionalFields;
using ElriZa.Robin.ContentControlSearch;
using ElriZa.Robin.Fields;
using ElriZa.Robin.Calculations;
using ElriZa.Robin.BookmarkFields;
using ElriZa.Robin.AutoTimeActivityProperties;

namespace ElriZa.Robin.InsertFieldsPane
{
    public class InsertFieldsPaneModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register("InsertFieldsPaneUserControl", typeof(InsertFieldsPaneUserControlViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            // AutoMapper copies same-named properties, so one InsertFieldsPaneInput fills every
            // child input listed here; a child input property whose name has no match on
            // InsertFieldsPaneInput is left unset by these maps.
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<InsertFieldsPaneInput, IContext>();
                mapperConfig.CreateMap<InsertFieldsPaneInput, QuestionsUserControlInput>();
                mapperConfig.CreateMap<InsertFieldsPaneInput, FieldsUserControlInput>();
                mapperConfig.CreateMap<InsertFieldsPaneInput, CalculationsUserControlInput>();
                mapperConfig.CreateMap<InsertFieldsPaneInput, ConditionalFieldsPaneInput>();
                mapperConfig.CreateMap<InsertFieldsPaneInput, TemplateDataInput>();
                mapperConfig.CreateMap<InsertFieldsPaneInput, ContentControlSearchUserControlInput>();
                mapperConfig.CreateMap<InsertFieldsPaneInput, BookmarkFieldsUserControlInput>();
                mapperConfig.CreateMap<InsertFieldsPaneInput, AutoTimeActivityUserControlInput>();
            });

            // Each chained RegisterSingleton call registers the concrete class itself with a
            // singleton lifetime, next to the interface mapping on the same line.
            containerRegistry.Register<IUIApplicationFacadeService, UIApplicationFacadeService>().RegisterSingleton<UIApplicationFacadeService>();
            containerRegistry.Register<ITemplateDataInput, TemplateDataInput>().RegisterSingleton<TemplateDataInput>();
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            // The factory runs on each resolve, so each IMapper is created anew from the one
            // configuration built above.
            containerRegistry.Register<IMapper>(() => { return automapperConfig.CreateMapper(); });
        }
    }
}
