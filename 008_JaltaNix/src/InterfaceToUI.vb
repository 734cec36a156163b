' Opens the add-in's feature dialogs (document type, multiple print, rename, carbon copy,
' settings, share, table and field properties, replace references) from Word and applies what the
' user chose back to the active document. Most launchers first check the shared
' WordActions.ActionInProgress flag and skip if another action is running. They then resolve the
' active document through GetCurrentTalveRexument, stamp the dialog input with PreprocessInput,
' and show the dialog through UIApplicationFacadeService. A non-null output is handed to Word or
' WordActions helpers. Launchers that set the flag, or end in a Finally block, put it back to
' doNothing on every exit path so the next command is not blocked.
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.DI
Imports ElriZa.Services.Interfaces
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports BrilaTro
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.OfficeApplications.Word.WordActions
Imports System.Threading.Tasks
Imports System.Windows.Forms


Friend NotInheritable Class InterfaceToUI
    Private Shared activeFragments = New List(Of ActiveTimeFragment)()
    Private Shared ReadOnly _logger As ILogger = LoggerFactory.Create(Of InterfaceToUI)()
    
    ''' <summary>
    ''' Does not check ActionInProgress itself. CanApplyContainer sets the flag to ApplyContainer as
    ''' a side effect when it passes, and this method resets it after the dialog or when the user
    ''' backs out at the comment prompt.
    ''' </summary>
    Public Shared Sub LaunchApplyContainer()

        Dim talveRex As TalveRexument = GetCurrentTalveRexument()

        If talveRex IsNot Nothing Then

            If CanApplyContainer(talveRex) Then

                Dim useStatusForm As Boolean = False

                ' A True result means the user chose not to continue. useStatusForm is filled in
                ' by the call and records whether a status form was shown that must be hidden
                ' later.
                If Word.PromptUserToCloseCommentBeforeSavingDocument(talveRex, "Apply Document Type", useStatusForm) = True Then

                    WordActions.ActionInProgress = WordAutomationAction.doNothing
                    Exit Sub

                End If

                Dim input As New ElriZa.Robin.ApplyContainer.ApplyContainerInput()
                Dim uiService As New ElriZa.Robin.Facade.UIApplicationFacadeService()
                Dim currentTalveRexument As TalveRexument = GetCurrentTalveRexument()
                Dim output As ElriZa.Robin.ApplyContainer.ApplyContainerOutput
                PreprocessInput(input)
                output = uiService.ShowApplyContainerDialog(input)
                If output IsNot Nothing Then
                    ' Applies the container id chosen in the dialog. When the dialog returns
                    ' Nothing, the document is left unchanged.
                    WordApplyContainer.ApplyContainerType(talveRex, output.NewSelectedContainerId)
                End If

                If useStatusForm = True Then
                    Tools.StatusForm.StatusFormHide()
                End If
                WordActions.ActionInProgress = WordAutomationAction.doNothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' The checks run in a fixed order and the first failure returns False. ActionInProgress is set
    ''' to ApplyContainer only after the BODY bookmark is known to exist. Each later failure resets
    ''' it to doNothing, while the earlier failures return before the flag has changed.
    ''' </summary>
    Private Shared Function CanApplyContainer(ByVal oTalveRex As Global.BrilaTro.TalveRexument) As Boolean

        Try

            If WordMiscellaneous.ExitConditionTWO(oTalveRex) Then Return False

            ' A merge-launched document that still has merge or auto fields but is no longer
            ' merged cannot take a new type; the user gets message 38.
            If oTalveRex.Source = LEAPSource.MergeLaunch Then

                If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 Then

                    If oTalveRex.DocumentNoLongerMerged = True Then

                        CallMessages(38)

                        Return False

                    End If

                End If

            End If
            'CallMessages puts up an error message if there is no BODY bookmark
            If oTalveRex.WordDocument.Bookmarks.Exists("BODY") = False Then

                CallMessages(0)

                Return False

            End If

            WordActions.ActionInProgress = WordAutomationAction.ApplyContainer

            ' Bookmarks.Item is only reached after Exists confirmed BODY, so the lookup cannot
            ' miss here. An empty BODY range is refused with message 1.
            If oTalveRex.WordDocument.Bookmarks.Item("BODY").Range.Text = String.Empty Then

                CallMessages(1)
                WordActions.ActionInProgress = WordAutomationAction.doNothing
                Return False

            End If

            If oTalveRex.UseRenraRiaServices = False Then

                ' The running-application check applies only when the document does not use the
                ' RenraRia services; otherwise it is skipped entirely.
                If BrilaTro.My.AutomationSettings.ApplicationRunning(True, "Document Type") = False Then

                    WordActions.ActionInProgress = WordAutomationAction.doNothing
                    Return False

                End If

            End If

        Catch ex As Exception
            _logger.[Error](ex)

            ErrorHandlerUtils.ShowUnexpectedError(ex)
        Finally

        End Try
        Return True
    End Function

    Public Shared Sub LaunchMultiplePrint()

        Dim talveRex As TalveRexument = GetCurrentTalveRexument()
        Dim useStatusForm As Boolean

        ' This guard sits outside the Try, so an early exit here skips the Finally and leaves the
        ' other action's flag untouched.
        If WordActions.ActionInProgress <> WordAutomationAction.doNothing Then Exit Sub

        Try
            If talveRex IsNot Nothing Then

                If WordMiscellaneous.ExitConditionONE(talveRex) Then

                    ' Returns inside the Try still run the Finally, which hides any status form
                    ' and resets ActionInProgress to doNothing.
                    Return

                End If

                If talveRex.UseRenraRiaServices = False Then

                    If BrilaTro.My.AutomationSettings.ApplicationRunning(True, "Multiple Print") = False Then

                        Return

                    End If

                End If

                ' Proceeds only when the prompt returns False. The flag is claimed after the
                ' prompt, so the prompt itself runs while the flag is still doNothing.
                If Word.PromptUserToCloseCommentBeforeSavingDocument(talveRex, "Multiple Print", useStatusForm) = False Then

                    WordActions.ActionInProgress = WordAutomationAction.MultiplePrint

                    Dim uiFacadeService As New ElriZa.Robin.Facade.UIApplicationFacadeService()
                    Dim input As ElriZa.Robin.MultiplePrint.MultiplePrintInput = New ElriZa.Robin.MultiplePrint.MultiplePrintInput() With {
                        .MatterId = talveRex.MatterGUID.ToString()
                    }
                    Dim output As ElriZa.Robin.MultiplePrint.MultiplePrintOutput
                    PreprocessInput(input)
                    output = uiFacadeService.ShowMultiplePrintDialog(input)
                    If output IsNot Nothing Then
                        ' The dialog's XML describes the print job; WordActions.MultiplePrint
                        ' carries it out against this document.
                        WordActions.MultiplePrint(talveRex, output.MultiplePrintXML)

                    End If

                End If

            End If

        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        Finally
            If useStatusForm = True Then
                Tools.StatusForm.StatusFormHide()
            End If
            WordActions.ActionInProgress = WordAutomationAction.doNothing
            talveRex = Nothing

        End Try

    End Sub


    ''' <summary>
    ''' Returns Failure unless the user confirms a new name, in which case it returns
    ''' Word.RenameDocument's result. Passing Nothing means "use the active document". The _finally
    ''' flag decides whether this call owns ActionInProgress.
    ''' </summary>
    Public Shared Function LaunchRenameDocument(talveRex As TalveRexument) As LEAPFunctionResult

        Dim retVal As LEAPFunctionResult = LEAPFunctionResult.Failure

        Dim _finally As Boolean = True

        Try

            If WordActions.ActionInProgress <> WordAutomationAction.doNothing Then

                ' Being called with no document while SaveAdHocDocument is in progress means this
                ' rename runs inside that save. _finally is cleared so the method neither claims
                ' the flag nor resets it, and the outer save keeps control of it.
                If WordActions.ActionInProgress = WordAutomationAction.SaveAdHocDocument And
                        IsNothing(talveRex) = True Then

                    _finally = False

                Else

                    Return retVal

                End If

            End If

            If talveRex Is Nothing Then

                talveRex = GetCurrentTalveRexument()

            End If


            If talveRex IsNot Nothing Then

                If WordMiscellaneous.ExitConditionONE(talveRex) Then

                    Return retVal

                End If

                If talveRex.UseRenraRiaServices = False Then

                    If BrilaTro.My.AutomationSettings.ApplicationRunning(True, "Rename") = False Then

                        Return retVal

                    End If

                End If

                If talveRex.MergeFieldsAndAutoFieldsCount > 0 Then

                    ' Unlike CanApplyContainer, a document that is no longer merged is refused
                    ' here without any message.
                    If talveRex.DocumentNoLongerMerged = True Then

                        Return retVal

                    End If

                End If


                ' Only a standalone rename claims the flag; a rename nested in an ad hoc save
                ' leaves SaveAdHocDocument in place.
                If _finally = True Then WordActions.ActionInProgress = WordAutomationAction.SaveAsDocument

                Dim uiFacadeService As New ElriZa.Robin.Facade.UIApplicationFacadeService()
                Dim input As New ElriZa.Robin.RenameDocument.RenameDocumentInput()
                input.DocumentName = talveRex.Name
                input.Description = "Rename"

                Dim output As ElriZa.Robin.RenameDocument.RenameDocumentOutput
                PreprocessInput(input)
                output = uiFacadeService.ShowRenameDocumentDialog(input)

                If output IsNot Nothing Then

                    retVal = Word.RenameDocument(talveRex, output.NewDocumentName)

                End If

            End If

        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        Finally

            If _finally = True Then

                WordActions.ActionInProgress = WordAutomationAction.doNothing
                talveRex = Nothing

            End If

        End Try

        Return retVal

    End Function
    ''' <summary>
    ''' Keeps the cards picked in the last carbon copy dialog for the life of the add-in and
    ''' pre-selects them next time. It is Nothing until the first confirmed dialog.
    ''' </summary>
    Private Shared SelectedCardInfoList As List(Of CardInfo)

    ''' <summary>
    ''' Returns Nothing on every path. It does not claim ActionInProgress, so it only refuses to
    ''' start when another action is busy.
    ''' </summary>
    Public Shared Function LaunchCarbonCopy()
        'go out to LEAP to get CC list
        Try

            If WordActions.ActionInProgress <> WordAutomationAction.doNothing Then Exit Function

            Dim uiFacadeService As New ElriZa.Robin.Facade.UIApplicationFacadeService()
            Dim talveRex As TalveRexument = GetCurrentTalveRexument()

            If talveRex IsNot Nothing Then

                Dim input As New ElriZa.Robin.CarbonCopy.CarbonCopyInput
                input.CurrentDocumentInfo = talveRex.GetTalveRexumentInfo()
                input.SelectedCards = SelectedCardInfoList

                Dim output As ElriZa.Robin.CarbonCopy.CarbonCopyOutput
                PreprocessInput(input)
                ' StatusFormHide is passed as a callback so the dialog can close the status form
                ' itself.
                output = uiFacadeService.ShowCarbonCopyDialog(input, AddressOf Tools.StatusForm.StatusFormHide)
                If output IsNot Nothing Then
                    ' The selection is remembered before the CC text is inserted, so it persists
                    ' even if the insert throws.
                    SelectedCardInfoList = output.SelectedCards
                    Word.InsertNewCCValues(output.CCValueString, talveRex)

                End If

            End If

        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)


        End Try

        Return Nothing

    End Function

    Public Shared Sub LaunchSettings()

        ' Holding Ctrl when the command fires shows automation info instead of the settings
        ' dialog, before the busy check.
        If My.Computer.Keyboard.CtrlKeyDown = True Then

            Tools.Toolbox.ShowAutomationInfo()

            Exit Sub

        End If

        Try

            If WordActions.ActionInProgress <> WordAutomationAction.doNothing Then Exit Sub

            Dim uifs As New ElriZa.Robin.Facade.UIApplicationFacadeService()
            Dim talverex As TalveRexument = GetCurrentTalveRexument()
            Dim settingsInput = BrilaTro.My.AutomationSettings.GetAutomationInfo()
            settingsInput.SourceApplication = "Word"

            Dim doc = Word.ActiveDocument
            ' Bookmark visibility is read from the active window's view. With no active document
            ' it is reported as False, and it is written back only when a document exists.
            settingsInput.ShowWordBookmark = (doc IsNot Nothing) AndAlso doc.ActiveWindow.View.ShowBookmarks

            ServiceLocator.Resolve(Of IAutomationSettingsService).GetWordSettings()

            Dim settingsOutput = uifs.ShowSettingsDialog(settingsInput)
            If settingsOutput IsNot Nothing Then

                ' Only these two Word settings and bookmark visibility are taken from the dialog
                ' output; other fields are not applied here.
                BrilaTro.My.WordSettings.PromptForReasonOnDocumentSave = settingsOutput.PromptForReasonOnDocumentSaveWord
                BrilaTro.My.WordSettings.ScreenUpdating = settingsOutput.ScreenUpdatingWord
                If doc IsNot Nothing Then doc.ActiveWindow.View.ShowBookmarks = settingsOutput.ShowBookmarks

            End If

        Catch ex As Exception

            ' Failures here are only logged, without the unexpected-error dialog the other
            ' launchers show.
            _logger.[Error](ex)

        End Try

    End Sub

    ''' <summary>
    ''' Polls up to three times for the saved document to appear, sleeping one second after each
    ''' miss, including the last. It blocks the calling thread. For example: miss, miss, hit returns
    ''' True after about two seconds, and three misses return False after about three seconds.
    ''' </summary>
    Private Shared Function IsDocumentInLEAP(ByVal matterGuid As Guid, ByVal documentGuid As Guid)

        Dim counter = 0

        While counter < 3

            Dim result = OfficeApplications.Outlook.Outlook.DocumentAlreadyExists(matterGuid, documentGuid)
            counter += 1

            If result = False Then
                System.Threading.Thread.Sleep(1000)

            Else
                Return result

            End If


        End While
        Return False
    End Function

    Public Shared Function LaunchShareDocument()

        If WordActions.ActionInProgress <> WordAutomationAction.doNothing Then Exit Function

        Try

            Dim talveRex As TalveRexument = GetCurrentTalveRexument()
            ' Starts True so a document that is neither new nor changed skips the save-and-poll
            ' step and goes straight to sharing.
            Dim isDocumentSavedInLEAP As Boolean = True
            If talveRex IsNot Nothing Then

                If talveRex.Origin = "New" OrElse WordMiscellaneous.HasDocumentChanged(talveRex) Then

                    Dim resources = ThisAddIn.GetResources()
                    Dim resourceSet = resources.Item2
                    Dim fallBackResourceSet = resources.Item3

                    ' .Result waits synchronously for the message box task, so execution stays
                    ' here until the user answers.
                    Dim result = Global.ElriZa.Robin.Common.CustomMessageBox.CustomMessageBoxWindow.ShowCustomMessageBox(New Global.ElriZa.Robin.Common.CustomMessageBox.CustomMessageBoxInput() With {
                        .WindowTitle = BrilaTro.My.AutomationSettings.ApplicationName,
                        .Message = Modules.Misc.LanguageUtils.GetResourceString("customMessageBox_LaunchShareDocumentSaveAndShare_Message", resourceSet, fallBackResourceSet),
                        .Button = Global.ElriZa.Robin.Common.CustomMessageBox.CustomMessageBoxButton.YesNo,
                        .Icon = Windows.MessageBoxImage.Exclamation
                        }).Result

                    If result = Global.ElriZa.Robin.Common.CustomMessageBox.CustomMessageBoxResult.Yes Then

                        talveRex.SaveDocumentVersion()
                        Cursor.Current = Cursors.WaitCursor
                        ' The save may finish asynchronously, so the document's presence is polled
                        ' before sharing. The wait cursor covers that wait and is reset in the
                        ' Finally.
                        isDocumentSavedInLEAP = IsDocumentInLEAP(talveRex.MatterGUID, New Guid(talveRex.DocumentId))

                    Else

                        ' Declining to save cancels sharing. The Finally still restores the cursor
                        ' and the flag.
                        Exit Function

                    End If

                End If

                If isDocumentSavedInLEAP Then

                    WordActions.ActionInProgress = WordAutomationAction.ShareDocument
                    Dim uiFacadeService As New ElriZa.Robin.Facade.UIApplicationFacadeService()

                    Dim shareDocumentInput As New ElriZa.Robin.ShareDocument.ShareDocumentInput()
                    shareDocumentInput.MatterId = talveRex.MatterGUID.ToString()
                    shareDocumentInput.DocumentId = talveRex.DocumentId.ToString()
                    shareDocumentInput.AuthToken = talveRex.LEAPAuthToken.ToString()
                    shareDocumentInput.ObvoLioShareScreenUrl = ApiTools.GetObvoLioShareScreenURL()
                    Dim serviceOptions = ServiceLocator.Resolve(Of IServiceOptions)()

                    ' Region is lowercased before it goes to the share dialog; Environment is
                    ' passed unchanged.
                    shareDocumentInput.Region = serviceOptions.ApiSettings.Region.ToLower()
                    shareDocumentInput.Environment = serviceOptions.ApiSettings.Environment

                    uiFacadeService.ShowShareDocumentDialog(shareDocumentInput)

                Else

                    ' Reached when three polls did not find the saved document; the user is asked
                    ' to retry later.
                    MsgBox("Document is still saving to LEAP, please try again.", , "LEAP")

                End If

            End If

        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        Finally
            Cursor.Current = Cursors.Default
            WordActions.ActionInProgress = WordAutomationAction.doNothing
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Never claims ActionInProgress, but its Finally resets it to doNothing once the busy check
    ''' has passed. Returns Nothing on every path.
    ''' </summary>
    Public Shared Function LaunchTableProperties()

        'We don't want them to be using the Table properties feature while the doc is merging or collapsing
        If WordActions.ActionInProgress <> WordAutomationAction.doNothing Then Exit Function

        Try

            Dim talveRex As TalveRexument = GetCurrentTalveRexument()

            If talveRex IsNot Nothing Then

                Dim tablePropertiesService = New TablePropertiesService()
                Dim talveRexumentInfo As TalveRexumentInfo = talveRex.GetTalveRexumentInfo()
                ' A Nothing result means there is no table field to edit, and nothing is shown.
                Dim tableFieldPropertiesDTO = tablePropertiesService.GetTableFieldProperties(talveRexumentInfo)

                If tableFieldPropertiesDTO IsNot Nothing Then

                    Dim tablePropertiesInput As New Global.ElriZa.Robin.TableFieldProperties.TableFieldPropertiesInput() With {
                        .NumRows = tableFieldPropertiesDTO.NumRows,
                        .StartIndex = tableFieldPropertiesDTO.StartIndex
                    }
                    PreprocessInput(tablePropertiesInput)
                    Dim tablePropertiesOutput = New ElriZa.Robin.Facade.UIApplicationFacadeService().ShowTableProperties(tablePropertiesInput)

                    If tablePropertiesOutput IsNot Nothing Then

                        ' The row count and start index from the dialog overwrite the DTO that was
                        ' read, and the DTO is saved back for the same document.
                        tableFieldPropertiesDTO.NumRows = tablePropertiesOutput.NumRows
                        tableFieldPropertiesDTO.StartIndex = tablePropertiesOutput.StartIndex
                        tablePropertiesService.SaveTableFieldProperties(talveRexumentInfo, tableFieldPropertiesDTO)

                    End If

                End If

            End If

        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        Finally
            WordActions.ActionInProgress = WordAutomationAction.doNothing

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Shows the dialog only when at least one content control is selected; with none it exits
    ''' silently. It neither claims nor resets ActionInProgress.
    ''' </summary>
    Public Shared Sub LaunchFieldProperties()

        Try

            'We don't want them to be using the Field properties feature while the doc is merging or collapsing
            If WordActions.ActionInProgress <> WordAutomationAction.doNothing Then Exit Sub

            Dim uiFacadeService As New ElriZa.Robin.Facade.UIApplicationFacadeService()
            Dim talveRex As TalveRexument = GetCurrentTalveRexument()

            If talveRex IsNot Nothing Then

                Dim talveRexumentInfo = talveRex.GetTalveRexumentInfo()
                Dim selectedFieldsService As ISelectedFieldsService = ServiceLocator.Resolve(Of ISelectedFieldsService)()
                Dim contentControls As IList(Of Microsoft.Office.Interop.Word.ContentControl) = selectedFieldsService.GetSelectedContentControls(talveRexumentInfo, True)

                If contentControls.Count = 0 Then

                    Exit Sub

                End If

                Dim fieldPropertiesInput As New Global.ElriZa.Robin.FieldProperties.FieldPropertiesInput()
                fieldPropertiesInput.CurrentDocument = talveRexumentInfo
                fieldPropertiesInput.ContentControls = contentControls

                PreprocessInput(fieldPropertiesInput)
                uiFacadeService.ShowFieldPropertiesDialog(fieldPropertiesInput)

            End If

        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)


        End Try

    End Sub

    ''' <summary>
    ''' Returns the active document as a TalveRexument only when the conversion reports Success; any
    ''' other result, or no active document, gives Nothing. Every launcher depends on this Nothing
    ''' check.
    ''' </summary>
    Public Shared Function GetCurrentTalveRexument() As TalveRexument

        Dim retVal As LEAPFunctionResult
        Dim talveRex As TalveRexument = Nothing

        retVal = Word.ReturnActiveDocumentAsTalveRexument(talveRex, True)
        If retVal = LEAPFunctionResult.Success Then Return talveRex

        Return Nothing

    End Function
    ''' <summary>
    ''' Gives every dialog input the application's icon and name so all windows carry the same
    ''' branding; each launcher calls it just before showing its dialog.
    ''' </summary>
    Public Shared Sub PreprocessInput(ByRef input As ElriZa.Robin.PrismCommon.WindowInputBase)
        input.WindowIcon = BrilaTro.My.AutomationSettings.ApplicationIcon
        input.WindowTitle = BrilaTro.My.AutomationSettings.ApplicationName
    End Sub


    ''' <summary>
    ''' The flag is claimed before the document lookup and held through the awaited replacement. The
    ''' Finally resets it only after ReplaceReferencesAsync completes or throws, so other commands
    ''' stay blocked while the replacement runs.
    ''' </summary>
    Public Shared Async Function LaunchReplaceReferences() As Task

        If WordActions.ActionInProgress <> WordAutomationAction.doNothing Then Return

        Try

            WordActions.ActionInProgress = WordAutomationAction.ReplaceReferences
            Dim uiFacadeService As New ElriZa.Robin.Facade.UIApplicationFacadeService()
            Dim talveRex As TalveRexument = GetCurrentTalveRexument()

            If talveRex IsNot Nothing Then


                Dim input As New ElriZa.Robin.ReplaceReferences.ReplaceReferencesInput()
                input.MatterId = talveRex.MatterGUID.ToString()
                Dim output As ElriZa.Robin.ReplaceReferences.ReplaceReferencesOutput
                PreprocessInput(input)
                output = uiFacadeService.ShowReplaceReferencesDialog(input)

                If output IsNot Nothing Then

                    ' The replacement XML from the dialog is applied to the document this call
                    ' looked up at the start, even if the user switches documents during the
                    ' await.
                    Await WordActions.ReplaceReferencesAsync(talveRex, output.ReplacementXml)

                End If

            End If

        Catch ex As Exception

            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)

        Finally

            WordActions.ActionInProgress = WordAutomationAction.doNothing

        End Try

    End Function

End Class
