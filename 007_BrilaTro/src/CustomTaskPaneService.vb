' Closes the insert pane tied to a document, found through the GUID stored in each pane control's
' Tag. The pane is removed from Word.LeapCustomTaskPanes only when its control is a ucInsertPane
' with no unsaved items.
Imports BrilaTro.OfficeApplications.Word
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Public Class CustomTaskPaneService

    Private Shared ReadOnly _logger As ILogger = LoggerFactory.Create(Of CustomTaskPaneService)()

    ''' <summary>
    ''' True means the pane was closed or there was no insert pane to close, and False means unsaved
    ''' items kept it open. The exact type check rejects subclasses of ucInsertPane.
    ''' </summary>
    Public Shared Function TryCloseRobinInsertPane(sDocumentGUID As String) As Boolean
        Dim tasklocal As Object = Global.BrilaTro.CustomTaskPaneService.ReturnCustomTaskPane(sDocumentGUID)
        If tasklocal IsNot Nothing AndAlso tasklocal.Control.[GetType]() Is GetType(ucInsertPane) Then
            Dim ucInsertPane As ucInsertPane = CType(tasklocal.Control, ucInsertPane)
            If ucInsertPane.HasUnsavedItems() = False Then
                Word.LeapCustomTaskPanes.Remove(tasklocal)
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the first pane whose control Tag equals the GUID. An empty GUID, no match or an
    ''' exception gives Nothing, and an exception is logged and shown first.
    ''' </summary>
    Private Shared Function ReturnCustomTaskPane(sDocumentGUID As String) As Object
        Try
            Dim oCustomTaskPane As Microsoft.Office.Tools.CustomTaskPane = Nothing

            If Not String.IsNullOrEmpty(sDocumentGUID) Then
                For Each obj In Word.LeapCustomTaskPanes

                    If obj.Control.Tag = sDocumentGUID Then
                        oCustomTaskPane = obj
                        Exit For
                    End If

                Next
            End If

            Return oCustomTaskPane
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            Return Nothing
        End Try
    End Function

End Class
