/*
 * Declares a disposable query contract in which every member takes an AccessToken. QueryData takes
 * one untyped key and QueryDataList takes several, both chosen by SyncDataType.
 */
using BrataNia.Contracts.DataContracts;
using System;
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Services
{
    public interface ISyncQueryService : IDisposable
    {
        DataFileList GetResyncPackage(AccessToken token);

        SyncData QueryData(AccessToken token, SyncDataType dataType, Object dataKey);

        SyncData QueryDataList(AccessToken token, SyncDataType dataType, List<Object> dataKeys);

        AdminDataVersionList QueryAdminDataVersionList(AccessToken token);

        string QueryFirmBillingDescription(AccessToken token);
    }
}
