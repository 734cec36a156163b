namespace BrataNia.Client.Sync.Services
{
    using BrataNia.Contracts.DataContracts;
    using BrataNia.Contracts.ServiceContracts;
    using System;
    using System.ServiceModel;

    /// <summary>
    /// Calls the auth service through a fresh proxy for each request.
    /// </summary>
    public class SyncAuthService : ISyncAuthService, IDisposable
    {
        private ICommunicationObject _comm;

        public void Dispose()
        {
            if (_comm == null)
            {
                return;
            }
            // Close is only valid on an opened channel; any other state is aborted.
            if (_comm.State == CommunicationState.Opened)
            {
                _comm.Close();
            }
            else
            {
                _comm.Abort();
            }
        }

        public bool LogOn(AccessToken token)
        {
            var proxyFactory = new ProxyFactory();

            // The proxy is not stored in _comm, so Dispose does not close it.
            var serivce = proxyFactory.CreateAuthServiceProxy();

            return serivce.LogOn(token);
        }

        public UserMetaData GetUserMetaData(AccessToken token)
        {
            var proxyFactory = new ProxyFactory();

            var serivce = proxyFactory.CreateAuthServiceProxy();

            return serivce.GetUserMetaData(token);
        }
    }

}
