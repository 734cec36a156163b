/*
 * Declares a WCF contract to fetch or count pending Message items for an AccessToken, plus a wait
 * operation exposed through the Begin/End asynchronous pattern.
 */
using System;
using System.ServiceModel;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Contracts.ServiceContracts
{
    [ServiceContract(Namespace = "http://officexpress.example/svc")]
    public interface ISyncMessageService
    {
        [OperationContract]
        Message[] GetMessages(AccessToken token);

        [OperationContract]
        int GetMessageCount(AccessToken token);

        /// <summary>
        /// With AsyncPattern, this Begin/End pair forms one WaitSyncMessage operation.
        /// EndWaitSyncMessage carries no attribute because WCF pairs it by name, and its Message
        /// array becomes the reply.
        /// </summary>
        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginWaitSyncMessage(AccessToken token, AsyncCallback callback, object state);

        Message[] EndWaitSyncMessage(IAsyncResult result);
    }
}
