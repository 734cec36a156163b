/*
 * Declares four one-way operations that push request errors, sync data files, XmlSyncData and
 * version list entries to a receiver, which sends nothing back.
 */
using System;
using System.ServiceModel;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Contracts.ServiceContracts
{
    public interface ISyncCallback
    {
        [OperationContract(IsOneWay = true)]
        void OnRequestError(Guid requestId, object reason);

        [OperationContract(IsOneWay = true)]
        void OnSyncDataFile(string file);

        [OperationContract(IsOneWay = true)]
        void OnSyncData(XmlSyncData data);

      [OperationContract(IsOneWay = true)]
        void OnSyncListEntry(VersionListEntry entry);
    }
}
