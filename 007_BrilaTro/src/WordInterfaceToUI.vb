Imports ElriZa.Services.Extensions
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Robin.Facade
Imports ElriZa.Robin.DeleteDocument
Imports ElriZa.Robin.RenameDocument
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.[Public]

''' <summary>
''' Word counterpart of the Excel helpers: shows the rename, delete and new-name dialogs for LEAP
''' documents and applies the result.
''' </summary>
Friend NotInheritable Class WordInterfaceToUI

#Region " Class Level Variables "

    Private Shared ReadOnly _logger As ILogger = LoggerFactory.Create(Of WordInterfaceToUI)()

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Calls the Rename Document Dialog box.
    ''' If User selects OK the document will be renamed.
    ''' </summary>
    ''' <param name="talveRex">If known the TalveRexument object, otherwise Nothing.</param>
    ''' <returns>
    ''' LEAPFunctionResult.InvalidGuidParameter if GUID is invalid.
    ''' LEAPFunctionResult.Failure if No Active Document is found a Text Document type.
    ''' LEAPFunctionResult.Failure if no open LEAP Document matches the GUID.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function LaunchRenameDocument(ByVal talveRex As TalveRexument) As LEAPFunctionResult

        LaunchRenameDocument = LEAPFunctionResult.Failure
        ' The action flag is cleared on exit only when this call did not join an action already in
        ' progress. Otherwise that action keeps ownership of the flag.
        Dim bResetActionInProgress = True

        Try
            'We set NoSaveWordDocumentFromUndo=True when the user clicks LEAP Save, but they decide to bail out before saving.  ActionInProgress is then
            'set back to False, but NoSaveWordDocumentFromUndo has been left set to True!  The next time the user comes into LEAP and wants to save, they are 
            'now prompted with the Save As dialog - Not cool!  This is always set back to False when the document is actually renamed or closed.  Since the 
            'Rename function is shared amongst various processes, the only way we know that it is safe to reset ActionInProgress to none is when the Rename
            'screen is reached and then cancelled.

            If WordActions.ActionInProgress(True) <> WordActions.WordAutomationAction.None Then
                ' While another action runs, this continues only if that action is
                ' SaveDocumentAndClose or a document was supplied. With no document, nothing below
                ' runs and Failure is returned.
                If Not WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.SaveDocumentAndClose And IsNothing(talveRex) Then
                    Exit Function
                End If
                bResetActionInProgress = False
            End If

            If talveRex IsNot Nothing Then
                'if doc is in exit state exit.
                If WordMiscellaneous.ExitConditionONE(talveRex) Then Exit Function

                'Is a Word Document open?
                If talveRex.UseRenraRiaServices = False Then
                    If Not My.AutomationSettings.ApplicationRunning(True, "Rename") Then Exit Function
                End If
                'if the document is in a un-merged state, exit
                If talveRex.MergeFieldsAndAutoFieldsCount > 0 Then
                    If talveRex.DocumentNoLongerMerged Then
                        Exit Function
                    End If
                End If

                WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.RenameDocument

                Dim oUIApplicationFacadeService As UIApplicationFacadeService = New UIApplicationFacadeService
                Dim oRenameDocumentInput As New RenameDocumentInput With {.DocumentName = talveRex.Name, .Description = "Rename"}
                Dim oRenameDocumentOutput As RenameDocumentOutput = oUIApplicationFacadeService.ShowRenameDocumentDialog(oRenameDocumentInput)

                If oRenameDocumentOutput IsNot Nothing Then
                    ' If the dialog is cancelled, the result stays Failure.
                    LaunchRenameDocument = Word.RenameDocument(talveRex, oRenameDocumentOutput.NewDocumentName)
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ' The error is logged and shown to the user. The result stays Failure.
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            If bResetActionInProgress = True Then
                WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.None
                talveRex = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delete the Document if the User selects Delete and that it is an existing LEAP document.
    ''' </summary>
    ''' <param name="oTalveRex">TalveRexument Object</param>
    ''' <remarks></remarks>
    Public Shared Sub LaunchDeleteDocument(ByVal oTalveRex As TalveRexument)

        Dim oLEAPXML As XElement = Nothing

        Try
            If WordMiscellaneous.ExitConditionTHREE(oTalveRex) Then Exit Sub

            'Is a Word Document open?
            If Not oTalveRex.UseRenraRiaServices Then
                If My.AutomationSettings.ApplicationRunning(True, "Delete") = False Then Exit Sub
            End If

            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.DeleteDocument

            Dim uiApplicationFacadeService = New UIApplicationFacadeService()
            ' The document's own DeleteReason is passed into the dialog as the forced reason.
            Dim oInput As New DeleteDocumentInput() With {.DocumentType = DocumentType.Document, .ForceDeleteReason = oTalveRex.DeleteReason}
            Dim oOutput As DeleteDocumentOutput = uiApplicationFacadeService.ShowDeleteDocumentDialog(oInput)

            If oOutput Is Nothing Then Exit Sub

            oLEAPXML = WordXMLToLEAP.DeleteDocumentXML(oOutput.DeleteReason, oTalveRex)

            If IsNothing(oLEAPXML) Then Exit Sub

            ' The document is marked as having no unsaved changes before the template save and the
            ' close.
            oTalveRex.WordDocument.Saved = True

            Word.SaveLEAPTemplate(oTalveRex.WordDocument)

            ' Word's document count is taken before the close. The wait loop below expects it to
            ' drop by exactly one.
            Dim nNumberOfWordDocs As Integer = Word.WordApplication.Documents.Count

            oTalveRex.CloseInProgress = True
            ' This is set again because SaveLEAPTemplate runs between the two assignments.
            oTalveRex.WordDocument.Saved = True
            oTalveRex.WordDocument.Close(False)
            ' CloseInProgress is True only for the duration of the Close call.
            oTalveRex.CloseInProgress = False
            oTalveRex.WordDocument = Nothing

            ' The entry goes into history before it leaves the open list. Its WordDocument is
            ' already Nothing at this point.
            Word.DocumentCollectionHistory.Add(oTalveRex)
            Word.DocumentCollection.Remove(oTalveRex)

            ' The deletion record is written only after the document is closed and moved to
            ' history.
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oLEAPXML)

            ' This polls up to 10 times at 500 ms, so about 5 seconds at most. If the count never
            ' drops, the loop ends without any message.
            For nCounter As Integer = 1 To 10

                If Word.WordApplication.Documents.Count = nNumberOfWordDocs - 1 Then
                    '-- Removal of the the document did not cause Word to close, jump out
                    If Word.DocumentCollection.Count = 0 AndAlso Not oTalveRex.UseRenraRiaServices AndAlso My.AutomationSettings.ApplicationRunning(False, "") Then
                        System.Windows.Forms.Application.DoEvents()
                        PublicInformation.BringToFront()
                    End If
                    Exit For
                Else
                    System.Threading.Thread.Sleep(500)
                    ' Messages are pumped between waits so this process's UI keeps responding.
                    System.Windows.Forms.Application.DoEvents()
                End If

            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Show form to allow user to save as a new document.
    ''' </summary>
    ''' <param name="bNewDocument">Boolean if true call form to get new name else Save a Copy.</param>
    ''' <param name="talveRex">Assume that the ActiveDocument is an existing L.E.A.P. Document.</param>
    ''' <param name="sNewName">Returns the new document name</param>
    ''' <returns>
    ''' LEAPFunctionResult.Failure if No Active Document is found a Text Document type.
    ''' LEAPFunctionResult.Failure if no open LEAP Document matches the GUID.
    ''' LEAPFunctionResult.Failure if the document is already displayed as an "Untitled" document.
    ''' LEAPFunctionResult.Success if user selects OK.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function ShowNewDocumentNameForm(bNewDocument As Boolean, talveRex As TalveRexument, ByRef sNewName As String) As LEAPFunctionResult

        ShowNewDocumentNameForm = LEAPFunctionResult.Failure

        Try
            'Are the active Document properties sufficient to proceed.
            If talveRex IsNot Nothing Then
                ' When bNewDocument is False the caption reads "Save a Copy", and when True it
                ' reads "Save as New Document".
                Dim oRenameDocumentInput As New RenameDocumentInput With {.DocumentName = talveRex.Name, .Description = If(bNewDocument = False, "Save a Copy of the Document to the Matter...", "Save as New Document to the Matter...")}
                ' sNewName is assigned only on Success. Otherwise the caller's value is left
                ' unchanged.
                ShowNewDocumentNameForm = ShowNewNameForm(oRenameDocumentInput, sNewName)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' Show form to save as a new PDF
    ''' </summary>
    ''' <param name="talveRex">Assume that the ActiveDocument is an existing L.E.A.P. Document.</param>
    ''' <param name="sNewName">Returns the new document name</param>
    ''' <returns>
    ''' LEAPFunctionResult.Failure if No Active Document is found a Text Document type.
    ''' LEAPFunctionResult.Failure if no open LEAP Document matches the GUID.
    ''' LEAPFunctionResult.Failure if the document is already displayed as an "Untitled" document.
    ''' LEAPFunctionResult.Success if user selects OK.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function ShowNewPDFNameForm(talveRex As TalveRexument, ByRef sNewName As String) As LEAPFunctionResult

        ShowNewPDFNameForm = LEAPFunctionResult.Failure

        Try
            'Are the active Document properties sufficient to proceed.
            If talveRex IsNot Nothing Then
                Dim oRenameDocumentInput As New RenameDocumentInput With {.DocumentName = talveRex.Name, .Description = "Save as New PDF to the Matter..."}
                ShowNewPDFNameForm = ShowNewNameForm(oRenameDocumentInput, sNewName)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' Show form to get new name.
    ''' </summary>
    ''' <param name="renameDocumentInput">Object that contains needed data to show form</param>
    ''' <param name="sNewName">Returns the new document name.</param>
    ''' <returns>
    ''' LEAPFunctionResult.Failure if No Active Document is found a Text Document type.
    ''' LEAPFunctionResult.Failure if no open LEAP Document matches the GUID.
    ''' LEAPFunctionResult.Failure if the document is already displayed as an "Untitled" document.
    ''' LEAPFunctionResult.Success if user selects OK.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function ShowNewNameForm(renameDocumentInput As RenameDocumentInput, ByRef sNewName As String) As LEAPFunctionResult

        ' A cancelled dialog or an invalid file name returns Failure and leaves sNewName
        ' untouched.
        ShowNewNameForm = LEAPFunctionResult.Failure

        Try
            Dim uiApplicationFacadeService As New UIApplicationFacadeService
            Dim renameDocumentResult As RenameDocumentOutput = uiApplicationFacadeService.ShowRenameDocumentDialog(renameDocumentInput)

            ' No message is shown here for an invalid name. The result is simply Failure.
            If renameDocumentResult IsNot Nothing AndAlso Tools.FileSystem.FileSystem.ValidateFileName(renameDocumentResult.NewDocumentName) Then
                sNewName = renameDocumentResult.NewDocumentName
                ShowNewNameForm = LEAPFunctionResult.Success
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Function

#End Region

End Class
