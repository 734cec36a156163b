' Handles an update-fields MediatR request by passing its changed fields to
' Word.MergeDocumentContentControls and answering "OK". Handle is Private yet still serves the
' interface, since VB binds it through Implements.
Imports System.Threading.Tasks
Imports System.Threading
Imports MediatR
Imports ElriZa.Services.Communication
Imports BrilaTro.OfficeApplications.Word

Public Class UpdateFieldsHandler
    Implements IRequestHandler(Of UpdateFieldsRequest, String)

    Private Function Handle(request As UpdateFieldsRequest, cancellationToken As CancellationToken) As Task(Of String) Implements IRequestHandler(Of UpdateFieldsRequest, String).Handle
        Word.MergeDocumentContentControls(request.ChangedFields)
        Return Task.FromResult("OK")
    End Function
End Class
