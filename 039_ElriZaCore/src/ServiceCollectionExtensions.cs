/*
 * Registers the same seven core service implementations in a dependency injection container,
 * either all as singletons or all as scoped services.
 */
using DocumentBuilder.Services;
using ElriZa.Content.Evaluator;
using ElriZa.Core.Services;
using ElriZa.Core.Services.Contracts;
using Microsoft.Extensions.DependencyInjection;

namespace ElriZa.Core
{
    public static class ServiceCollectionExtensions
    {
        /// <summary>
        /// One instance of each service per container, so MapperService builds its AutoMapper
        /// configuration only once.
        /// </summary>
        public static void AddElriZaCoreServices(this IServiceCollection serviceCollection)
        {
            serviceCollection.AddSingleton<ICalculationService, CalculationService>();
            serviceCollection.AddSingleton<IChangeFieldsService, ChangeFieldsService>();
            serviceCollection.AddSingleton<ICustomXmlFieldsParser, CustomXmlFieldsParser>();
            serviceCollection.AddSingleton<ICustomXmlPartService, CustomXmlPartService>();
            serviceCollection.AddSingleton<IDocumentCreationDateService, DefaultDocumentCreationDateService>();
            serviceCollection.AddSingleton<IMapperService, MapperService>();
            serviceCollection.AddSingleton<IValueService, ValueService>();
        }

        /// <summary>
        /// One instance of each service per scope. Call only one of the two methods: if both run,
        /// resolving a single service returns the later registration.
        /// </summary>
        public static void AddScopedElriZaCoreServices(this IServiceCollection serviceCollection)
        {
            serviceCollection.AddScoped<ICalculationService, CalculationService>();
            serviceCollection.AddScoped<IChangeFieldsService, ChangeFieldsService>();
            serviceCollection.AddScoped<ICustomXmlFieldsParser, CustomXmlFieldsParser>();
            serviceCollection.AddScoped<ICustomXmlPartService, CustomXmlPartService>();
            serviceCollection.AddScoped<IDocumentCreationDateService, DefaultDocumentCreationDateService>();
            serviceCollection.AddScoped<IMapperService, MapperService>();
            serviceCollection.AddScoped<IValueService, ValueService>();
        }
    }
}
