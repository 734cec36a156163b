' Declares the client-side WCF contract for a file service; ConfigurationName ties it to an
' endpoint contract named IFileService in configuration, and each operation is bound to a fixed
' SOAP Action in the contract namespace. Reads send a FileRequest and receive a RemoteFileInfo.
' Writes send a RemoteFileInfo and get a response type of their own. Deletes name a file by firm
' GUID and relative path. Each operation is declared twice, once blocking and once returning a
' Task, and both forms share one Action, so either can be called against the same service
' operation.
Option Strict Off
Option Explicit On



''' <summary>
''' 
''' Note that this file is auto-generated, but added to the project to avoid annoying prompt 
''' to update the service each time a service is regenerated.  We wish to avoid prompts as 
''' they inevitably get ignored.
''' 
''' </summary>

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute([Namespace]:="http://services.example/svc", ConfigurationName:="IFileService")>  _
Public Interface IFileService

    ''' <summary>
    ''' WCF pairs this with GetFileAsync because the two share an Action and the Task method's name,
    ''' once its Async suffix is stripped, is GetFile. If only one of the two Action strings
    ''' changes, the pair splits into two operations, and a contract in which two operations claim
    ''' one Action is rejected when WCF builds it.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetFile", ReplyAction:="http://services.example/svc/IFileService/GetFileResponse")>  _
    Function GetFile(ByVal request As FileRequest) As RemoteFileInfo

    ''' <summary>
    ''' The Task completes when the reply message arrives, or faults with the service's error, while
    ''' GetFile blocks the calling thread for the same exchange.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetFile", ReplyAction:="http://services.example/svc/IFileService/GetFileResponse")>  _
    Function GetFileAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo)

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetDocument", ReplyAction:="http://services.example/svc/IFileService/GetDocumentResponse")>  _
    Function GetDocument(ByVal request As FileRequest) As RemoteFileInfo

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetDocument", ReplyAction:="http://services.example/svc/IFileService/GetDocumentResponse")>  _
    Function GetDocumentAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo)

    ''' <summary>
    ''' Uses the same message types as GetFile, so only the Action tells the service which read is
    ''' meant, and one FileRequest object can be sent to any of the read operations.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetDocumentRegister", ReplyAction:="http://services.example/svc/IFileService/GetDocumentRegisterResponse")>  _
    Function GetDocumentRegister(ByVal request As FileRequest) As RemoteFileInfo

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetDocumentRegister", ReplyAction:="http://services.example/svc/IFileService/GetDocumentRegisterResponse")>  _
    Function GetDocumentRegisterAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo)

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetPartialFile", ReplyAction:="http://services.example/svc/IFileService/GetPartialFileResponse")>  _
    Function GetPartialFile(ByVal request As FileRequest) As RemoteFileInfo

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetPartialFile", ReplyAction:="http://services.example/svc/IFileService/GetPartialFileResponse")>  _
    Function GetPartialFileAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo)

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetPartialDocument", ReplyAction:="http://services.example/svc/IFileService/GetPartialDocumentResponse")>  _
    Function GetPartialDocument(ByVal request As FileRequest) As RemoteFileInfo

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetPartialDocument", ReplyAction:="http://services.example/svc/IFileService/GetPartialDocumentResponse")>  _
    Function GetPartialDocumentAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo)

    ''' <summary>
    ''' RemoteFileInfo is both the upload message and the download reply, so a value that a read
    ''' returns already has the shape a Put expects. Each Put returns a response type of its own,
    ''' PutFileResponse here.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/PutFile", ReplyAction:="http://services.example/svc/IFileService/PutFileResponse")>  _
    Function PutFile(ByVal request As RemoteFileInfo) As PutFileResponse

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/PutFile", ReplyAction:="http://services.example/svc/IFileService/PutFileResponse")>  _
    Function PutFileAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of PutFileResponse)

    ''' <summary>
    ''' Same upload message as PutFile, but the reply type is PutDocumentResponse, so callers cannot
    ''' treat results from the different Puts as interchangeable.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/PutDocument", ReplyAction:="http://services.example/svc/IFileService/PutDocumentResponse")>  _
    Function PutDocument(ByVal request As RemoteFileInfo) As PutDocumentResponse

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/PutDocument", ReplyAction:="http://services.example/svc/IFileService/PutDocumentResponse")>  _
    Function PutDocumentAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of PutDocumentResponse)

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/PutDocumentRegister", ReplyAction:="http://services.example/svc/IFileService/PutDocumentRegisterResponse")>  _
    Function PutDocumentRegister(ByVal request As RemoteFileInfo) As PutDocumentRegisterResponse

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/PutDocumentRegister", ReplyAction:="http://services.example/svc/IFileService/PutDocumentRegisterResponse")>  _
    Function PutDocumentRegisterAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of PutDocumentRegisterResponse)

    ''' <summary>
    ''' Returns nothing but is not one-way, because it carries a ReplyAction. The call therefore
    ''' blocks until the service replies, and a service fault reaches the caller as an exception.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/DeleteFile", ReplyAction:="http://services.example/svc/IFileService/DeleteFileResponse")>  _
    Sub DeleteFile(ByVal firmGuid As System.Guid, ByVal relativePath As String)

    ''' <summary>
    ''' Returns a plain Task because the operation has no result. Awaiting it still waits for the
    ''' service's reply, as DeleteFile does.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/DeleteFile", ReplyAction:="http://services.example/svc/IFileService/DeleteFileResponse")>  _
    Function DeleteFileAsync(ByVal firmGuid As System.Guid, ByVal relativePath As String) As System.Threading.Tasks.Task

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/DeleteDocument", ReplyAction:="http://services.example/svc/IFileService/DeleteDocumentResponse")>  _
    Sub DeleteDocument(ByVal firmGuid As System.Guid, ByVal relativePath As String)

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/DeleteDocument", ReplyAction:="http://services.example/svc/IFileService/DeleteDocumentResponse")>  _
    Function DeleteDocumentAsync(ByVal firmGuid As System.Guid, ByVal relativePath As String) As System.Threading.Tasks.Task

    ''' <summary>
    ''' Reuses the read messages: a FileRequest goes out and a RemoteFileInfo comes back.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetContentApp", ReplyAction:="http://services.example/svc/IFileService/GetContentAppResponse")>  _
    Function GetContentApp(ByVal request As FileRequest) As RemoteFileInfo

    <System.ServiceModel.OperationContractAttribute(Action:="http://services.example/svc/IFileService/GetContentApp", ReplyAction:="http://services.example/svc/IFileService/GetContentAppResponse")>  _
    Function GetContentAppAsync(ByVal request As FileRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo)

End Interface
