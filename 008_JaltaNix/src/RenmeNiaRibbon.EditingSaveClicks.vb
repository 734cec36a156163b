' Two Word ribbon handlers report the clicked control's id, wait for the insert pane to allow
' closing, then save the document (closing it or not) and restore the default ribbon, logging and
' showing any exception.
Imports ElriZa.Services
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Logging
Imports ElriZa.Content.Interop
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro

Partial Public Class RenmeNiaRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    Private Async Sub RenmeNiaEditing_btnSave_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs)
        Try
            Extension.SendEventNameToGoogle(sender.id.ToString(), OutlookObjectType.Word, Nothing)

            ' When this awaited check returns False, nothing is saved and the current ribbon stays
            ' active.
            If Await ThisAddIn.CanCloseRobinInsertPane() Then
                Word.SaveDocumentAndClose()
                ThisAddIn.ActivateDefaultRibbon()
            End If
        Catch ex As Exception
            ' An Async Sub gives its caller no task to observe, so errors must be handled here.
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "Lexora", "")
        End Try
    End Sub

    Private Async Sub RenmeNiaEditing_btnSaveAndContinue_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs)
        Try
            Extension.SendEventNameToGoogle(sender.id.ToString(), OutlookObjectType.Word, Nothing)

            ' Same order as the save handler, but the document stays open afterwards.
            If Await ThisAddIn.CanCloseRobinInsertPane() Then
                Word.SaveDocumentWithoutClosing()
                ThisAddIn.ActivateDefaultRibbon()
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "Lexora", "")
        End Try
    End Sub

End Class
