using System;
using System.ServiceModel;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Contracts.ServiceContracts
{
    [ServiceContract(Namespace = "http://bratania.example/svc")]
    public interface ICommandService
    {
        [OperationContract]
        void SaveUserData(AccessToken token, Guid requestId, SyncData data);

        [OperationContract]
        void SaveAdminData(AccessToken token, string key, string dataXml);

        [OperationContract]
        void Delete(AccessToken token, Guid requestId, SyncDataType dataType, object[] keys);

        [OperationContract]
        void AcceptSearchTermsAndCondition(AccessToken token, Guid requestId);

        [OperationContract]
        void MoveSearchToMatter(AccessToken token, Guid searchId, Guid matterId);

        [OperationContract]
        void DeleteInstance(Guid firmId, Guid instanceId);

        [OperationContract]
        void DeleteSyncMessage(AccessToken token, Guid messageId);
    }
}
