using System.ServiceModel;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Contracts.ServiceContracts
{
    [ServiceContract(Namespace = "http://bratania.example/svc")]
    public interface IAuthenticationService
    {
        [OperationContract]
        bool LogOn(AccessToken token);

        [OperationContract]
        UserMetaData GetUserMetaData(AccessToken token);
    }
}
