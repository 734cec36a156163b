/*
 * Declares factory methods that each return a proxy for one service contract: authentication,
 * file, query, subscription, command and sync message.
 */
using BrataNia.Contracts;
using BrataNia.Contracts.ServiceContracts;

namespace BrataNia.Client.Sync
{
    public interface IProxyFactory
    {
        IAuthenticationService CreateAuthServiceProxy();
        IFileService CreateFileServiceProxy();
        IQueryService CreateQueryServiceProxy();
        ISubscriptionService CreateSubscriptionServiceProxy();
        ICommandService CreateCommandServiceProxy();

	 	 ISyncMessageService CreateSyncMessageServiceProxy();
	 }
}
