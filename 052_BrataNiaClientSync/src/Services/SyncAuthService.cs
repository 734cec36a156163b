/*
 * Wraps the auth service for log-on and user metadata lookups, creating a fresh proxy for each
 * call and releasing it in a finally block. Release closes an opened channel and aborts it in any
 * other case.
 */
namespace BrataNia.Client.Sync.Services
{
    using BrataNia.Contracts.DataContracts;
    using BrataNia.Contracts.ServiceContracts;
    using System;
    using System.ServiceModel;

    public class SyncAuthService : ISyncAuthService, IDisposable
    {
        private ICommunicationObject _comm;

        public void Dispose()
        {
            Release(_comm);
        }

        /// <summary>
        /// Accepts object so any proxy can be passed; anything that is not an ICommunicationObject
        /// is ignored.
        /// </summary>
        private static void Release(object proxy)
        {
            var comm = proxy as ICommunicationObject;
            if (comm == null)
            {
                return;
            }
            try
            {
                // Close is attempted only on an opened channel; if it fails with a communication
                // or timeout error, control falls through to Abort. Other exceptions from Close
                // propagate.
                if (comm.State == CommunicationState.Opened)
                {
                    comm.Close();
                    return;
                }
            }
            catch (CommunicationException)
            {
            }
            catch (TimeoutException)
            {
            }
            comm.Abort();
        }

        public bool LogOn(AccessToken token)
        {
            var proxyFactory = new ProxyFactory();

            // The proxy is released as soon as the call completes.
            var service = proxyFactory.CreateAuthServiceProxy();

            try
            {
                return service.LogOn(token);
            }
            finally
            {
                // The return value is computed before finally runs, so the proxy is released
                // whether the call returns or throws.
                Release(service);
            }
        }

        public UserMetaData GetUserMetaData(AccessToken token)
        {
            var proxyFactory = new ProxyFactory();

            var service = proxyFactory.CreateAuthServiceProxy();

            try
            {
                return service.GetUserMetaData(token);
            }
            finally
            {
                Release(service);
            }
        }
    }

}
