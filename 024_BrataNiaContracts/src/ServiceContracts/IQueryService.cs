/*
 * Declares the WCF contract a client uses to read sync data, admin data, resync packages and
 * version information, passing an AccessToken on every call except CheckAppVersion. Request-reply
 * operations hand back SyncData, lists or strings directly. The one-way operations take a
 * caller-chosen requestId and return nothing. GetResonseOfAsyncRequest takes a token and a
 * requestId of the same Guid form.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Collections.Generic;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Contracts.ServiceContracts
{
    [ServiceContract(Namespace = "http://bratania.example/svc")]
    public interface IQueryService
    {
        [OperationContract]
        SyncData QueryData(AccessToken token, SyncDataType dataType, object key);

        [OperationContract]
        SyncData QueryDataList(AccessToken token, SyncDataType dataType, List<object> keys);

        [OperationContract]
        SyncData QueryAdminData(AccessToken token, AdminDataType dataType);

        /// <summary>
        /// One-way counterpart of QueryData with an added requestId: the caller receives no return
        /// value and no fault from this call.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void QueryDataAsynch(AccessToken token, Guid requestId, SyncDataType dataType, object key);

        [OperationContract]
        AdminDataVersionList QueryAdminDataVersionList(AccessToken token);

        /// <summary>
        /// Unlike CheckAppVersionV2, this needs no AccessToken.
        /// </summary>
        [OperationContract]
        string CheckAppVersion(string currentVersion);

        [OperationContract]
        string CheckAppVersionV2(AccessToken token, string currentVersion);

        /// <summary>
        /// Obsolete, so callers compile with a warning naming GetCachedResyncPackage, which has the
        /// same signature.
        /// </summary>
        [OperationContract]
        [Obsolete("Use GetCachedResyncPackage() instead")]
        DataFileList GetResyncPackage(AccessToken token);

        [OperationContract]
        DataFileList GetCachedResyncPackage(AccessToken token);

        /// <summary>
        /// Takes the caller's UserDataListVersion and returns SyncData rather than the DataFileList
        /// of the full package operations.
        /// </summary>
        [OperationContract]
        SyncData GetResyncPackageDelta(AccessToken token, UserDataListVersion version);

        /// <summary>
        /// Obsolete in favour of GetNonArchivedMatterListAsync, which takes the same token and
        /// requestId.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        [Obsolete("Use GetNonArchivedMatterListAsync instead.")]
        void GetMatterListAsync(AccessToken token, Guid requestId);

        [OperationContract(IsOneWay = true)]
        void GetNonArchivedMatterListAsync(AccessToken token, Guid requestId);

        [OperationContract(IsOneWay = true)]
        void GetCardListAsync(AccessToken token, Guid requestId);

        [OperationContract(IsOneWay = true)]
        void GetPersonListAsync(AccessToken token, Guid requestId);

        [OperationContract(IsOneWay = true)]
        void GetCustomPrecedentListAsync(AccessToken token, Guid requestId);

        [OperationContract(IsOneWay = true)]
        [Obsolete("Use NotifyWhenCachedResyncPackageReady instead.")]
        void NotifyWhenResyncPackageReady(Guid requestId, AccessToken token);

        /// <summary>
        /// Takes requestId before token, the reverse of the Get...ListAsync operations, so
        /// positional callers must keep this order.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void NotifyWhenCachedResyncPackageReady(Guid requestId, AccessToken token);

        [OperationContract]
        DataContracts.AsyncResponse GetResonseOfAsyncRequest(AccessToken token, Guid requestId);

        [OperationContract]
        string GetBillingDescriptions(AccessToken token);
    }
}
