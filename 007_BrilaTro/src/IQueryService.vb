' Declares the client-side WCF contract for a query service that returns synchronisation data,
' admin data, version information, resync packages and billing descriptions. Every operation
' except CheckAppVersion takes an AccessToken. Request/reply operations return their result
' directly. The one-way operations take a requestId Guid from the caller and return nothing, and
' GetResonseOfAsyncRequest is the operation here that takes a token and a requestId and returns
' data, an AsyncResponse. Each operation has a blocking form and a Task-returning form that share
' one Action.
Option Strict Off
Option Explicit On

Imports System.ServiceModel

''' <summary>
''' 
''' Note that this file is auto-generated, but added to the project to avoid annoying prompt 
''' to update the service each time a service is regenerated.  We wish to avoid prompts as 
''' they inevitably get ignored.
''' 
''' </summary>

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute([Namespace]:="http://services.example/svc", ConfigurationName:="IQueryService")>  _
Public Interface IQueryService

    ''' <summary>
    ''' Because key is typed Object, the DataContractSerializer cannot tell from the signature what
    ''' will be on the wire. Each ServiceKnownType registers a type it may meet in the key or in the
    ''' reply, including Object() for array values and the JsonSyncData, FileSyncData and
    ''' XmlSyncData types. A key of a non-primitive type that is not listed cannot be serialized.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/QueryData", ReplyAction:="http://services.example/svc/IQueryService/QueryDataResponse"),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AccessToken)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AdminDataType)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AdminDataVersionList)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AdminDataVersion)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.DataFileList)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.DataFile)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AsyncResponse)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Object())),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.SyncDataType)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.SyncData)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.JsonSyncData)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.FileSyncData)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.XmlSyncData))> _
    Function QueryData(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal key As Object) As Global.BrataNia.Contracts.DataContracts.SyncData

    ''' <summary>
    ''' Completes with the same SyncData that the blocking QueryData returns, once the reply
    ''' arrives.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/QueryData", ReplyAction:="http://services.example/svc/IQueryService/QueryDataResponse")>  _
    Function QueryDataAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal key As Object) As System.Threading.Tasks.Task(Of Global.BrataNia.Contracts.DataContracts.SyncData)

    ''' <summary>
    ''' Batch form of QueryData: keys() carries several Object keys in one message, answered by a
    ''' single SyncData. The same known-type list covers each element of the array.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/QueryDataList", ReplyAction:="http://services.example/svc/IQueryService/QueryDataListResponse"),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AccessToken)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AdminDataType)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AdminDataVersionList)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AdminDataVersion)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.DataFileList)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.DataFile)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AsyncResponse)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Object())),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.SyncDataType)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.SyncData)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.JsonSyncData)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.FileSyncData)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.XmlSyncData))> _
    Function QueryDataList(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal keys() As Object) As Global.BrataNia.Contracts.DataContracts.SyncData

    ''' <summary>
    ''' As with QueryDataAsync, the Task completes only when the single SyncData reply for the whole
    ''' key array has arrived.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/QueryDataList", ReplyAction:="http://services.example/svc/IQueryService/QueryDataListResponse")>  _
    Function QueryDataListAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal keys() As Object) As System.Threading.Tasks.Task(Of Global.BrataNia.Contracts.DataContracts.SyncData)

    ''' <summary>
    ''' Admin data is picked by an AdminDataType value alone, with no Object key.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/QueryAdminData", ReplyAction:="http://services.example/svc/IQueryService/QueryAdminDataResponse")>  _
    Function QueryAdminData(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As BrataNia.Contracts.DataContracts.AdminDataType) As Global.BrataNia.Contracts.DataContracts.SyncData

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/QueryAdminData", ReplyAction:="http://services.example/svc/IQueryService/QueryAdminDataResponse")>  _
    Function QueryAdminDataAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal dataType As BrataNia.Contracts.DataContracts.AdminDataType) As System.Threading.Tasks.Task(Of Global.BrataNia.Contracts.DataContracts.SyncData)

    ''' <summary>
    ''' Because IsOneWay is set, the client returns as soon as the message is sent, with no reply
    ''' and no service fault. The caller-made requestId is the only handle on the request
    ''' afterwards, and GetResonseOfAsyncRequest accepts the same token and requestId pair.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/QueryDataAsynch"),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AccessToken)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AdminDataType)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AdminDataVersionList)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AdminDataVersion)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.DataFileList)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.DataFile)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.AsyncResponse)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Object())),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.SyncDataType)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.SyncData)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.JsonSyncData)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.FileSyncData)),  _
     System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.BrataNia.Contracts.DataContracts.XmlSyncData))> _
    Sub QueryDataAsynch(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal key As Object)

    ''' <summary>
    ''' For a one-way operation the Task completes when the message has been sent, not when the
    ''' service has finished the query.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/QueryDataAsynch")>  _
    Function QueryDataAsynchAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid, ByVal dataType As Global.BrataNia.Contracts.DataContracts.SyncDataType, ByVal key As Object) As System.Threading.Tasks.Task

    ''' <summary>
    ''' Returns an AdminDataVersionList for the token rather than SyncData, as a plain request/reply
    ''' call.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/QueryAdminDataVersionList", ReplyAction:="http://services.example/svc/IQueryService/QueryAdminDataVersionListResponse")>  _
    Function QueryAdminDataVersionList(ByVal token As BrataNia.Contracts.DataContracts.AccessToken) As BrataNia.Contracts.DataContracts.AdminDataVersionList

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/QueryAdminDataVersionList", ReplyAction:="http://services.example/svc/IQueryService/QueryAdminDataVersionListResponse")>  _
    Function QueryAdminDataVersionListAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken) As System.Threading.Tasks.Task(Of BrataNia.Contracts.DataContracts.AdminDataVersionList)

    ''' <summary>
    ''' The only operation without an AccessToken. It sends just the caller's version string and
    ''' returns a string, so it can be called before any token is held.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/CheckAppVersion", ReplyAction:="http://services.example/svc/IQueryService/CheckAppVersionResponse")>  _
    Function CheckAppVersion(ByVal currentVersion As String) As String

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/CheckAppVersion", ReplyAction:="http://services.example/svc/IQueryService/CheckAppVersionResponse")>  _
    Function CheckAppVersionAsync(ByVal currentVersion As String) As System.Threading.Tasks.Task(Of String)

    ''' <summary>
    ''' Returns the resync package as a DataFileList in one request/reply call, unlike
    ''' NotifyWhenResyncPackageReady, which sends a requestId and returns nothing.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/GetResyncPackage", ReplyAction:="http://services.example/svc/IQueryService/GetResyncPackageResponse")>  _
    Function GetResyncPackage(ByVal token As BrataNia.Contracts.DataContracts.AccessToken) As BrataNia.Contracts.DataContracts.DataFileList

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/GetResyncPackage", ReplyAction:="http://services.example/svc/IQueryService/GetResyncPackageResponse")>  _
    Function GetResyncPackageAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken) As System.Threading.Tasks.Task(Of BrataNia.Contracts.DataContracts.DataFileList)

    ''' <summary>
    ''' Despite its name this is a one-way Sub that returns no matter list. Because the method name
    ''' already ends in Async, the Task form is named GetMatterListAsyncAsync: WCF strips one
    ''' suffix, arrives at the same operation name, and pairs the two.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/GetMatterListAsync")>  _
    Sub GetMatterListAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid)

    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/GetMatterListAsync")>  _
    Function GetMatterListAsyncAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As System.Threading.Tasks.Task

    ''' <summary>
    ''' Same one-way shape as GetMatterListAsync: a token plus a requestId from the caller, and no
    ''' reply.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/GetCardListAsync")>  _
    Sub GetCardListAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid)

    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/GetCardListAsync")>  _
    Function GetCardListAsyncAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As System.Threading.Tasks.Task

    ''' <summary>
    ''' One-way as well. The requestId is what ties any later GetResonseOfAsyncRequest call to this
    ''' request.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/GetPersonListAsync")>  _
    Sub GetPersonListAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid)

    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/GetPersonListAsync")>  _
    Function GetPersonListAsyncAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As System.Threading.Tasks.Task

    ''' <summary>
    ''' Parameters come in requestId, token order, the reverse of the other one-way calls. The
    ''' request body lists parameters in declared order, so this order has to match the service's.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/NotifyWhenResyncPackageReady")>  _
    Sub NotifyWhenResyncPackageReady(ByVal requestId As System.Guid, ByVal token As BrataNia.Contracts.DataContracts.AccessToken)

    <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://services.example/svc/IQueryService/NotifyWhenResyncPackageReady")>  _
    Function NotifyWhenResyncPackageReadyAsync(ByVal requestId As System.Guid, ByVal token As BrataNia.Contracts.DataContracts.AccessToken) As System.Threading.Tasks.Task

    ''' <summary>
    ''' Takes a token and a requestId, the same pair the one-way operations are sent with, and
    ''' returns an AsyncResponse. The name is spelt exactly as it is in the Action. It also becomes
    ''' the operation name and the message wrapper name, so renaming the method alone stops the call
    ''' matching the service.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/GetResonseOfAsyncRequest", ReplyAction:="http://services.example/svc/IQueryService/GetResonseOfAsyncRequestResponse")>  _
    Function GetResonseOfAsyncRequest(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As BrataNia.Contracts.DataContracts.AsyncResponse

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/GetResonseOfAsyncRequest", ReplyAction:="http://services.example/svc/IQueryService/GetResonseOfAsyncRequestResponse")>  _
    Function GetResonseOfAsyncRequestAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken, ByVal requestId As System.Guid) As System.Threading.Tasks.Task(Of BrataNia.Contracts.DataContracts.AsyncResponse)

    ''' <summary>
    ''' Returns billing descriptions as a single String rather than as a SyncData or other contract
    ''' type.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/GetBillingDescriptions", ReplyAction:="http://services.example/svc/IQueryService/GetBillingDescriptionsResponse")>  _
    Function GetBillingDescriptions(ByVal token As BrataNia.Contracts.DataContracts.AccessToken) As String

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IQueryService/GetBillingDescriptions", ReplyAction:="http://services.example/svc/IQueryService/GetBillingDescriptionsResponse")>  _
    Function GetBillingDescriptionsAsync(ByVal token As BrataNia.Contracts.DataContracts.AccessToken) As System.Threading.Tasks.Task(Of String)

End Interface
