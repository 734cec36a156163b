/*
 * Registers the write-back services and the API settings they read, either for the application's
 * lifetime or per dependency-injection scope. The caller supplies an action that fills in an
 * ApiSettings object. That object is wrapped as IOptions<ApiSettings>, and a SchemaOptions is
 * built from its SchemaApi value so the schema services get their own options. Both methods
 * register the same interface-to-class pairs and differ only in lifetime and in when the setup
 * action runs.
 */
using System;
using DocumentBuilder.Services;
using DocumentBuilder.Services.Contracts;
using ElriZa.Core.Config;
using ElriZa.Core.Services;
using ElriZa.WriteBack.Services;
using ElriZa.WriteBack.Services.Contracts;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;

namespace ElriZa.WriteBack
{
    public static class ServiceCollectionExtensions
    {
        /// <summary>
        /// Runs setupAction once, at registration time, so every resolved service shares the same
        /// ApiSettings instance.
        /// </summary>
        public static void AddMatterWriteBackService(this IServiceCollection serviceCollection,
            Action<ApiSettings> setupAction)
        {
            // Fails at registration rather than later, when the settings would first be resolved.
            if (setupAction == null) throw new ArgumentNullException(nameof(setupAction));

            var apiSettings = new ApiSettings();
            setupAction(apiSettings);

            var optionApiSettings = Options.Create(apiSettings);
            serviceCollection.AddSingleton(optionApiSettings);

            serviceCollection.AddSingleton<ISuperDiaryApiService, SuperDiaryApiService>();
            serviceCollection.AddSingleton<IWriteBackService, WriteBackService>();
            serviceCollection.AddSingleton<IMatterValueService, MatterValueService>();
            serviceCollection.AddSingleton<IMatterTypeService, MatterTypeService>();
            serviceCollection.AddSingleton<IMatterDetailsService, MatterDetailsService>();
            serviceCollection.AddSingleton<IMatterBuilderService, MatterBuilderService>();
            serviceCollection.AddSingleton<IRenraRiaApiService, RenraRiaApiService>();
            serviceCollection.AddSingleton<IDocsApiService, DocsApiService>();
            // ApiUri is read right after setupAction has run, so SchemaOptions carries the
            // SchemaApi value set by the caller.
            serviceCollection.AddSingleton(Options.Create(new SchemaOptions { ApiUri = apiSettings.SchemaApi }));
            serviceCollection.AddSingleton<ISchemaApiUriResolver, SchemaApiUriResolver>();
            serviceCollection.AddSingleton<ISchemaApiService, SchemaApiService>();
        }

        /// <summary>
        /// Scoped variant, where setupAction is not run at registration; it runs the first time
        /// IOptions&lt;ApiSettings&gt; is resolved in each scope, giving each scope its own
        /// ApiSettings.
        /// </summary>
        public static void AddScopedMatterWriteBackService(this IServiceCollection serviceCollection,
            Action<ApiSettings> setupAction)
        {
            if (setupAction == null) throw new ArgumentNullException(nameof(setupAction));

            // The factory ignores the service provider and is registered as IOptions<ApiSettings>,
            // the type the services' constructors ask for.
            serviceCollection.AddScoped(_ =>
            {
                var apiSettings = new ApiSettings();
                setupAction(apiSettings);
                return Options.Create(apiSettings);
            });

            serviceCollection.AddScoped<ISuperDiaryApiService, SuperDiaryApiService>();
            serviceCollection.AddScoped<IWriteBackService, WriteBackService>();
            serviceCollection.AddScoped<IMatterValueService, MatterValueService>();
            serviceCollection.AddScoped<IMatterTypeService, MatterTypeService>();
            serviceCollection.AddScoped<IMatterDetailsService, MatterDetailsService>();
            serviceCollection.AddScoped<IMatterBuilderService, MatterBuilderService>();
            serviceCollection.AddScoped<IRenraRiaApiService, RenraRiaApiService>();
            serviceCollection.AddScoped<IDocsApiService, DocsApiService>();
            // Resolving SchemaOptions pulls the same scope's ApiSettings, which triggers the
            // factory above if that scope has not used it yet.
            serviceCollection.AddScoped(sp => Options.Create(new SchemaOptions { ApiUri = sp.GetRequiredService<IOptions<ApiSettings>>().Value.SchemaApi }));
            serviceCollection.AddScoped<ISchemaApiUriResolver, SchemaApiUriResolver>();
            serviceCollection.AddScoped<ISchemaApiService, SchemaApiService>();
        }
    }
}
