' Handles a MediatR request by showing a modal parameter dialog. The dialog is seeded with the
' request's matter GUID and path tables, plus accounting flags, accounting XML and an auth token
' read from the active Word document. If the user closes it with OK, the dialog's value and the
' user GUID go to InternalCommunicator.WriteResponse, and that call's return becomes the result.
' Otherwise the result is Nothing.
Imports BrilaTro.OfficeApplications.Word
Imports ElriZa.Content.Models
Imports ElriZa.Services.Communication
Imports MediatR
Imports System.Threading.Tasks
Imports System.Threading

Public Class LaunchParameterViewHandler
    Implements IRequestHandler(Of LaunchParameterViewRequest, String)

    Public Function Handle(request As LaunchParameterViewRequest, cancellationToken As CancellationToken) As Task(Of String) Implements IRequestHandler(Of LaunchParameterViewRequest, String).Handle
        ' CType throws InvalidCastException when FunctionParameter is some other type; a Nothing
        ' parameter passes through as Nothing.
        Dim param As LeapFunctionParameter = CType(request.FunctionParameter, LeapFunctionParameter)
        Dim oUcInsertPane As New ucInsertPane
        oUcInsertPane.InsertPaneData.MatterGUID = request.MatterGUID
        oUcInsertPane.InsertPaneData.DefaultJsPathTable = request.DefaultJsPathTable
        oUcInsertPane.InsertPaneData.DefaultJsPathTableFileOrder = request.DefaultJsPathTableFileOrder
        oUcInsertPane.InsertPaneData.IsLegalAccountingDocument = Word.IsActiveDocumentALEAPAccountingDocument()
        oUcInsertPane.InsertPaneData.AccountingDataXML = Word.GetActiveDocumentAccountingData()
        oUcInsertPane.InsertPaneData.AuthToken = Word.GetLEAPAuthTokenForDocument()

        Dim f As New fParameter(oUcInsertPane.InsertPaneData, param)
        ' A non-empty FunctionId becomes a FunctionID mapping the dialog excludes; a null or empty
        ' id leaves ExcludedMapping unset.
        If (Not String.IsNullOrEmpty(request.FunctionId)) Then
            f.ExcludedMapping = New LeapValue With {.MappingType = ElriZa.Content.Contracts.Models.MappingType.FunctionID, .Mapping = request.FunctionId}
        End If
        Dim result As String = Nothing
        Try
            If f.ShowDialog() = DialogResult.OK Then

                result = InternalCommunicator.WriteResponse(f.Value, request.UserGUID.ToString())
            End If
        Finally
            ' The dialog is disposed before the insert pane whose data it was built from, and both
            ' are disposed even if ShowDialog or WriteResponse throws.
            f.Dispose()
            oUcInsertPane.Dispose()
        End Try

        ' All work runs synchronously on the calling thread, so the returned task is already
        ' complete.
        Return Task.FromResult(result)
    End Function
End Class
