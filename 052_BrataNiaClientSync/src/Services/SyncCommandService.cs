/*
 * Sends one-way commands such as deletes, moves and terms acceptance to the command service. Each
 * method reads the access token from ContextManager.CurrentContext and creates a new command
 * proxy. It closes the proxy after the call succeeds. On any failure it aborts the proxy and
 * rethrows. No proxy is shared between calls, so methods may run in any order.
 */
namespace BrataNia.Client.Sync.Services
{
    using Configuration;
    using BrataNia.Contracts.DataContracts;
    using BrataNia.Contracts.ServiceContracts;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.ServiceModel;

    internal class SyncCommandService : ISyncCommandService
    {
        public void DeleteSearch(IEnumerable<Guid> searchIdList, Guid requestId)
        {
            // Declared before the try so the catch block can abort it; it is still null if reading
            // the token or creating the proxy throws, and then nothing is aborted.
            ICommandService service = null;
            try
            {
                AccessToken token = ContextManager.CurrentContext.Token;
                service = new ProxyFactory().CreateCommandServiceProxy();
                // The Guid list is boxed into an object array because Delete is generic over
                // SyncDataType; here the type is SearchCriteria. A null list throws inside the
                // try, before any service call.
                service.Delete(token, requestId, SyncDataType.SearchCriteria, searchIdList.Cast<object>().ToArray());
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    // If Close itself throws, the catch block aborts the same channel and
                    // rethrows.
                    comm.Close();
                }
            }
            catch
            {
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    comm.Abort();
                }
                throw;
            }
        }

        public void SaveSearchTermsAcceptance(Guid instanceId, Guid requestId)
        {
            ICommandService service = null;
            try
            {
                AccessToken token = ContextManager.CurrentContext.Token;
                service = new ProxyFactory().CreateCommandServiceProxy();
                // Only the token and requestId reach the service.
                service.AcceptSearchTermsAndCondition(token, requestId);
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    comm.Close();
                }
            }
            catch
            {
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    comm.Abort();
                }
                throw;
            }
        }

        public void MoveSearchToMatter(Guid searchId, Guid matterId)
        {
            ICommandService service = null;
            try
            {
                AccessToken token = ContextManager.CurrentContext.Token;
                service = new ProxyFactory().CreateCommandServiceProxy();
                service.MoveSearchToMatter(token, searchId, matterId);
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    comm.Close();
                }
            }
            catch
            {
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    comm.Abort();
                }
                throw;
            }
        }

        public void DeleteInstance(Guid instanceId)
        {
            ICommandService service = null;
            try
            {
                AccessToken token = ContextManager.CurrentContext.Token;
                service = new ProxyFactory().CreateCommandServiceProxy();
                // Unlike the other commands, only the token's FirmId is sent, not the whole token.
                service.DeleteInstance(token.FirmId, instanceId);
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    comm.Close();
                }
            }
            catch
            {
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    comm.Abort();
                }
                throw;
            }
        }

        public void DeleteSyncMessage(Guid messageId)
        {
            ICommandService service = null;
            try
            {
                AccessToken token = ContextManager.CurrentContext.Token;
                service = new ProxyFactory().CreateCommandServiceProxy();
                service.DeleteSyncMessage(token, messageId);
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    comm.Close();
                }
            }
            catch
            {
                var comm = service as ICommunicationObject;
                if (comm != null)
                {
                    comm.Abort();
                }
                throw;
            }
        }
    }
}
