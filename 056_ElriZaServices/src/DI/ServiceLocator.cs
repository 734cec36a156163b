/*
 * Gives code that cannot use constructor injection a static way to reach the built container, and
 * defines the settings types that AddAutomationServices fills and registers. ServiceOptions and
 * ApiSettings are plain property bags.
 */
using Microsoft.Extensions.DependencyInjection;
using ElriZa.Content.Interop;
using ElriZa.Services.Contracts;
using MediatR;
using ElriZa.Services.Models;
using ElriZa.LeapEventsService;
using ElriZa.WriteBack;
using ElriZa.Core.Services.Contracts;
using ElriZa.Core.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Services.RenraRia.Helpers;
using ValbeLio.Api.Model;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Options;
using ElriZa.Services.BookmarkField;
using ElriZa.Services.Communication;

namespace ElriZa.Services.DI
{
    public static class ServiceLocator
    {
        /// <summary>
        /// Must be assigned the built provider before any Resolve call; it is a public mutable
        /// field, so reassigning it points every later Resolve at the new container.
        /// </summary>
        public static ServiceProvider ServiceProvider;

        /// <summary>
        /// Returns null for an unregistered type rather than throwing, and throws if
        /// ServiceProvider is still unassigned; it resolves from the root provider, outside any
        /// scope.
        /// </summary>
        public static TService Resolve<TService>()
        {
            return ServiceProvider.GetService<TService>();
        }
    }

    public class ServiceOptions : IServiceOptions
    {
        public Region Region { get; set; }
        public Environment Environment { get; set; }
        public string ClassPath { get; set; }
        public string CalcRequestPath { get; set; }
        public string CalcResponsePath { get; set; }
        public string CurrencyCode { get; set; }
        public ApiSettings ApiSettings { get; set; }
        public Brand Brand { get; set; }
        public string Username { get; set; }
        public string ServerType { get; set; }
    }

    /// <summary>
    /// Region and Culture here are strings such as "US" and "en-US", kept apart from the Region
    /// enum on ServiceOptions.
    /// </summary>
    public class ApiSettings
    {
        public string SuperDiaryApi { get; set; }
        public string SchemaApi { get; set; }
        public string DocsApi { get; set; }
        public string RenraRiaApi { get; set; }
        public string ObvoLioIntegratorApi { get; set; }
        public string ContentAppManagementApi { get; set; }
        public string ContentGatewayApi { get; set; }
        public string PrecedentUsageApi { get; set; }
        public string Region { get; set; }
        public string Culture { get; set; }
        public string Environment { get; set; }
    }
}
