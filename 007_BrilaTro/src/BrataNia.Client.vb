''' <summary>
''' Wraps a WCF client channel for the IQueryService contract so callers can invoke the remote query
''' operations as ordinary methods. The constructors only decide how ClientBase finds the endpoint:
''' from the application configuration by name, or from a binding and address given in code. Every
''' operation forwards its arguments unchanged to MyBase.Channel and returns whatever the channel
''' returns. Every operation also comes as a pair: a blocking method and a Task-returning variant
''' that hands back the channel's task unawaited. One group takes a caller-supplied request Guid and
''' returns nothing, alongside GetResonseOfAsyncRequest, which takes a token and request Guid and
''' returns an AsyncResponse.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
Public Class QueryServiceClient
    Inherits Global.System.ServiceModel.ClientBase(Of IQueryService)
    Implements IQueryService

    ''' <summary>
    ''' Uses the endpoint configured for IQueryService in the application configuration file;
    ''' ClientBase fails if the configuration does not hold exactly one such endpoint.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Selects the client endpoint element whose name matches endpointConfigurationName, taking
    ''' both binding and address from configuration.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' Takes the binding and settings from the named configuration endpoint but replaces its
    ''' address with remoteAddress, which must be a valid URI string.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    ''' <summary>
    ''' Same as the string overload, but with a ready-made EndpointAddress, which can also carry
    ''' identity and headers.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    ''' <summary>
    ''' Builds the endpoint entirely in code, so no configuration entry is read or needed.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Fetches one SyncData for a single key of the given dataType; key is typed Object, so its
    ''' runtime type must be one the service contract can serialize.
    ''' </summary>
    Public Function QueryData(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal key As Object) As Global.BrataNia.Contracts.DataContracts.SyncData Implements IQueryService.QueryData
        Return MyBase.Channel.QueryData(token, dataType, key)
    End Function

    ''' <summary>
    ''' Task form of QueryData; the channel's task is returned as-is, so a service fault or
    ''' communication failure comes through that task when awaited.
    ''' </summary>
    Public Function QueryDataAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal key As Object) As System.Threading.Tasks.Task(Of Global.BrataNia.Contracts.DataContracts.SyncData) Implements IQueryService.QueryDataAsync
        Return MyBase.Channel.QueryDataAsync(token, dataType, key)
    End Function

    ''' <summary>
    ''' Batch form of QueryData: keys is sent as one array and a single SyncData comes back for the
    ''' whole set, not one per key.
    ''' </summary>
    Public Function QueryDataList(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal keys() As Object) As Global.BrataNia.Contracts.DataContracts.SyncData Implements IQueryService.QueryDataList
        Return MyBase.Channel.QueryDataList(token, dataType, keys)
    End Function

    Public Function QueryDataListAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal keys() As Object) As System.Threading.Tasks.Task(Of Global.BrataNia.Contracts.DataContracts.SyncData) Implements IQueryService.QueryDataListAsync
        Return MyBase.Channel.QueryDataListAsync(token, dataType, keys)
    End Function

    ''' <summary>
    ''' Admin data is selected only by AdminDataType; no key is sent.
    ''' </summary>
    Public Function QueryAdminData(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.AdminDataType) As Global.BrataNia.Contracts.DataContracts.SyncData Implements IQueryService.QueryAdminData
        Return MyBase.Channel.QueryAdminData(token, dataType)
    End Function

    Public Function QueryAdminDataAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.AdminDataType) As System.Threading.Tasks.Task(Of Global.BrataNia.Contracts.DataContracts.SyncData) Implements IQueryService.QueryAdminDataAsync
        Return MyBase.Channel.QueryAdminDataAsync(token, dataType)
    End Function

    ''' <summary>
    ''' Unlike QueryDataAsync, this is a separate operation that returns nothing: the caller
    ''' supplies requestId and gets no SyncData from this call.
    ''' </summary>
    Public Sub QueryDataAsynch(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal key As Object) Implements IQueryService.QueryDataAsynch
        MyBase.Channel.QueryDataAsynch(token, requestId, dataType, key)
    End Sub

    ''' <summary>
    ''' Task form of QueryDataAsynch; the task carries only completion or failure, never data.
    ''' </summary>
    Public Function QueryDataAsynchAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal key As Object) As System.Threading.Tasks.Task Implements IQueryService.QueryDataAsynchAsync
        Return MyBase.Channel.QueryDataAsynchAsync(token, requestId, dataType, key)
    End Function

    Public Function QueryAdminDataVersionList(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken) As Global.BrataNia.Contracts.DataContracts.AdminDataVersionList Implements IQueryService.QueryAdminDataVersionList
        Return MyBase.Channel.QueryAdminDataVersionList(token)
    End Function

    Public Function QueryAdminDataVersionListAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken) As System.Threading.Tasks.Task(Of Global.BrataNia.Contracts.DataContracts.AdminDataVersionList) Implements IQueryService.QueryAdminDataVersionListAsync
        Return MyBase.Channel.QueryAdminDataVersionListAsync(token)
    End Function

    ''' <summary>
    ''' The only pair that takes no AccessToken; the version goes out as a plain string and the
    ''' reply is a string.
    ''' </summary>
    Public Function CheckAppVersion(ByVal currentVersion As String) As String Implements IQueryService.CheckAppVersion
        Return MyBase.Channel.CheckAppVersion(currentVersion)
    End Function

    Public Function CheckAppVersionAsync(ByVal currentVersion As String) As System.Threading.Tasks.Task(Of String) Implements IQueryService.CheckAppVersionAsync
        Return MyBase.Channel.CheckAppVersionAsync(currentVersion)
    End Function

    ''' <summary>
    ''' Returns the DataFileList directly, whereas NotifyWhenResyncPackageReady takes a requestId
    ''' and returns nothing.
    ''' </summary>
    Public Function GetResyncPackage(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken) As Global.BrataNia.Contracts.DataContracts.DataFileList Implements IQueryService.GetResyncPackage
        Return MyBase.Channel.GetResyncPackage(token)
    End Function

    Public Function GetResyncPackageAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken) As System.Threading.Tasks.Task(Of Global.BrataNia.Contracts.DataContracts.DataFileList) Implements IQueryService.GetResyncPackageAsync
        Return MyBase.Channel.GetResyncPackageAsync(token)
    End Function

    ''' <summary>
    ''' Despite its name this is a blocking Sub on the proxy; the Task-returning version is
    ''' GetMatterListAsyncAsync, and the card and person lists follow the same shape.
    ''' </summary>
    Public Sub GetMatterListAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) Implements IQueryService.GetMatterListAsync
        MyBase.Channel.GetMatterListAsync(token, requestId)
    End Sub

    Public Function GetMatterListAsyncAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As System.Threading.Tasks.Task Implements IQueryService.GetMatterListAsyncAsync
        Return MyBase.Channel.GetMatterListAsyncAsync(token, requestId)
    End Function

    Public Sub GetCardListAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) Implements IQueryService.GetCardListAsync
        MyBase.Channel.GetCardListAsync(token, requestId)
    End Sub

    Public Function GetCardListAsyncAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As System.Threading.Tasks.Task Implements IQueryService.GetCardListAsyncAsync
        Return MyBase.Channel.GetCardListAsyncAsync(token, requestId)
    End Function

    Public Sub GetPersonListAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) Implements IQueryService.GetPersonListAsync
        MyBase.Channel.GetPersonListAsync(token, requestId)
    End Sub

    Public Function GetPersonListAsyncAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As System.Threading.Tasks.Task Implements IQueryService.GetPersonListAsyncAsync
        Return MyBase.Channel.GetPersonListAsyncAsync(token, requestId)
    End Function

    ''' <summary>
    ''' Parameter order is requestId then token, the reverse of the list and response methods;
    ''' swapped arguments do not compile, because Guid and AccessToken differ.
    ''' </summary>
    Public Sub NotifyWhenResyncPackageReady(ByVal requestId As System.Guid, ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken) Implements IQueryService.NotifyWhenResyncPackageReady
        MyBase.Channel.NotifyWhenResyncPackageReady(requestId, token)
    End Sub

    Public Function NotifyWhenResyncPackageReadyAsync(ByVal requestId As System.Guid, ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken) As System.Threading.Tasks.Task Implements IQueryService.NotifyWhenResyncPackageReadyAsync
        Return MyBase.Channel.NotifyWhenResyncPackageReadyAsync(requestId, token)
    End Function

    ''' <summary>
    ''' Takes the same token and requestId pair as the request-id operations and returns an
    ''' AsyncResponse; the proxy adds no polling or waiting of its own.
    ''' </summary>
    Public Function GetResonseOfAsyncRequest(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As Global.BrataNia.Contracts.DataContracts.AsyncResponse Implements IQueryService.GetResonseOfAsyncRequest
        Return MyBase.Channel.GetResonseOfAsyncRequest(token, requestId)
    End Function

    Public Function GetResonseOfAsyncRequestAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As System.Threading.Tasks.Task(Of Global.BrataNia.Contracts.DataContracts.AsyncResponse) Implements IQueryService.GetResonseOfAsyncRequestAsync
        Return MyBase.Channel.GetResonseOfAsyncRequestAsync(token, requestId)
    End Function

    ''' <summary>
    ''' Billing descriptions come back as one String rather than a data contract, so any structure
    ''' inside it is for the caller to interpret.
    ''' </summary>
    Public Function GetBillingDescriptions(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken) As String Implements IQueryService.GetBillingDescriptions
        Return MyBase.Channel.GetBillingDescriptions(token)
    End Function

    Public Function GetBillingDescriptionsAsync(ByVal token As Global.BrataNia.Contracts.DataContracts.AccessToken) As System.Threading.Tasks.Task(Of String) Implements IQueryService.GetBillingDescriptionsAsync
        Return MyBase.Channel.GetBillingDescriptionsAsync(token)
    End Function
End Class
