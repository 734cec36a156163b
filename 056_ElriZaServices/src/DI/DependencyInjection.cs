/*
 * Builds the application's dependency-injection registrations in one pass. AddAutomationServices
 * first creates a path service and a DNS config service by hand. It then derives a ServiceOptions
 * object from them and the given currency code. That object's brand, region, environment, class
 * path and API settings feed the named-pipe engine, write-back and SelriTixService registrations
 * before the remaining singletons are added. RegisterDesktopRobinDependencies adds a second block
 * of services and reuses the SelriTixService instance already built, so state set on these
 * hand-made instances at startup is what every consumer later sees.
 */
using Microsoft.Extensions.DependencyInjection;
using ElriZa.Content;
using ElriZa.Content.Interop;
using ElriZa.Content.SelriTixter;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.PipeCommunication;
using ValbeLio.Api.Model;
using Microsoft.Extensions.Logging;
using MediatR;
using ElriZa.Services.Models;
using ElriZa.LeapEventsService;
using ElriZa.LocalCalc;
using ElriZa.WriteBack;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.DependencyInjection.Extensions;
using ElriZa.Core.Services.Contracts;
using ElriZa.Core.Services;
using ElriZa.Services.SuperDiary;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Interfaces;
using ElriZa.Services.RenraRia;
using ElriZa.Services.RenraRia.Helpers;
using ElriZa.Services.PipeCommunication;
using ElriZa.Services.BookmarkField;
using ElriZa.Services.Communication;

namespace ElriZa.Services.DI
{
    /// <summary>
    /// Static so its methods can be called as extension methods on IServiceCollection during
    /// startup.
    /// </summary>
    public static class DependencyInjection
    {
        /// <summary>
        /// Registers everything and returns the same collection so calls can be chained. Order only
        /// matters where one interface is registered more than once: GetService returns the last
        /// registration, while IEnumerable resolution returns all of them in order. Nothing is
        /// resolved here, so services can depend on each other whichever line adds them.
        /// </summary>
        public static IServiceCollection AddAutomationServices(this IServiceCollection services, string currencyCode,
            IAppMetaOptions appMetaOptions)
        {
            // Created by hand because its values are needed now to build ServiceOptions.
            // RefreshPaths runs before the instance is handed to DnsConfigService and
            // GetServiceOptions, and this same instance is then registered, so the container and
            // those readers share one object. The container does not dispose instances passed to
            // AddSingleton this way.
            var leapPathService = new LeapPathService();
            leapPathService.RefreshPaths();
            services.AddSingleton<ILeapPathService>(leapPathService);

            // Built from the refreshed path service so that GetServiceOptions can copy its API
            // addresses into ApiSettings.
            var dnsConfigService = new DnsConfigService(leapPathService);
            services.AddSingleton<IDnsConfigService>(dnsConfigService);
            
            var serviceOptions = GetServiceOptions(leapPathService, dnsConfigService, currencyCode);
            services.AddOptions();
            // Both engine registrations copy brand, environment, region, class path and
            // application version from the same sources and differ only in Pipe: this one passes a
            // literal name, while the HTTP variant passes its name through
            // PipeNameHelper.BuildFullPipeName. The lambdas capture serviceOptions and
            // appMetaOptions, so they read whatever those objects hold when the lambda runs.
            services.AddNamedPipeJsEngineService(options =>
            {
                options.Brand = serviceOptions.Brand;
                options.Environment = serviceOptions.Environment;
                options.Region = serviceOptions.Region;
                options.ClassPath = serviceOptions.ClassPath;
                options.Pipe = "LEAP2CALC";
                options.ApplicationVersion = appMetaOptions.ApplicationVersion;
            });
            
            services.AddHttpViaNamedPipeJsEngineService(options =>
            {
                options.Brand = serviceOptions.Brand;
                options.Environment = serviceOptions.Environment;
                options.Region = serviceOptions.Region;
                options.ClassPath = serviceOptions.ClassPath;
                options.Pipe = PipeNameHelper.BuildFullPipeName("AUTO2DESIGNCALCPROXY");
                options.ApplicationVersion = appMetaOptions.ApplicationVersion;
            });

            // Registered under its interface so consumers get the very object GetServiceOptions
            // built, including the ApiSettings the write-back options copy from.
            services.AddSingleton<IServiceOptions>(serviceOptions);
            services.AddSingleton<IAppMetaOptions>(appMetaOptions);

            // Constructed by hand with the region's string form and the currency code, so it can
            // be both registered and passed to RegisterDesktopRobinDependencies at the end of this
            // method.
            var selriTixService = new ElriZa.Content.SelriTixter.SelriTixService(
                serviceOptions.Region.ToString(),
                serviceOptions.CurrencyCode);
            services.AddSingleton<ElriZa.Content.SelriTixter.ISelriTixService>(
                selriTixService);

            // The type registrations from here on are created by the container on first
            // resolution, once per provider, with constructor arguments taken from the other
            // registrations.
            services.AddSingleton<IDocumentBuilderService, LocalDocumentBuilderService>();
            services.AddSingleton<IValueService, ValueService>();
            services.AddSingleton<ICalcApiContentService, CalcApiContentService>();
            services.AddSingleton<IContentService, ContentService>();
            services.AddSingleton<ITokenService, TokenService>();
            services.AddSingleton<ITotpService, TotpService>();
            
            
            services.AddSingleton<IContentGatewayApiService, ContentGatewayApiService>();
            services.AddSingleton<IPrecedentUsageApiService, PrecedentUsageApiService>();
            services.AddSingleton<IDocsApiService, DocsApiService>();
            
            services.AddSingleton<IReplaceReferenceService, ReplaceReferenceService>();
            services.AddSingleton<ElriZa.Content.Interop.ICustomXmlPartService, CustomXmlPartService>();

            //Interops
            services.AddSingleton<ICustomXmlService, CustomXmlService>();
            
            services.AddSingleton<IExcelCustomXmlService, ExcelCustomXmlService>();
            
            services.AddSingleton<IDocumentBuilderEventProcessor, DocumentBuilderEventProcessor>();
            services.AddSingleton<ICalcApiEventProcessor, CalcApiEventProcessor>();
            services.AddSingleton<IWordAppEventProcessor, WordAppEventProcessor>();
            services.AddSingleton<IDocumentCompatibilityService, DocumentCompatibilityService>();
            services.AddSingleton<ISuperDiaryAPIService, SuperDiaryAPIService>();
            services.AddSingleton<IIfFieldUpdateService, IfFieldUpdateService>();
            services.AddSingleton<IJObjectReader, JObjectReader>();
            services.AddSingleton<IAlbeRelContentControlService, AlbeRelContentControlService>();
            services.AddSingleton<ILeapTableFieldContentControlService, LeapTableFieldContentControlService>();
            services.AddSingleton<IFieldFormatService, FieldFormatService>();
            services.AddSingleton<ISelectedFieldsService, SelectedFieldsService>();
            services.AddSingleton<IApplyContainerService, ApplyContainerService>();
            
            services.AddSingleton<ILeapWordCustomPartService, LeapWordCustomPartService>();

            services.AddSingleton<ISqliteService, SqliteService>();
            
            services.AddSingleton<IPrecedentInfoService, SqlitePrecedentInfoService>();
            services.AddSingleton<IPrecedentFileService, PrecedentFileService>();
            services.AddSingleton<ITemplateDataStore, TemplateDataStore>();
            services.AddSingleton<IAutomationMaintenanceService, AutomationMaintenanceService>();
            services.AddSingleton<IFirmService, FirmService>();
            
            services.AddSingleton<IContentAppManagementApiService, ContentAppManagementApiService>();
            // The only scoped registration in this method: each created scope gets its own
            // instance. When scope validation is on, a singleton cannot take it as a constructor
            // dependency, and it cannot be resolved from the root provider.
            services.AddScoped<IDocumentLinkService, DocumentLinkService>();
            services.AddSingleton<IContentControlFieldMoveService, ContentControlFieldMoveService>();
            
            services.AddSingleton<IMatterStateService, SqliteMatterStateService>();
            
            services.AddSingleton<IObvoLioShareService, ObvoLioShareService>();
            
            // Two implementations share ILeapCommunicationService: a single GetService call
            // returns the second one, PipeCommunication.LeapCommunicationService, while an
            // IEnumerable<ILeapCommunicationService> dependency receives both, this one first.
            services.AddSingleton<ILeapCommunicationService, RenraRiaCommunicationService>();
            services.AddSingleton<ILeapCommunicationService, PipeCommunication.LeapCommunicationService>();

            services.AddSingleton<IHostApplicationOptions, HostApplicationOptions>();
            services.AddSingleton<IFieldHighlightService, FieldHighlightService>();

            services.AddSingleton<IDeveloperConsoleService, DeveloperConsoleService>();
            
            services.AddSingleton<IDesktopLocalisationService, DesktopLocalisationService>();
            
            services.AddSingleton<IMatterService, MatterService>();
            services.AddSingleton<IFeatureListService, FeatureListService>();

            services.AddLeapEventsServices();

            // Copies region, environment, API addresses and culture from ApiSettings, so
            // write-back uses the same mapping as GetServiceOptions; for example LeapServer "UK
            // AWS Live" gives Region "UK" and Culture "en-GB".
            services.AddMatterWriteBackService(options =>
            {
                options.Region = serviceOptions.ApiSettings.Region;
                options.Environment = serviceOptions.ApiSettings.Environment;
                options.SchemaApi = serviceOptions.ApiSettings.SchemaApi;
                options.SuperDiaryApi = serviceOptions.ApiSettings.SuperDiaryApi;
                options.DocsApi = serviceOptions.ApiSettings.DocsApi;
                options.Culture = serviceOptions.ApiSettings.Culture;
                options.RenraRiaApi = serviceOptions.ApiSettings.RenraRiaApi;
            });
            
             services.AddSingleton<IMatterWriteBackService, MatterWriteBackService>();
             // Adds the framework's IMemoryCache; registering it after the services that use it
             // works because dependencies are only built when the provider resolves them.
             services.AddMemoryCache();

             // Passes the instance built above so the second block's SelriTixter takes its culture
             // from the same SelriTixService.
             RegisterDesktopRobinDependencies(services, selriTixService);
             
            return services;
        }
        
        /// <summary>
        /// Public, so this block can also be registered on its own given an already built
        /// ISelriTixService. Some interfaces here (ISqliteService, IPrecedentInfoService,
        /// IRenraRiaService, IAutomationSettingsService) are added more than once, here or in
        /// AddAutomationServices; GetService returns the last registration and IEnumerable
        /// resolution returns every copy.
        /// </summary>
        public static void RegisterDesktopRobinDependencies(IServiceCollection services, ISelriTixService selriTixService)
        {
            services.AddSingleton <ITableListService, TableListService >();
            // GetCultureString is called now, so the SelriTixter culture is fixed at registration
            // time. The instance is created here rather than by the container and gets no
            // constructor dependencies from DI.
            services.AddSingleton<ISelriTixter>(
                new ElriZa.Content.SelriTixter.SelriTixter(selriTixService.GetCultureString()));
            services.AddSingleton <IContainerService, ContainerService >();
            services.AddSingleton <ISqliteService, SqliteService >();
            services.AddSingleton <IPrecedentInfoService, SqlitePrecedentInfoService >();
            services.AddSingleton <IMatterListService, MatterListService >();
            services.AddSingleton <IMatterFolderListService, MatterFolderListService >();
            services.AddSingleton <IEmailAttachmentService, EmailAttachmentService >();
            services.AddSingleton <IPrecedentUsageService, PrecedentUsageService >();
            services.AddSingleton <IPdfSecurityService, PdfSecurityService >();
            services.AddSingleton <IMatterCorrespondenceService, MatterCorrespondenceService >();
            services.AddSingleton <ILeapRequestService, LeapRequestService >();
            services.AddSingleton <ITableAliasService, SqliteTableAliasService >();
            services.AddSingleton <ITableListXMLService, TableListXMLService >();
            services.AddSingleton <ICardService, CardService >();
            services.AddSingleton <ICodeEditorService, CodeEditorService >();
            services.AddSingleton<IRenraRiaService,RenraRiaService>();
            services.AddSingleton <IObvoLioIntegratorApiService, ObvoLioIntegratorApiService >();
            services.AddSingleton<INordeDorTableService,ZendaLioervice>();
            services.AddSingleton<IAlbeRelListService, AlbeRelListService>();
            services.AddSingleton<ILeapContactsService, LeapContactsService>();
            services.AddSingleton<IAutomationSettingsService, AutomationSettingsService>();
            services.AddSingleton<IDocumentDataServicesFactory, DocumentDataServicesFactory>();
            services.AddSingleton<IWordAppTemplateDataService, WordAppTemplateDataService>();
            services.AddSingleton<ITemplateDataMetadataService, TemplateDataMetadataService>();
            services.AddSingleton <IContentControlSearchService, ContentControlSearchService>();
            services.AddSingleton <ICCService, CCService>();
            services.AddSingleton <IBillableAttachmentsService, BillableAttachmentsService>();
            services.AddSingleton <IAutomationSettingsService, AutomationSettingsService>();
            services.AddSingleton <IAlbeRelBookmarkService, AlbeRelBookmarkService>();
            services.AddSingleton<IBookmarkFieldXMLService, BookmarkFieldXMLService>();
            // Registered by concrete class with no interface, so consumers must ask for
            // LeapCommunicationServiceFactory itself; the same holds for LocalCalcEngineFactory,
            // LocalCalcServiceFactory and ValueProviderFactory below.
            services.AddSingleton<LeapCommunicationServiceFactory>();
            services.AddSingleton<IStaffService, StaffService>();
            services.AddSingleton<IRenraRiaService, RenraRiaService>();
            services.AddSingleton<IRenraRiaTableService, RenraRiaTableService>();
            services.AddSingleton<IRequiredTablesService, RequiredTablesService>();
            services.AddSingleton<LocalCalcEngineFactory>();
            services.AddSingleton<LocalCalcServiceFactory>();
            services.AddSingleton<ValueProviderFactory>();
            services.AddSingleton<IMatterContextService, MatterContextService>();
            services.AddSingleton<ISqliteTableListService, SqliteTableListService>();
            services.AddSingleton <ISqliteStaffInfoListService, SqliteStaffInfoListService>();
            services.AddSingleton <ISqlitePersonListService, SqlitePersonListService>();
            services.AddSingleton <ISqliteMatterListService, SqliteMatterListService>();
            services.AddSingleton <ISqliteMatterAccessControlService, SqliteMatterAccessControlService>();
            services.AddSingleton<IBookmarkFieldSearchService, BookmarkFieldSearchService>();
            services.AddSingleton<ISqliteCardListService, SqliteCardListService>();
            services.AddSingleton <IXMLHelperService, XMLHelperService>();
        }

        /// <summary>
        /// Maps the path service's LeapServer name to brand, region and environment, then copies
        /// folder paths, currency and user name. It also builds ApiSettings from the DNS config
        /// service. Example: "Canada Test" gives Region.CA, Environment.TEST, ApiSettings.Region
        /// "CA" and Culture "en-CA".
        /// </summary>
        private static IServiceOptions GetServiceOptions(ILeapPathService leapPathService, IDnsConfigService dnsConfigService, string currencyCode)
        {
            var serviceOptions = new ServiceOptions();
            // Matching is exact and case-sensitive, and every listed case sets the same Brand
            // value. A name not listed, including null, leaves Brand, Region and Environment at
            // their default values, because this switch has no default branch, unlike the second
            // one.
            switch (leapPathService.LeapServer)
            {
                case "AWS Test":
                    serviceOptions.Brand = Brand.Legalsuper;
                    serviceOptions.Region = Region.AU;
                    serviceOptions.Environment = Environment.TEST;
                    break;
                case "AWS LiveB":
                    serviceOptions.Brand = Brand.Legalsuper;
                    serviceOptions.Region = Region.AU;
                    serviceOptions.Environment = Environment.LIVEB;
                    break;
                case "AWS Live":
                    serviceOptions.Brand = Brand.Legalsuper;
                    serviceOptions.Region = Region.AU;
                    serviceOptions.Environment = Environment.LIVE;
                    break;
                case "US AWS Test":
                    serviceOptions.Brand = Brand.Legalsuper;
                    serviceOptions.Region = Region.US;
                    serviceOptions.Environment = Environment.TEST;
                    break;
                case "US AWS Live":
                    serviceOptions.Brand = Brand.Legalsuper;
                    serviceOptions.Region = Region.US;
                    serviceOptions.Environment = Environment.LIVE;
                    break;
                case "UK AWS Test":
                    serviceOptions.Brand = Brand.Legalsuper;
                    serviceOptions.Region = Region.UK;
                    serviceOptions.Environment = Environment.TEST;
                    break;
                case "UK AWS Live":
                    serviceOptions.Brand = Brand.Legalsuper;
                    serviceOptions.Region = Region.UK;
                    serviceOptions.Environment = Environment.LIVE;
                    break;
                case "Canada Test":
                    serviceOptions.Brand = Brand.Legalsuper;
                    serviceOptions.Region = Region.CA;
                    serviceOptions.Environment = Environment.TEST;
                    break;
                case "Canada Live":
                    serviceOptions.Brand = Brand.Legalsuper;
                    serviceOptions.Region = Region.CA;
                    serviceOptions.Environment = Environment.LIVE;
                    break;
            }
            
            // Request and response folder paths are copied as they are, with no check for empty
            // values.
            serviceOptions.CalcRequestPath = leapPathService.CalcRequestFolderPath;
            serviceOptions.CalcResponsePath = leapPathService.CalcResponseFolderPath;
            // A blank or whitespace class folder gives an empty ClassPath instead of a bare file
            // name. Otherwise Path.Combine joins them, for example ClassFolderPath "Classes"
            // yields "Classes\leap_classes.js" on Windows.
            serviceOptions.ClassPath = !string.IsNullOrWhiteSpace(leapPathService.ClassFolderPath)
                ? System.IO.Path.Combine(leapPathService.ClassFolderPath, "leap_classes.js")
                : string.Empty;
            serviceOptions.CurrencyCode = currencyCode;

            // Endpoints come from the DNS config service, while Environment is the path service's
            // own string, not the enum value chosen in the switch above.
            var apiSettings = new ApiSettings
            {
                SuperDiaryApi = dnsConfigService.SuperDiaryApi,
                SchemaApi = dnsConfigService.SchemaApi,
                DocsApi = dnsConfigService.DocsApi,
                ContentAppManagementApi = dnsConfigService.ContentAppManagementApi,
                ContentGatewayApi = dnsConfigService.ContentGatewayApi,
                PrecedentUsageApi = dnsConfigService.PrecedentUsageApi,
                RenraRiaApi = dnsConfigService.RenraRiaApi,
                ObvoLioIntegratorApi = dnsConfigService.ObvoLioIntegratorApi,
                Environment = leapPathService.Environment
            };
            // Unmatched names fall to the default branch, so "AWS Test", "AWS Live", "AWS LiveB"
            // and any unknown or null LeapServer get "AU" and "en-AU". For an unknown name,
            // ApiSettings.Region is therefore "AU" while serviceOptions.Region keeps its default.
            switch (leapPathService.LeapServer)
            {
                case "Canada Test":
                case "Canada Live":
                    apiSettings.Region = "CA";
                    apiSettings.Culture = "en-CA";
                    break;
                case "US AWS Test":
                case "US AWS Live":
                    apiSettings.Region = "US";
                    apiSettings.Culture = "en-US";
                    break;
                case "UK AWS Test":
                case "UK AWS Live":
                    apiSettings.Region = "UK";
                    apiSettings.Culture = "en-GB";
                    break;
                default:
                    apiSettings.Region = "AU";
                    apiSettings.Culture = "en-AU";
                    break;
            }
            serviceOptions.ApiSettings = apiSettings;
            // Read from the same path service after RefreshPaths, like every other value copied in
            // this method.
            serviceOptions.Username = leapPathService.UserName;

            return serviceOptions;
        }
    }
}
