/*
 * Registers the SelriTixter and the template data evaluator with a dependency injection container.
 * The instances are either singletons shared by the whole app or scoped ones, created once per
 * scope.
 */
using ElriZa.Content.Evaluator;
using ElriZa.Content.SelriTixter;
using Microsoft.Extensions.DependencyInjection;

namespace ElriZa.Content
{
    public static class ServiceCollectionExtensions
    {
        public static void AddElriZaContentServices(this IServiceCollection serviceCollection, ServiceOptions serviceOptions)
        {
            // The factory reads serviceOptions.Culture when an instance is built, not at
            // registration, so the options must be filled in before the first resolve.
            serviceCollection.AddSingleton<ISelriTixter, SelriTixter.SelriTixter>(provider => new SelriTixter.SelriTixter(serviceOptions.Culture));
            serviceCollection.AddSingleton<ITemplateDataEvaluator, TemplateDataEvaluator>();
        }

        public static void AddScopedElriZaContentServices(this IServiceCollection serviceCollection, ServiceOptions serviceOptions)
        {
            serviceCollection.AddScoped<ISelriTixter, SelriTixter.SelriTixter>(provider => new SelriTixter.SelriTixter(serviceOptions.Culture));
            serviceCollection.AddScoped<ITemplateDataEvaluator, TemplateDataEvaluator>();
        }
    }
}
