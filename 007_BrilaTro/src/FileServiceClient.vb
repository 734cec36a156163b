' Client proxy for a remote file service, built on WCF's ClientBase over the IFileService
' contract. Most operations come in two forms: a request-object method that hands a FileRequest or
' RemoteFileInfo straight to the channel, and a convenience overload that builds that request from
' separate arguments. The convenience overload calls back through the interface, so the same
' channel method runs. Synchronous convenience overloads unpack the reply into ByRef outputs,
' while asynchronous ones return the task unchanged. The delete operations take their arguments
' directly and have a single form.
Option Explicit On

Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Threading.Tasks

''' <summary>
''' DebuggerStepThrough makes the debugger step over these thin forwarding members instead of into
''' them.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")> _
Public Class FileServiceClient
    Inherits System.ServiceModel.ClientBase(Of BrilaTro.IFileService)
    Implements BrilaTro.IFileService

    ''' <summary>
    ''' Reads the client endpoint for IFileService from the application configuration; ClientBase
    ''' throws if it cannot pick exactly one.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Selects a named endpoint from configuration, needed when several are declared for the same
    ''' contract.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' Uses the named endpoint's binding and behaviours but replaces its address with
    ''' remoteAddress.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    ''' <summary>
    ''' Needs no configuration: binding and address come entirely from the caller.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Advanced hides the request-object form in editors that filter advanced members, steering
    ''' callers to the overload with separate arguments.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetFile(ByVal request As FileRequest) As RemoteFileInfo Implements BrilaTro.IFileService.GetFile
        ' ClientBase creates the channel on first use; once it has faulted, later calls through
        ' this client fail until a new client is made.
        Return MyBase.Channel.GetFile(request)
    End Function

    ''' <summary>
    ''' Packs the three inputs into a FileRequest, sends it through the request-object GetFile and
    ''' unpacks the reply: FirmId, Length and FileStream come back through the ByRef parameters, and
    ''' FileName is the return value. For example, GetFile(g, 0, "docs/a.pdf", id, len, s) sends
    ''' FirmGuid = g, Offset = 0 and RelativePath = "docs/a.pdf", then returns the reply's FileName.
    ''' </summary>
    Public Function GetFile(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String, <System.Runtime.InteropServices.OutAttribute()> ByRef FirmId As System.Guid, <System.Runtime.InteropServices.OutAttribute()> ByRef Length As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef FileStream As System.IO.Stream) As String
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        ' The cast resolves to the interface implementation above, so a change to that method also
        ' applies here.
        Dim retVal As RemoteFileInfo = CType(Me, BrilaTro.IFileService).GetFile(inValue)
        FirmId = retVal.FirmId
        Length = retVal.Length
        ' The stream is handed to the caller unread and undisposed, so reading and closing it is
        ' the caller's job.
        FileStream = retVal.FileStream
        Return retVal.FileName
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetFileAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo) Implements BrilaTro.IFileService.GetFileAsync
        Return MyBase.Channel.GetFileAsync(request)
    End Function

    ''' <summary>
    ''' Builds the same FileRequest as the synchronous overload but returns the task as is, so the
    ''' caller reads FileName, FirmId, Length and FileStream from the RemoteFileInfo result.
    ''' </summary>
    Public Function GetFileAsync(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String) As System.Threading.Tasks.Task(Of RemoteFileInfo)
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        ' Calling through the interface reaches the request-object GetFileAsync rather than this
        ' overload, which has a different signature.
        Return CType(Me, BrilaTro.IFileService).GetFileAsync(inValue)
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetDocument(ByVal request As FileRequest) As RemoteFileInfo Implements BrilaTro.IFileService.GetDocument
        Return MyBase.Channel.GetDocument(request)
    End Function

    ''' <summary>
    ''' Same packing and unpacking as GetFile, sent to the GetDocument operation instead.
    ''' </summary>
    Public Function GetDocument(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String, <System.Runtime.InteropServices.OutAttribute()> ByRef FirmId As System.Guid, <System.Runtime.InteropServices.OutAttribute()> ByRef Length As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef FileStream As System.IO.Stream) As String
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Dim retVal As RemoteFileInfo = CType(Me, BrilaTro.IFileService).GetDocument(inValue)
        FirmId = retVal.FirmId
        Length = retVal.Length
        FileStream = retVal.FileStream
        Return retVal.FileName
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetDocumentAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo) Implements BrilaTro.IFileService.GetDocumentAsync
        Return MyBase.Channel.GetDocumentAsync(request)
    End Function

    Public Function GetDocumentAsync(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String) As System.Threading.Tasks.Task(Of RemoteFileInfo)
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Return CType(Me, BrilaTro.IFileService).GetDocumentAsync(inValue)
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetDocumentRegister(ByVal request As FileRequest) As RemoteFileInfo Implements BrilaTro.IFileService.GetDocumentRegister
        Return MyBase.Channel.GetDocumentRegister(request)
    End Function

    ''' <summary>
    ''' Same shape as GetFile, aimed at GetDocumentRegister; Offset and RelativePath are passed
    ''' through without any check.
    ''' </summary>
    Public Function GetDocumentRegister(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String, <System.Runtime.InteropServices.OutAttribute()> ByRef FirmId As System.Guid, <System.Runtime.InteropServices.OutAttribute()> ByRef Length As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef FileStream As System.IO.Stream) As String
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Dim retVal As RemoteFileInfo = CType(Me, BrilaTro.IFileService).GetDocumentRegister(inValue)
        FirmId = retVal.FirmId
        Length = retVal.Length
        FileStream = retVal.FileStream
        Return retVal.FileName
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetDocumentRegisterAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo) Implements BrilaTro.IFileService.GetDocumentRegisterAsync
        Return MyBase.Channel.GetDocumentRegisterAsync(request)
    End Function

    Public Function GetDocumentRegisterAsync(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String) As System.Threading.Tasks.Task(Of RemoteFileInfo)
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Return CType(Me, BrilaTro.IFileService).GetDocumentRegisterAsync(inValue)
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetPartialFile(ByVal request As FileRequest) As RemoteFileInfo Implements BrilaTro.IFileService.GetPartialFile
        Return MyBase.Channel.GetPartialFile(request)
    End Function

    ''' <summary>
    ''' The request carries the same three fields as GetFile, so any difference in the reply comes
    ''' only from which operation is called.
    ''' </summary>
    Public Function GetPartialFile(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String, <System.Runtime.InteropServices.OutAttribute()> ByRef FirmId As System.Guid, <System.Runtime.InteropServices.OutAttribute()> ByRef Length As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef FileStream As System.IO.Stream) As String
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Dim retVal As RemoteFileInfo = CType(Me, BrilaTro.IFileService).GetPartialFile(inValue)
        FirmId = retVal.FirmId
        Length = retVal.Length
        FileStream = retVal.FileStream
        Return retVal.FileName
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetPartialFileAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo) Implements BrilaTro.IFileService.GetPartialFileAsync
        Return MyBase.Channel.GetPartialFileAsync(request)
    End Function

    Public Function GetPartialFileAsync(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String) As System.Threading.Tasks.Task(Of RemoteFileInfo)
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Return CType(Me, BrilaTro.IFileService).GetPartialFileAsync(inValue)
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetPartialDocument(ByVal request As FileRequest) As RemoteFileInfo Implements BrilaTro.IFileService.GetPartialDocument
        Return MyBase.Channel.GetPartialDocument(request)
    End Function

    ''' <summary>
    ''' As with GetPartialFile, only the operation called differs from the GetDocument overload.
    ''' </summary>
    Public Function GetPartialDocument(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String, <System.Runtime.InteropServices.OutAttribute()> ByRef FirmId As System.Guid, <System.Runtime.InteropServices.OutAttribute()> ByRef Length As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef FileStream As System.IO.Stream) As String
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Dim retVal As RemoteFileInfo = CType(Me, BrilaTro.IFileService).GetPartialDocument(inValue)
        FirmId = retVal.FirmId
        Length = retVal.Length
        FileStream = retVal.FileStream
        Return retVal.FileName
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetPartialDocumentAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo) Implements BrilaTro.IFileService.GetPartialDocumentAsync
        Return MyBase.Channel.GetPartialDocumentAsync(request)
    End Function

    Public Function GetPartialDocumentAsync(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String) As System.Threading.Tasks.Task(Of RemoteFileInfo)
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Return CType(Me, BrilaTro.IFileService).GetPartialDocumentAsync(inValue)
    End Function

    ''' <summary>
    ''' Uploads: the RemoteFileInfo carries its metadata in headers and the stream as the body, and
    ''' the reply comes back as a PutFileResponse.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function PutFile(ByVal request As RemoteFileInfo) As PutFileResponse Implements BrilaTro.IFileService.PutFile
        Return MyBase.Channel.PutFile(request)
    End Function

    ''' <summary>
    ''' A Sub rather than a Function: the PutFileResponse from the request-object form is discarded,
    ''' so callers that need it must use that form. Length is sent as given and is not compared with
    ''' the stream's actual size.
    ''' </summary>
    Public Sub PutFile(ByVal FileName As String, ByVal FirmId As System.Guid, ByVal Length As Long, ByVal FileStream As System.IO.Stream)
        Dim inValue As RemoteFileInfo = New RemoteFileInfo
        inValue.FileName = FileName
        inValue.FirmId = FirmId
        inValue.Length = Length
        ' The caller's stream is only assigned, so it must stay readable until the call returns,
        ' and this method does not close it.
        inValue.FileStream = FileStream
        CType(Me, BrilaTro.IFileService).PutFile(inValue)
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function PutFileAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of PutFileResponse) Implements BrilaTro.IFileService.PutFileAsync
        Return MyBase.Channel.PutFileAsync(request)
    End Function

    ''' <summary>
    ''' Returns the response task instead of discarding it, unlike the synchronous convenience
    ''' PutFile.
    ''' </summary>
    Public Function PutFileAsync(ByVal FileName As String, ByVal FirmId As System.Guid, ByVal Length As Long, ByVal FileStream As System.IO.Stream) As System.Threading.Tasks.Task(Of BrilaTro.PutFileResponse)
        Dim inValue As RemoteFileInfo = New RemoteFileInfo
        inValue.FileName = FileName
        inValue.FirmId = FirmId
        inValue.Length = Length
        inValue.FileStream = FileStream
        Return CType(Me, BrilaTro.IFileService).PutFileAsync(inValue)
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function PutDocument(ByVal request As RemoteFileInfo) As PutDocumentResponse Implements BrilaTro.IFileService.PutDocument
        Return MyBase.Channel.PutDocument(request)
    End Function

    ''' <summary>
    ''' As with PutFile, the PutDocumentResponse is dropped, and the caller keeps ownership of the
    ''' stream.
    ''' </summary>
    Public Sub PutDocument(ByVal FileName As String, ByVal FirmId As System.Guid, ByVal Length As Long, ByVal FileStream As System.IO.Stream)
        Dim inValue As RemoteFileInfo = New RemoteFileInfo
        inValue.FileName = FileName
        inValue.FirmId = FirmId
        inValue.Length = Length
        inValue.FileStream = FileStream
        CType(Me, BrilaTro.IFileService).PutDocument(inValue)
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function PutDocumentAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of PutDocumentResponse) Implements BrilaTro.IFileService.PutDocumentAsync
        Return MyBase.Channel.PutDocumentAsync(request)
    End Function

    Public Function PutDocumentAsync(ByVal FileName As String, ByVal FirmId As System.Guid, ByVal Length As Long, ByVal FileStream As System.IO.Stream) As System.Threading.Tasks.Task(Of BrilaTro.PutDocumentResponse)
        Dim inValue As RemoteFileInfo = New RemoteFileInfo
        inValue.FileName = FileName
        inValue.FirmId = FirmId
        inValue.Length = Length
        inValue.FileStream = FileStream
        Return CType(Me, BrilaTro.IFileService).PutDocumentAsync(inValue)
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function PutDocumentRegister(ByVal request As RemoteFileInfo) As PutDocumentRegisterResponse Implements BrilaTro.IFileService.PutDocumentRegister
        Return MyBase.Channel.PutDocumentRegister(request)
    End Function

    ''' <summary>
    ''' Discards the PutDocumentRegisterResponse in the same way.
    ''' </summary>
    Public Sub PutDocumentRegister(ByVal FileName As String, ByVal FirmId As System.Guid, ByVal Length As Long, ByVal FileStream As System.IO.Stream)
        Dim inValue As RemoteFileInfo = New RemoteFileInfo
        inValue.FileName = FileName
        inValue.FirmId = FirmId
        inValue.Length = Length
        inValue.FileStream = FileStream
        CType(Me, BrilaTro.IFileService).PutDocumentRegister(inValue)
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function PutDocumentRegisterAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of PutDocumentRegisterResponse) Implements BrilaTro.IFileService.PutDocumentRegisterAsync
        Return MyBase.Channel.PutDocumentRegisterAsync(request)
    End Function

    Public Function PutDocumentRegisterAsync(ByVal FileName As String, ByVal FirmId As System.Guid, ByVal Length As Long, ByVal FileStream As System.IO.Stream) As System.Threading.Tasks.Task(Of BrilaTro.PutDocumentRegisterResponse)
        Dim inValue As RemoteFileInfo = New RemoteFileInfo
        inValue.FileName = FileName
        inValue.FirmId = FirmId
        inValue.Length = Length
        inValue.FileStream = FileStream
        Return CType(Me, BrilaTro.IFileService).PutDocumentRegisterAsync(inValue)
    End Function

    ''' <summary>
    ''' Forwards the two arguments directly; no message contract wraps them, so this operation has
    ''' no request-object overload.
    ''' </summary>
    Public Sub DeleteFile(ByVal firmGuid As System.Guid, ByVal relativePath As String) Implements BrilaTro.IFileService.DeleteFile
        MyBase.Channel.DeleteFile(firmGuid, relativePath)
    End Sub

    ''' <summary>
    ''' The returned Task carries no result, and awaiting it surfaces any service fault.
    ''' </summary>
    Public Function DeleteFileAsync(ByVal firmGuid As System.Guid, ByVal relativePath As String) As System.Threading.Tasks.Task Implements BrilaTro.IFileService.DeleteFileAsync
        Return MyBase.Channel.DeleteFileAsync(firmGuid, relativePath)
    End Function

    Public Sub DeleteDocument(ByVal firmGuid As System.Guid, ByVal relativePath As String) Implements BrilaTro.IFileService.DeleteDocument
        MyBase.Channel.DeleteDocument(firmGuid, relativePath)
    End Sub

    Public Function DeleteDocumentAsync(ByVal firmGuid As System.Guid, ByVal relativePath As String) As System.Threading.Tasks.Task Implements BrilaTro.IFileService.DeleteDocumentAsync
        Return MyBase.Channel.DeleteDocumentAsync(firmGuid, relativePath)
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetContentApp(ByVal request As FileRequest) As RemoteFileInfo Implements BrilaTro.IFileService.GetContentApp
        Return MyBase.Channel.GetContentApp(request)
    End Function

    ''' <summary>
    ''' Same packing and unpacking as GetFile, for the GetContentApp operation.
    ''' </summary>
    Public Function GetContentApp(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String, <System.Runtime.InteropServices.OutAttribute()> ByRef FirmId As System.Guid, <System.Runtime.InteropServices.OutAttribute()> ByRef Length As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef FileStream As System.IO.Stream) As String
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Dim retVal As RemoteFileInfo = CType(Me, BrilaTro.IFileService).GetContentApp(inValue)
        FirmId = retVal.FirmId
        Length = retVal.Length
        FileStream = retVal.FileStream
        Return retVal.FileName
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Function GetContentAppAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo) Implements BrilaTro.IFileService.GetContentAppAsync
        Return MyBase.Channel.GetContentAppAsync(request)
    End Function

    ''' <summary>
    ''' Same pattern as the other asynchronous convenience overloads: the reply is returned without
    ''' being unpacked.
    ''' </summary>
    Public Function GetContentAppAsync(ByVal FirmGuid As System.Guid, ByVal Offset As Long, ByVal RelativePath As String) As System.Threading.Tasks.Task(Of RemoteFileInfo)
        Dim inValue As FileRequest = New FileRequest
        inValue.FirmGuid = FirmGuid
        inValue.Offset = Offset
        inValue.RelativePath = RelativePath
        Return CType(Me, BrilaTro.IFileService).GetContentAppAsync(inValue)
    End Function
End Class
