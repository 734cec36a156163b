/*
 * Wraps a query service proxy and keeps a usable channel for it. The constructor creates the proxy
 * and subscribes to Faulted, and OnFaulted aborts and replaces it. Most query methods fetch the
 * proxy through GetOpenedService, which builds a new one unless the current channel is opened.
 * Dispose aborts the channel and clears _comm.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using log4net;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using BrataNia.Contracts;


namespace BrataNia.Client.Sync.Services
{
  public class SyncQueryService : ISyncQueryService, IDisposable
  {
    // ReSharper disable once InconsistentNaming
    private IQueryService _service;
    // ReSharper disable once InconsistentNaming
    private ICommunicationObject _comm;

    public SyncQueryService()
    {
      _service = new ProxyFactory().CreateQueryServiceProxy();
      _comm = (ICommunicationObject)_service;
      _comm.Faulted += OnFaulted;
    }

    private void OnFaulted(object sender, EventArgs e)
    {
      // Abort is used because Close on a faulted channel throws; the replacement proxy is created
      // right after.
      _comm.Abort();
      _service = new ProxyFactory().CreateQueryServiceProxy();
      _comm = (ICommunicationObject)_service;
    }

    public void Dispose()
    {
      if (_comm == null)
      {
        return;
      }

      // Abort ends the channel at once in any state; clearing _comm makes a second Dispose return
      // early.
      _comm.Abort();
      _comm = null;
    }


    public DataFileList GetResyncPackage(AccessToken token)
    {
      if (token == null)
      {
        // Only this method checks its token; the other queries pass their arguments straight to
        // the service.
        throw new ArgumentNullException("token");
      }

      return GetOpenedService().GetResyncPackage(token);
    }

    public SyncData QueryData(AccessToken token, SyncDataType dataType, object dataKey)
    {
      return GetOpenedService().QueryData(token, dataType, dataKey);
    }

    public SyncData QueryDataList(AccessToken token, SyncDataType dataType, List<object> keys)
    {
      return GetOpenedService().QueryDataList(token, dataType, keys);
    }

    public AdminDataVersionList QueryAdminDataVersionList(AccessToken token)
    {
      return GetOpenedService().QueryAdminDataVersionList(token);
    }

    public string QueryFirmBillingDescription(AccessToken token)
    {
      // Calls the current _service directly, without the state check done by GetOpenedService.
      return _service.GetBillingDescriptions(token);
    }

    /// <summary>
    /// Opened is reused and Closed gets a fresh proxy. Any other state, such as Faulted or Created,
    /// gets a fresh proxy, which is returned unopened.
    /// </summary>
    private IQueryService GetOpenedService()
    {
      if (_comm.State == CommunicationState.Opened)
        return _service;

      if (_comm.State == CommunicationState.Closed)
      {
        _service = new ProxyFactory().CreateQueryServiceProxy();
        _comm = (ICommunicationObject)_service;
        _comm.Faulted += OnFaulted;
        return _service;
      }

      _service = new ProxyFactory().CreateQueryServiceProxy();
      _comm = (ICommunicationObject)_service;
      _comm.Faulted += OnFaulted;

      return _service;
    }

  }
}
