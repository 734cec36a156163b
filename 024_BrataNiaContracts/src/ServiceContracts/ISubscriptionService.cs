/*
 * Declares request-reply WCF operations that subscribe, under an AccessToken, to a single card,
 * person or matter, each tagged with a caller-supplied requestId and answered with a
 * RequestResult.
 */
using System;
using System.ServiceModel;
using BrataNia.Contracts.DataContracts;
using Leap.Common.Serialization;

namespace BrataNia.Contracts.ServiceContracts
{
    [ServiceContract(Namespace = "http://bratania.example/svc")]
    public interface ISubscriptionService
    {
        [OperationContract]
        RequestResult SubscribeCard(AccessToken token, Guid requestId, Guid cardId);

        [OperationContract]
        RequestResult SubscribePerson(AccessToken token, Guid requestId, Guid personId);

        /// <summary>
        /// Only this operation declares a typed fault, so clients can catch
        /// MatterAccessDeniedException as a FaultException of that type.
        /// </summary>
        [OperationContract]
        [FaultContract(typeof(MatterAccessDeniedException))]
        RequestResult SubscribeMatterNoDocs(AccessToken token, Guid requestId, Guid matterId);
    }
}
