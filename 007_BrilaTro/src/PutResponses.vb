Imports System.ServiceModel

''' <summary>
''' The replies to the three uploads of IFileService: the service sends back no data, so each is an
''' empty message that only tells the upload completed.
''' </summary>
<MessageContract(IsWrapped:=False)>
Public Class PutFileResponse
End Class

<MessageContract(IsWrapped:=False)>
Public Class PutDocumentResponse
End Class

<MessageContract(IsWrapped:=False)>
Public Class PutDocumentRegisterResponse
End Class
