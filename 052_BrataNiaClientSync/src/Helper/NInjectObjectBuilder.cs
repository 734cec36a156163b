/*
 * Builds one process-wide Ninject kernel that maps the sync client's repository, messaging and
 * service interfaces to concrete types, and resolves them through Get<T>. The static constructor
 * runs once: it first builds a Microsoft.Extensions.DependencyInjection provider for the
 * HTTP-based clients, then registers the Ninject bindings. Four of those bindings
 * (IHttpClientFactory, ISuperDiaryClient, IAuthClient, ISyncMessageReadClient) are not built by
 * Ninject but forwarded to that provider. Both containers are static, so every
 * NInjectObjectBuilder instance shares the same singletons.
 */
namespace BrataNia.Client.Sync.Helper
{
    using System;
    using Ninject;
    using Ninject.Parameters;
    using BrataNia.Client.Sync.Channel;
    using BrataNia.Client.Sync.Messaging;
    using BrataNia.Client.Sync.Repositories;
    using BrataNia.Client.Sync.Services;
    using RenteFen.Client.Common.AuthClient;
    using BrataNia.SuperDiary;
    using Microsoft.Extensions.DependencyInjection;
    using Leap.Common.ApiClient;
    using Microsoft.Extensions.Http;
    using System.Net.Http;
    using Leap.SyncMessage.Client;
    using BrataNia.Client.Sync.Configuration;
    using Leap.Common.ApiClient.OAuth;
    using System.Collections.Generic;
    using RenteFen.Client.Common.Utils;
    using RenteFen.Client.Common.Models;
    
    public class NInjectObjectBuilder : IObjectBuilder
    {
        /// <summary>
        /// Static, so all builder instances resolve from this one kernel and singleton-scoped
        /// bindings are shared across the whole process.
        /// </summary>
        static readonly IKernel kernel;
        static readonly IServiceProvider Provider;
        static NInjectObjectBuilder()
        {
            kernel = new StandardKernel();
            // Assigned before any binding can be resolved; the ToMethod lambdas below read this
            // field only when their type is first requested.
            Provider = BuildServiceProvider();
            // InSingletonScope bindings yield one shared instance for the kernel's lifetime; the
            // others use Ninject's default transient scope and yield a new instance on each Get.
            kernel.Bind<INetworkManager>().To<NetworkManager>().InSingletonScope();
            kernel.Bind<ISyncMessageDispatcher>().To<SyncMessageDispatcher>();
            kernel.Bind<IMatterRepository>().To<FileMatterRepository>();
            kernel.Bind<ICardRepository>().To<FileCardRepository>();
            kernel.Bind<IPersonRepository>().To<FilePersonRepository>();
            kernel.Bind<IContainerRepository>().To<FileContainerRepository>();
            kernel.Bind<ICustomPrecedentRepository>().To<FileCustomPrecedentRepository>();
            kernel.Bind<IDocumentRepository>().To<FileDocumentRepository>();
            kernel.Bind<IDocumentRegisterFileRepository>().To<DocumentRegisterFileRepository>();
            kernel.Bind<IStaffRepository>().To<FileStaffRepository>();
            kernel.Bind<ITimesheetRepository>().To<FileTimesheetRepository>();            
            kernel.Bind<ICommonLeapDataRepository>().To<FileCommonLeapDataRepository>();
            kernel.Bind<ITableRepository>().To<FileTableRepository>();
            kernel.Bind<IPrecedentRepository>().To<FilePrecedentRepository>();
            kernel.Bind<ITaskRepository>().To<FileTaskRepository>();
            kernel.Bind<IAppointmentRepository>().To<FileAppointmentRepository>();
            kernel.Bind<IActivityRepository>().To<ActivityRepository>();

            kernel.Bind<ITaskTemplateRepository>().To<FileTaskTemplateRepository>();
            kernel.Bind<IWordTemplateRepository>().To<FileWordTemplateRepository>();
            kernel.Bind<ILocalPrecedentChangeRepository>().To<FSLocalPrecedentChangeRepository>();
            kernel.Bind<ISyncDataService>().To<SyncDataService>();
            kernel.Bind<ISyncMessageQueue>().To<PersistentSyncMessageQueue>().InSingletonScope();
            kernel.Bind<ISyncMessageCount>().To<FileBasedSyncMessageCount>().InSingletonScope();
            kernel.Bind<IMessageHandlerFactory>().To<MessageHandlerFactory>().InSingletonScope();
            kernel.Bind<ISyncAuthService>().To<SyncAuthService>().InSingletonScope();
            kernel.Bind<INordeDorCommunicator>().To<NordeDorCommunicator>().InSingletonScope();
            kernel.Bind<IRecurringMatterRepository>().To<FileRecurringMatterRepository>();
            kernel.Bind<IMailingRepository>().To<FileMailingRepository>();
            kernel.Bind<IContentDatabaseRepository>().To<ContentDatabaseRepository>().InSingletonScope();
            kernel.Bind<IAccountingDataRepository>().To<FileAccountingDataRepository>();
            kernel.Bind<IOptionRepository>().To<OptionRepository>();
            // Forwarded to the service provider so Ninject consumers get the same configured
            // factory, with the handlers added in BuildServiceProvider, as the typed clients; the
            // kernel then caches the first result.
            kernel.Bind<IHttpClientFactory>().ToMethod(c => Provider.GetRequiredService<IHttpClientFactory>()).InSingletonScope();
            kernel.Bind<ISuperDiaryClient>().ToMethod(c => Provider.GetRequiredService<ISuperDiaryClient>()).InSingletonScope();
            kernel.Bind<IInstanceRepository>().To<InstanceRepository>().InSingletonScope();
            kernel.Bind<IAuthClient>().ToMethod(c => Provider.GetRequiredService<IAuthClient>()).InSingletonScope();
            kernel.Bind<ISyncMessageReadClient>().ToMethod(c => Provider.GetRequiredService<ISyncMessageReadClient>()).InSingletonScope();
        }

        /// <summary>
        /// The scope of T's binding decides whether the result is fresh or shared.
        /// </summary>
        public T Get<T>()
        {
            return kernel.Get<T>();
        }

        private static IServiceProvider BuildServiceProvider()
        {
            IServiceCollection service = new ServiceCollection();
            // The URL comes from the SuperDiaryUrl app setting; if the key is missing, new
            // Uri(null) throws when these options are built.
            service.AddLeapApiClient<ISuperDiaryClient, SuperDiaryClient, SuperDiaryClientOptions>(opt => opt.ServiceUrlBase  = new Uri(System.Configuration.ConfigurationManager.AppSettings["SuperDiaryUrl"]));           

            var dnsEnvironment = ElvoBexHelper.DnsEnvironment;
            service.AddAuthClient(opt => 
            {
                opt.ServiceUrlBase = new Uri(dnsEnvironment.LeapAuthUrl + "oauth/");
                opt.ClientId =  dnsEnvironment.LeapAuthClientId;
                // offline_access is the standard OAuth scope for obtaining a refresh token.
                opt.Scopes = new List<string> { "*", "offline_access" };
            });
                        
            // The token delegate reads ContextManager.CurrentContext each time it is called, not
            // once at registration.
            service.AddLeapSyncMessageReadClient(opt => opt.ServiceUrlBase = new Uri(dnsEnvironment.SyncMessageApiServiceUrl), () => 
                new OAuthToken { TokenType = "Bearer", AccessToken = ContextManager.CurrentContext.Token.Token });

            // Named options run in registration order, so this Clear removes handler actions added
            // earlier for the SuperDiary client's name.
            service.Configure<HttpClientFactoryOptions>(typeof(ISuperDiaryClient).FullName, opt => 
            {
                opt.HttpMessageHandlerBuilderActions.Clear();
            });
            
            service.AddTransient<AddUserAgentHeaderHandler>();
            service.AddSingleton<ITotpGenerator, TotpGenerator>();
            service.AddTransient<AddTotpHeaderHandler>();
            // Registered after the Clear above, so for every named client, the SuperDiary one
            // included, this action runs last and adds the user-agent and TOTP handlers.
            service.ConfigureAll<HttpClientFactoryOptions>(opt =>
            {
                opt.HttpMessageHandlerBuilderActions.Add(builder => 
                {
                    // Both handlers are transient, so each handler pipeline gets its own
                    // instances; a delegating handler cannot be reused in a second pipeline.
                    builder.AdditionalHandlers.Add(builder.Services.GetRequiredService<AddUserAgentHeaderHandler>());
                    builder.AdditionalHandlers.Add(builder.Services.GetRequiredService<AddTotpHeaderHandler>());                   
                });               
            });       

            service.AddHttpClient<IAuthClient, AuthClient>("leapauth");            
            
            return service.BuildServiceProvider();
        }
    }
}
