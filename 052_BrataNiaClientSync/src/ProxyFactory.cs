/*
 * Creates WCF client channels for six service contracts and puts HTTP headers on every outgoing
 * request. A static constructor reads the sync configuration once and maps each endpoint entry to
 * a contract by its ServiceType. It then builds one ChannelFactory per contract, and every
 * ProxyFactory instance shares these factories. Each factory passes through UseLeapHeaders, which
 * attaches CustomEndpointBehavior; that behavior adds CustomHeaderMessageInspector, whose
 * BeforeSendRequest sets the user agent, bearer token and version headers. A faulted factory is
 * replaced, either from its Faulted event or when a Create method finds it in the Faulted state.
 */
using RenteFen.Client.Common.Session;
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;
using log4net.Config;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Contracts.ServiceContracts;
using RenteFen.Client.Common.Utils;

namespace BrataNia.Client.Sync
{
    public class ProxyFactory : IProxyFactory
    {
        /// <summary>
        /// Endpoint configuration names, one per contract, filled by the static constructor from
        /// the sync configuration; a contract with no matching entry keeps null here.
        /// </summary>
        private static readonly string authServiceEndpointConfigurationName;

        private static readonly string fileServiceEndpointConfigurationName;

        private static readonly string queryServiceEndpointConfigurationName;

        private static readonly string subServiceEndpointConfigurationName;

        private static readonly string commandServiceEndpointConfigurationName;

        private static readonly string syncMessageServiceEndpointConfigurationName;

        /// <summary>
        /// Static channel factories created once by the static constructor and shared by all
        /// instances; they are reassigned whenever found faulted, so each field holds the current
        /// factory for its contract.
        /// </summary>
        private static ChannelFactory<IAuthenticationService> _authServiceChannelFactory;

        private static ChannelFactory<IFileService> _fileServiceChannelFactory;

        private static ChannelFactory<IQueryService> _queryServiceChannelFactory;

        private static ChannelFactory<ISubscriptionService> _subServiceChannelFactory;
        private static ChannelFactory<ISyncMessageService> _syncMessageServiceChannelFactory;

        private static ChannelFactory<ICommandService> _commandServiceChannelFactory;

        /// <summary>
        /// Holds no state of its own; every instance hands out channels from the same static
        /// factories.
        /// </summary>
        public ProxyFactory()
        {
        }

        private static readonly ClientSyncConfig config;

        /// <summary>
        /// Runs once, before the type is first used. Type.GetType resolves each entry's ServiceType
        /// string, and an entry whose type does not resolve or matches none of the six contracts is
        /// skipped. When two entries match the same contract, the later name wins. The factories
        /// are built only after the loop, so every name is already known.
        /// </summary>
        static ProxyFactory()
        {
            config = ContextManager.CurrentContext.SyncConfiguration;

            foreach (ServiceEndpointElement item in config.ServiceEndpoints)
            {
                var serviceType = Type.GetType(item.ServiceType);
                if (serviceType == typeof(IAuthenticationService))
                {
                    authServiceEndpointConfigurationName = item.Name;
                }
                else if (serviceType == typeof(IFileService))
                {
                    fileServiceEndpointConfigurationName = item.Name;
                }
                else if (serviceType == typeof(IQueryService))
                {
                    queryServiceEndpointConfigurationName = item.Name;
                }
                else if (serviceType == typeof(ICommandService))
                {
                    commandServiceEndpointConfigurationName = item.Name;
                }
                else if (serviceType == typeof(ISubscriptionService))
                {
                    subServiceEndpointConfigurationName = item.Name;
                }
                else if (serviceType == typeof(ISyncMessageService))
                {
                    syncMessageServiceEndpointConfigurationName = item.Name;
                }
            }

            // UseLeapHeaders adds the header behavior and returns the same factory, so each
            // channel created from it sends the custom headers; the Faulted subscription lets the
            // factory be replaced.
            _authServiceChannelFactory = new ChannelFactory<IAuthenticationService>(authServiceEndpointConfigurationName).UseLeapHeaders();
            _authServiceChannelFactory.Faulted += OnAuthServiceChannelFactoryFaulted;

            _fileServiceChannelFactory = new ChannelFactory<IFileService>(fileServiceEndpointConfigurationName).UseLeapHeaders();
            _fileServiceChannelFactory.Faulted += OnFileServiceChannelFactoryFaulted;

            _queryServiceChannelFactory = new ChannelFactory<IQueryService>(queryServiceEndpointConfigurationName).UseLeapHeaders();
            _queryServiceChannelFactory.Faulted += OnQueryServiceChannelFactoryFaulted;

            _commandServiceChannelFactory = new ChannelFactory<ICommandService>(commandServiceEndpointConfigurationName).UseLeapHeaders();
            _commandServiceChannelFactory.Faulted += OnCommandServiceChannelFactoryFaulted;

            _syncMessageServiceChannelFactory = new ChannelFactory<ISyncMessageService>(syncMessageServiceEndpointConfigurationName).UseLeapHeaders();
            _syncMessageServiceChannelFactory.Faulted += OnSyncMessageServiceChannelFactoryFaulted;

            _subServiceChannelFactory = new ChannelFactory<ISubscriptionService>(subServiceEndpointConfigurationName).UseLeapHeaders();
            _subServiceChannelFactory.Faulted += OnSubServiceChannelFactoryFaulted;

        }

        /// <summary>
        /// Aborts the faulted factory and builds a replacement from the same configuration name
        /// with the header behavior attached; the other five handlers follow the same pattern for
        /// their own contract.
        /// </summary>
        private static void OnSubServiceChannelFactoryFaulted(object sender, EventArgs e)
        {
            _subServiceChannelFactory.Abort();
            _subServiceChannelFactory = new ChannelFactory<ISubscriptionService>(subServiceEndpointConfigurationName).UseLeapHeaders();
        }
        private static void OnSyncMessageServiceChannelFactoryFaulted(object sender, EventArgs e)
        {
            _syncMessageServiceChannelFactory.Abort();
            _syncMessageServiceChannelFactory = new ChannelFactory<ISyncMessageService>(syncMessageServiceEndpointConfigurationName).UseLeapHeaders();
        }
        private static void OnCommandServiceChannelFactoryFaulted(object sender, EventArgs e)
        {
            _commandServiceChannelFactory.Abort();
            _commandServiceChannelFactory = new ChannelFactory<ICommandService>(commandServiceEndpointConfigurationName).UseLeapHeaders();
        }

        private static void OnQueryServiceChannelFactoryFaulted(object sender, EventArgs e)
        {
            _queryServiceChannelFactory.Abort();
            _queryServiceChannelFactory = new ChannelFactory<IQueryService>(queryServiceEndpointConfigurationName).UseLeapHeaders();
        }

        private static void OnFileServiceChannelFactoryFaulted(object sender, EventArgs e)
        {
            _fileServiceChannelFactory.Abort();
            _fileServiceChannelFactory = new ChannelFactory<IFileService>(fileServiceEndpointConfigurationName).UseLeapHeaders();
        }

        private static void OnAuthServiceChannelFactoryFaulted(object sender, EventArgs e)
        {
            _authServiceChannelFactory.Abort();
            _authServiceChannelFactory = new ChannelFactory<IAuthenticationService>(authServiceEndpointConfigurationName).UseLeapHeaders();
        }

        /// <summary>
        /// Rebuilds the factory when it is in the Faulted state before creating a channel, so a
        /// caller gets a channel from a usable factory even if the Faulted handler has not replaced
        /// it yet; each of the other Create methods makes the same check.
        /// </summary>
        public IAuthenticationService CreateAuthServiceProxy()
        {
            if (_authServiceChannelFactory.State == CommunicationState.Faulted)
            {
                _authServiceChannelFactory = new ChannelFactory<IAuthenticationService>(authServiceEndpointConfigurationName).UseLeapHeaders();
            }

            return _authServiceChannelFactory.CreateChannel();
        }

        public IFileService CreateFileServiceProxy()
        {
            if (_fileServiceChannelFactory.State == CommunicationState.Faulted)
            {
                _fileServiceChannelFactory = new ChannelFactory<IFileService>(fileServiceEndpointConfigurationName).UseLeapHeaders();
            }

            return _fileServiceChannelFactory.CreateChannel();
        }

        public IQueryService CreateQueryServiceProxy()
        {
            if (_queryServiceChannelFactory.State == CommunicationState.Faulted)
            {
                _queryServiceChannelFactory = new ChannelFactory<IQueryService>(queryServiceEndpointConfigurationName).UseLeapHeaders();
            }

            return _queryServiceChannelFactory.CreateChannel();
        }

        public ISubscriptionService CreateSubscriptionServiceProxy()
        {
            if (_subServiceChannelFactory.State == CommunicationState.Faulted)
            {
                _subServiceChannelFactory = new ChannelFactory<ISubscriptionService>(subServiceEndpointConfigurationName).UseLeapHeaders();
            }

            return _subServiceChannelFactory.CreateChannel();
        }

        public ICommandService CreateCommandServiceProxy()
        {
            if (_commandServiceChannelFactory.State == CommunicationState.Faulted)
            {
                _commandServiceChannelFactory = new ChannelFactory<ICommandService>(commandServiceEndpointConfigurationName).UseLeapHeaders();
            }

            return _commandServiceChannelFactory.CreateChannel();
        }
        public ISyncMessageService CreateSyncMessageServiceProxy()
        {
            if (_syncMessageServiceChannelFactory.State == CommunicationState.Faulted)
            {
                _syncMessageServiceChannelFactory = new ChannelFactory<ISyncMessageService>(syncMessageServiceEndpointConfigurationName).UseLeapHeaders();
            }

            return _syncMessageServiceChannelFactory.CreateChannel();
        }
    }

    /// <summary>
    /// Adds the header inspector on the client side only; the dispatch, binding and validation
    /// hooks do nothing.
    /// </summary>
    public class CustomEndpointBehavior : IEndpointBehavior
    {
        public void ApplyClientBehavior(ServiceEndpoint endpoint, ClientRuntime clientRuntime)
        {
            clientRuntime.MessageInspectors.Add(new CustomHeaderMessageInspector());
        }

        public void AddBindingParameters(ServiceEndpoint endpoint, BindingParameterCollection bindingParameters) { /* no op */ }

        public void ApplyDispatchBehavior(ServiceEndpoint endpoint, EndpointDispatcher endpointDispatcher) { /* no op */ }

        public void Validate(ServiceEndpoint endpoint) { /* no op */ }
    }

    /// <summary>
    /// Sets the HTTP headers on each outgoing message. The user agent, header value generator and
    /// session tracker are static, built once by the static constructor and shared by every
    /// inspector instance.
    /// </summary>
    public class CustomHeaderMessageInspector : IClientMessageInspector
    {
        private static readonly log4net.ILog _log = log4net.LogManager.GetLogger("CustomHeaderMessageInspector");
        private static readonly string _userAgentString;
        private static readonly ITotpGenerator _totpGenerator;
        private static readonly ISessionTracker _sessionTracker;

        static CustomHeaderMessageInspector()
        {
            _userAgentString = UserAgentHelper.CCUserAgentString;
            _totpGenerator = new TotpGenerator();
            _sessionTracker = new SessionTracker(ElvoBexHelper.ElvoBexNetClientDataFolder);
        }

        /// <summary>
        /// Builds a fresh HttpRequestMessageProperty for each request and stores it under the
        /// property's well-known name. This replaces any property of that name the message already
        /// carries, so headers another component put there would be lost.
        /// </summary>
        public object BeforeSendRequest(ref Message request, IClientChannel channel)
        {
            var httpRequestMessage = new HttpRequestMessageProperty();
            httpRequestMessage.Headers["user-agent"] = _userAgentString;

            // The session is read on each request, so a token obtained or changed after startup is
            // used by the next call.
            var session = _sessionTracker.GetSession();
            //Add LEAPData authorization header if we have the system token. 
            if (!string.IsNullOrEmpty(session?.AuthInfo?.Token))
            {
                httpRequestMessage.Headers["Authorization"] = $"Bearer {session?.AuthInfo?.Token}";
            }
            else
            {
                // With no token the request still goes out, only without an Authorization header;
                // just a warning is logged.
                _log.Warn("Auth header token was empty.");
            }
            httpRequestMessage.Headers["x-LEAPData-Version"] = "1";
            // Both x-LEAPData headers go on every request whether or not a token exists; the Type
            // header holds a value the generator produces anew for each request.
            httpRequestMessage.Headers["x-LEAPData-Type"] = _totpGenerator.GenerateTotp();

            request.Properties[HttpRequestMessageProperty.Name] = httpRequestMessage;
            // Returning null passes no correlation state to AfterReceiveReply, which does nothing
            // with the reply.
            return null;
        }

        public void AfterReceiveReply(ref Message reply, object correlationState) { /* no op */ }
    }

    public static class ChannelFactoryExtension
    {
        /// <summary>
        /// Adds one CustomEndpointBehavior and returns the same factory so it can be chained after
        /// the constructor; calling it twice on one factory adds two behaviors and thus two
        /// inspectors.
        /// </summary>
        public static ChannelFactory<T> UseLeapHeaders<T>(this ChannelFactory<T> factory)
        {
            factory.Endpoint.EndpointBehaviors.Add(new CustomEndpointBehavior());
            return factory;
        }
    }
}
