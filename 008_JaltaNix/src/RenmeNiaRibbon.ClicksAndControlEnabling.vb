' Handles the ribbon's button clicks and decides which of its controls are enabled. Every click
' handler except the check-fields and convert-fields-to-text ones first passes the clicked
' control's id to SendEventNameToGoogle. It then hands off to a document, dialog or pane routine,
' and many handlers finish with ThisAddIn.ActivateDefaultRibbon or ThisAddIn.ShowHideControls.
' Enabling depends on two shared flags, _controlsShouldBeEnabled (set through
' EnableDisableControls) and Word.AutoExecHasFired, and controls are enabled only when both are
' true. ApplyControlEnabledStates walks three tabs, and SetControlTreeEnabled recurses into boxes,
' menus and split buttons so nested items match their parents.
Imports System.Resources
Imports System.Windows
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon
Imports BrilaTro
Imports BrilaTro.Modules.DocumentMetaData
Imports BrilaTro.Modules.Misc
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.OfficeApplications.Word.DocumentUpdateFromMatter
Imports BrilaTro.Public
Imports ElriZa.Robin.Common
Imports ElriZa.Robin.Common.CustomMessageBox
Imports ElriZa.Services
Imports ElriZa.Services.Logging

Partial Public Class RenmeNiaRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    ''' <summary>
    ''' This handler and TabHomeTalveRexumentControl_btnUpdate_Click both call HandleDocumentUpdate,
    ''' so the update flow is the same from either tab.
    ''' </summary>
    Private Sub RenmeNiaDocumentControl_btnUpdate_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        HandleDocumentUpdate()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnRename_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        JaltaNix.InterfaceToUI.LaunchRenameDocument(Nothing)
    End Sub

    Private Sub RenmeNiaDocumentControl_btnDelete_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        Word.DeleteDocument()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnBringToFront_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        ' The ribbon-level BringToFront runs first, and only then is the active document asked to
        ' bring its matter forward.
        BringToFront()
        BringMatterToFront()
    End Sub

    Private Sub BringMatterToFront()
        Dim doc As TalveRexument = Nothing

        ' Any result other than Failure is accepted here, which is looser than
        ' HandleDocumentUpdate, where only Success goes ahead.
        If Word.ReturnActiveDocumentAsTalveRexument(doc, True) <> LEAPFunctionResult.Failure Then
            doc.BringMatterToFront()
        End If
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnInsertField_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        ' The docs-insert pane is shown only when InsertField returns True.
        If InsertField() Then
            ThisAddIn.ShowDocsInsert()
        End If
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnRunFillins_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        RunFillins()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnToggleFields_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        ToggleFields()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnShadeContentControls_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        ToggleShading()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnCheckFields_Click(sender As Object, e As RibbonControlEventArgs)
        ' Unlike most handlers in this class, this one sends no event name before doing its work.
        CheckFields()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnConvertFieldsToText_Click(sender As Object, e As RibbonControlEventArgs)
        ' The sender is passed straight through, and no event name is sent from this handler.
        ConvertFieldsToText(sender)
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEncText_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        EnclosuresText()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnApplyContainer_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        InterfaceToUI.LaunchApplyContainer()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnFormatFields_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        FormatFields()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnMultiplePrint_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        InterfaceToUI.LaunchMultiplePrint()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnFeedback_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        Word.Feedback()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnLeapSpellChecker_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        SpellChecker()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnSaveNormal_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        SaveNormalTemplate()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnSpecialPaste_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        SpecialPaste()
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnUpdate_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        HandleDocumentUpdate()
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnRename_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        InterfaceToUI.LaunchRenameDocument(Nothing)
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnSave_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        SaveDocumentWithoutClosing()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnDelete_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        DeleteDocument()
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnCancel_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        CancelDocument()
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnSaveClose_Click(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        SaveDocumentAndClose()
    End Sub

    Private Sub TabHomeRenmeNia_btnSaveToLEAP_Click(sender As Object, e As RibbonControlEventArgs)
        ' The whole save is wrapped so that any exception is logged instead of leaving the ribbon
        ' callback. ShowHideControls runs only when SaveDocumentToMatter returns without throwing.
        Try
            SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
            ' Item1 of the resource tuple is the ResourceManager that SaveDocumentToMatter
            ' receives.
            Dim resMan As ResourceManager = ThisAddIn.GetResources.Item1
            _logger.Info("TabHomeRenmeNia_btnSaveToLEAP_Click: Save to Matter clicked")
            SaveDocumentToMatter(resMan)
            ThisAddIn.ShowHideControls()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Works out whether the timer is running, updates the start button to match, publishes a
    ''' TimerStateChangedEvent with that state and the document's elapsed time, and opens the
    ''' insert-fields pane for the auto time activity when no task pane is open yet.
    ''' </summary>
    Private Sub TabRenmeNia_grpRenmeNiaActivity_BtnTimerClick(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        ThisAddIn.ShowHideControls()

        ' Track the state before toggling
        Dim tasks As CustomTaskPaneCollection = Globals.ThisAddIn.CustomTaskPanes
        Dim oldHeader As String = String.Empty

        ' This flag is set before the Try, so it stays True even if a later step throws.
        _robinOpened = True
        Try
            Dim doc As TalveRexument = ThisAddIn.GetCurrentTalveRexument()
            Dim ea As Prism.Events.IEventAggregator = ElriZa.Services.EventAggregatorService.Instance

            ' Get the new state
            Dim isTimerRunning As Boolean = (tasks IsNot Nothing AndAlso tasks.Count > 0) AndAlso ThisAddIn.IsTimerRunning()
            ' isTimerRunning needs a non-empty task pane collection as well as a running timer.
            ' For example, with zero panes open it is False and the header becomes "Pause". With a
            ' pane open and the timer running, it is True and the header is "Resume".
            Dim header As String = If(isTimerRunning, "Resume", "Pause")
            UpdateStartTimerButton(isTimerRunning)

            ' Publish the new state change event
            If ea IsNot Nothing Then
                ' IsManuallyPaused is always the inverse of isTimerRunning, and
                ' IsTimerInCancelState is always False when the event comes from this ribbon
                ' click.
                Dim payload = New EventAggregatorService.TimerStateChangedPayload With {
                    .IsTimerRunning = isTimerRunning,
                    .Source = "Ribbon",
                    .IsTimerInCancelState = False,
                    .IsManuallyPaused = Not isTimerRunning,
                    .ElapsedTime = doc.TimeEntry.Elapsed
                    }
                ' The event is published only when the aggregator instance exists. If it does not,
                ' nothing is broadcast, but the start button has already been updated.
                ea.GetEvent(Of EventAggregatorService.TimerStateChangedEvent)().Publish(payload)
            End If

            ' Only insert the field if the task pane was NOT open before
            If tasks.Count = 0 Then
                ' The header computed above is passed on as the pane's status text, and the pane
                ' opens only if InsertField succeeds.
                If InsertField() Then
                    ' Explicitly pass only status update to InsertFieldsPane
                    ThisAddIn.ShowInsertFieldsPane("autoTimeActivity", Nothing, header)
                End If
            End If

        Catch ex As Exception
            ' A failure in the document lookup, the publish step or the pane step ends up here and
            ' is logged. The button state set earlier is not rolled back.
            _logger.Error(ex, "Error publishing TimerStateChangedEvent.")
        End Try
    End Sub

    Private Sub TabHome_grpTalveRexumentControl_DialogLauncherClick(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        ShowOptions()
        ThisAddIn.ShowHideControls()
    End Sub

    ''' <summary>
    ''' Does the same thing as the TabHome_grpTalveRexumentControl launcher: the options dialog
    ''' opens first, then control visibility is refreshed.
    ''' </summary>
    Private Sub TabHome_grpRenmeNia_DialogLauncherClick(sender As Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.RibbonControl, Nothing)
        ShowOptions()
        ThisAddIn.ShowHideControls()
    End Sub

    ''' <summary>
    ''' Updates the active document's fields. When the document has bookmark fields, the user is
    ''' first asked whether those should be updated as well.
    ''' </summary>
    Private Sub HandleDocumentUpdate()
        Dim doc As TalveRexument = Nothing

        ' Only a Success result goes ahead. Any other result is logged as an error and no fields
        ' are updated.
        If Word.ReturnActiveDocumentAsTalveRexument(doc, True) = LEAPFunctionResult.Success Then
            If HasBookmarkFields(doc) Then
                ' Item2 and Item3 of the resource tuple are passed to GetResourceString as the
                ' English and current-language resources for the prompt text.
                Dim resources = ThisAddIn.GetResources()
                Dim en = resources.Item2
                Dim current = resources.Item3
                Dim res As CustomMessageBoxResult = CustomMessageBoxWindow.ShowCustomMessageBox(New CustomMessageBoxInput With {
                    .WindowTitle = LanguageUtils.GetResourceString("customMessageBox_UpdateBookmark_Title", en, current),
                    .Message = LanguageUtils.GetResourceString("customMessageBox_UpdateBookmark_Message", en, current),
                    .Button = CustomMessageBoxButton.YesNo,
                    .Icon = MessageBoxImage.Question}).Result

                ' A Yes answer passes True. Any other answer passes False, which matches the case
                ' of a document with no bookmark fields.
                If res = CustomMessageBoxResult.Yes Then
                    Word.UpdateDocumentFields(True)
                Else
                    Word.UpdateDocumentFields(False)
                End If
            Else
                Word.UpdateDocumentFields(False)
            End If

        Else
            _logger.AddMethodName("HandleDocumentUpdate").Error("Failed to retrieve active document when updating document.")
        End If
    End Sub

    ''' <summary>
    ''' Stores the requested state and reapplies it straight away. UpdateSaveToMatterButton later
    ''' reads the same stored flag.
    ''' </summary>
    Public Sub EnableDisableControls(bEnable As Boolean)
        _controlsShouldBeEnabled = bEnable
        ApplyControlEnabledStates()
    End Sub

    Public Sub UpdateSaveToMatterButton()
        ' Uses the same gate as ApplyControlEnabledStates but refreshes only the save-to-matter
        ' button. For example, after EnableDisableControls(True) has run while AutoExecHasFired
        ' was False, calling this once AutoExecHasFired turns True enables the button.
        Dim enabled = _controlsShouldBeEnabled AndAlso Word.AutoExecHasFired
        ApplySaveToMatterEnabledState(enabled)
    End Sub

    Private Sub ApplyControlEnabledStates()
        Try
            ' Both flags must be true. Calling EnableDisableControls(True) while AutoExecHasFired
            ' is False still disables every walked control.
            Dim enabled As Boolean = _controlsShouldBeEnabled AndAlso Word.AutoExecHasFired
            ' Only these three tabs are walked, and a tab that is Nothing or has no groups is
            ' skipped.
            Dim tabs As RibbonTab() = {TabRenmeNia, TabHome, TabInsert}
            For Each t As RibbonTab In tabs
                If t?.Groups IsNot Nothing Then
                    For Each g As RibbonGroup In t.Groups
                        ' The Home tab's recover-toolbar group is never touched, so its controls
                        ' keep whatever state they already had.
                        If g IsNot TabHome_grpRecoverToolbar Then
                            SetGroupControlsEnabled(g, enabled)
                        End If
                    Next
                End If
            Next
            ' The save-to-matter state is set separately, using the same computed value as the
            ' tabs.
            ApplySaveToMatterEnabledState(enabled)
            _logger.Debug($"Controls {If(enabled, "enabled", "disabled")}")
        Catch ex As Exception
            ' The null-conditional call means a missing logger does not raise a second exception
            ' from inside the handler.
            _logger?.Error(ex, Nothing)
        End Try
    End Sub

    Private Sub SetGroupControlsEnabled(group As RibbonGroup, enabled As Boolean)
        If group?.Items IsNot Nothing Then
            For Each c As RibbonControl In group.Items
                SetControlTreeEnabled(c, enabled)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables a control and, through recursion, every control nested inside it.
    ''' </summary>
    Private Sub SetControlTreeEnabled(control As RibbonControl, enabled As Boolean)
        If control Is Nothing Then Exit Sub

        ' Boxes are handled as pure containers: only their children are changed, and the box's own
        ' Enabled property is never set.
        Dim box = TryCast(control, RibbonBox)
        If box IsNot Nothing Then
            If box.Items IsNot Nothing Then
                For Each child As RibbonControl In box.Items
                    SetControlTreeEnabled(child, enabled)
                Next
            End If
            Exit Sub
        End If

        ' Every control that is not a box, including menus and split buttons, has its own Enabled
        ' set before its children are visited.
        control.Enabled = enabled
        Dim menu = TryCast(control, RibbonMenu)
        If menu?.Items IsNot Nothing Then
            For Each child As RibbonControl In menu.Items
                SetControlTreeEnabled(child, enabled)
            Next
            ' Returning here after a menu's children are done skips the split-button check, since
            ' a control handled as a menu is not also treated as a split button.
            Exit Sub
        End If

        Dim splitButton = TryCast(control, RibbonSplitButton)
        If splitButton?.Items IsNot Nothing Then
            For Each child As RibbonControl In splitButton.Items
                SetControlTreeEnabled(child, enabled)
            Next
        End If
    End Sub

End Class
