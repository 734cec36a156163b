' Shows or hides e-signature fields in the active Word document according to the request's Visible
' flag. The document is fetched as a TalveRexument through a ByRef argument. The result is True
' only when that fetch does not report Failure and the show or hide call returns; otherwise it is
' False.
Imports ElriZa.Robin.Communication
Imports System.Threading
Imports System.Threading.Tasks
Imports MediatR

Public Class eSignatureFieldVisibilityHandler
    Implements IRequestHandler(Of eSignatureFieldVisibilityRequest, Boolean)

    Public Function Handle(request As eSignatureFieldVisibilityRequest, cancellationToken As CancellationToken) As Task(Of Boolean) Implements IRequestHandler(Of eSignatureFieldVisibilityRequest, Boolean).Handle
        Dim oTalveRexument As TalveRexument = Nothing
        Dim result As Boolean = False
        Try
            If Not OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oTalveRexument, True) = LEAPFunctionResult.Failure Then
                If request.Visible Then
                    oTalveRexument.ShowESignatureFields()
                Else
                    oTalveRexument.HideESignatureFields()
                End If
                result = True
            End If
        Catch ex As Exception
            ' Any exception, including one from fetching the document, is rethrown as an
            ' ApplicationException carrying the same message, with the original as its inner
            ' exception.
            Throw New ApplicationException(ex.Message, ex)
        End Try
        Return Task.FromResult(result)
    End Function
End Class
