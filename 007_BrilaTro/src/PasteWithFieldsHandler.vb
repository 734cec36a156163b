' Handles a paste-with-fields MediatR request by calling Word.PasteWithFieldsSendUpdateRequest
' synchronously and answering with the fixed string "OK". The request's data and the cancellation
' token are not used.
Imports System.Threading
Imports System.Threading.Tasks
Imports BrilaTro.OfficeApplications.Word
Imports ElriZa.Services.Communication
Imports MediatR

Public Class PasteWithFieldsHandler
    Implements IRequestHandler(Of PasteWithFieldsRequest, String)

    Public Function Handle(request As PasteWithFieldsRequest, cancellationToken As CancellationToken) As Task(Of String) Implements IRequestHandler(Of PasteWithFieldsRequest, String).Handle
        Word.PasteWithFieldsSendUpdateRequest()

        Return Task.FromResult("OK")
    End Function
End Class
