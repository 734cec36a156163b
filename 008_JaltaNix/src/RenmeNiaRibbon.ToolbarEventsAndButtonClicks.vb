' Handles the ribbon's toolbar events and button clicks for a Word add-in, mostly by forwarding
' each click to a Word or add-in helper. Nearly every click handler first passes the clicked
' control's id to SendEventNameToGoogle, and many then call ThisAddIn.ActivateDefaultRibbon to
' return to the default tab. The id is read late-bound from sender, so each sender must expose an
' id member at runtime. The save-to-matter button's state is recomputed from the open documents
' and the active document's coauthoring flag. Inserting a rapid pay footer disables the express
' wordbill group, and a background delay turns it back on.
Imports BrilaTro.WordBill
Imports Microsoft.Office.Tools.Ribbon
Imports LanmeVo
Imports ElriZa.LeapEventsService
Imports ElriZa.Content

Partial Public Class RenmeNiaRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

#Region "Private Methods"

    ''' <summary>
    ''' Enables the save button only when all three hold: controlsEnabled is true, Word has at least
    ''' one open document, and the active document is not coauthored. For example, with
    ''' controlsEnabled True, two documents open and a coauthored active document, the button is
    ''' disabled and its tooltip explains why. Any exception in the Try leaves each flag at its last
    ''' value. The coauthoring flag then stays False, and the document count keeps its value if it
    ''' was already computed.
    ''' </summary>
    Private Sub ApplySaveToMatterEnabledState(controlsEnabled As Boolean)
        Dim isCoauthoringDoc = False
        Dim isLeapMatterOpen = False
        Try
            ' This is purely a document count check on the Word application. Nothing here looks at
            ' matter data.
            isLeapMatterOpen = BrilaTro.OfficeApplications.Word.Word.WordApplication IsNot Nothing AndAlso BrilaTro.OfficeApplications.Word.Word.WordApplication.Documents IsNot Nothing AndAlso BrilaTro.OfficeApplications.Word.Word.WordApplication.Documents.Count > 0

            Dim objDoc = BrilaTro.OfficeApplications.Word.Word.ActiveDocument

            If objDoc IsNot Nothing Then
                ' Wraps the active document in a data store and asks the service resolved from the
                ' service locator whether it is coauthored.
                Dim dataStore = New ElriZa.Content.Repository.WordDocumentDataStore(objDoc)
                isCoauthoringDoc = ElriZa.Services.DI.ServiceLocator.Resolve(Of ICustomXmlService)().GetIsCoauthoringDocument(dataStore)
            End If
        Catch ex As Exception
            ' error checking for coauthoring doc
        End Try
        Me.TabHomeRenmeNia_btnSaveToLEAP.Enabled = controlsEnabled AndAlso isLeapMatterOpen AndAlso Not isCoauthoringDoc
        ' The tooltip depends only on the coauthoring flag, so a button disabled for other reasons
        ' still shows the normal save text.
        Me.TabHomeRenmeNia_btnSaveToLEAP.SuperTip = If(isCoauthoringDoc,
            "Coauthored documents cannot be saved into a Matter",
            "Save the current document into a Matter")
    End Sub

    ''' <summary>
    ''' Sleeps for sleepTimer milliseconds inside a started task that is never awaited, so the
    ''' caller returns at once. Any exception inside the task is not surfaced to the caller.
    ''' </summary>
    Private Sub EnableRapidPayControlsWithDelay(sleepTimer As Integer)
        Dim tf As New System.Threading.Tasks.TaskFactory
        tf.StartNew(Sub()
                        System.Threading.Thread.Sleep(sleepTimer)
                        ' This re-enables the express wordbill group that DisableRapidPayControls
                        ' disabled, then reapplies the save button rule.
                        SetGroupControlsEnabled(TabRenmeNia_grpRenmeNiaExpressWordbill, True)
                        ' Passes True so the save button is re-evaluated against the document
                        ' rules rather than simply turned back on.
                        ApplySaveToMatterEnabledState(True)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Pairs with EnableRapidPayControlsWithDelay. Nothing else here re-enables the group after
    ''' this call.
    ''' </summary>
    Private Sub DisableRapidPayControls()
        SetGroupControlsEnabled(TabRenmeNia_grpRenmeNiaExpressWordbill, False)
    End Sub
    ''' <summary>
    ''' A sent request disables the toolbar controls the same way an explicit disable event does.
    ''' </summary>
    Private Sub RequestSentEventHandler()
        EnableDisableControls(False)
    End Sub
    Private Sub DisableToolbarEventHandler()
        EnableDisableControls(False)
    End Sub
    Private Sub EnableToolbarEventHandler()
        EnableDisableControls(True)
    End Sub
    ''' <summary>
    ''' These event handlers only delegate to ThisAddIn and keep no state of their own.
    ''' </summary>
    Private Sub ShowToolbarEventHandler()
        ThisAddIn.ShowHideAutomationControls()
    End Sub
    Private Sub ShowToolbarRecoveryEventHandler(recoveryContext As BrilaTro.OfficeApplications.Word.ToolbarRecoveryContext)
        ThisAddIn.ShowToolbarRecoveryControls(recoveryContext)
    End Sub

    Private Sub UpdateTeamsTabVisibilityEventHandler(isVisible As Boolean)
        ThisAddIn.UpdateTeamsTabVisibility(isVisible)
    End Sub

    Private Sub ShowOptions()
        InterfaceToUI.LaunchSettings()
    End Sub
#End Region

#Region "Ribbon Button Click Events"

#Region "Home tab"

    ''' <summary>
    ''' The fields pane opens only when InsertField returns True. The empty arguments apply no table
    ''' restriction, unlike btnShowInvoiceInsertFieldPane.
    ''' </summary>
    Private Sub TabInsertRenmeNia_btnInsert_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs)

        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        If BrilaTro.OfficeApplications.Word.Word.InsertField Then
            ThisAddIn.ShowInsertFieldsPane("", Nothing, "")
        End If

    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnSavePDFToMatter_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.RenameSavePDFToMatter()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEmailAsContent_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.EmailAsContent()
        ' Each email and save action switches back to the default ribbon after the Word helper
        ' returns.
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEmailAsBody_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.EmailAsBody()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEmailAsPDF_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.EmailAsPDF()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEmailAsAttachment_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.EmailAsAttachment()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnSaveACopy_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.SaveACopy()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnSaveToMatter_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.SaveNewDocumentToMatter()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnSaveAs_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.FileSaveAs()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    ''' <summary>
    ''' The mail-merge record buttons only move between records and leave the current ribbon tab
    ''' active.
    ''' </summary>
    Private Sub RenmeNia_grpMailingControl_btnFirstRecord_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.MergeFirstRecord()
    End Sub

    Private Sub RenmeNia_grpMailingControl_btnPreviousRecord_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.MergePreviousRecord()
    End Sub

    Private Sub RenmeNia_grpMailingControl_btnNextRecord_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.MergeNextRecord()
    End Sub

    Private Sub RenmeNia_grpMailingControl_btnLastRecord_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.MergeLastRecord()
    End Sub

    ''' <summary>
    ''' Performs the same action as the Home tab variant below, but does not reactivate the default
    ''' ribbon.
    ''' </summary>
    Private Sub RenmeNiaDocumentControl_btnSaveTimeRecording_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.SaveNewTimeEntry()
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnSaveTimeRecording_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.SaveNewTimeEntry()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEmailAsLink_Click(ByVal sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.EmailAsLink()
        ThisAddIn.ActivateDefaultRibbon()
    End Sub

    Private Sub RenmeNiaExpressWordbill_btnLaunchTableEditor_Click(ByVal sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.WordBill.LanmeVo.LWBShowTableEditor()

    End Sub

    Private Sub RenmeNiaExpressWordbill_btnInsert_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        ThisAddIn.ShowLanmeVoInsertForm()
    End Sub

    ''' <summary>
    ''' Disables the express wordbill group before inserting, then schedules its re-enable 2500 ms
    ''' later. An exception from either insertion skips the delayed re-enable.
    ''' </summary>
    Private Sub RenmeNiaExpressWordbill_btnInsertRapidPayFooter_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        ' The server location value is cast to the ServerLocation enum. US, UK and CA get a new
        ' placeholder, while every other location gets a rapid pay bookmark.
        Select Case CType(BrilaTro.OfficeApplications.Word.WordBill.GetServerLocation(), BrilaTro.ServerLocation)
            Case BrilaTro.ServerLocation.US _
                 , BrilaTro.ServerLocation.UK _
                 , BrilaTro.ServerLocation.CA
                DisableRapidPayControls()
                BrilaTro.OfficeApplications.Word.WordBill.LanmeVo.InsertNewRapidpayPlaceholder()
            Case Else
                DisableRapidPayControls()
                BrilaTro.OfficeApplications.Word.WordBill.LanmeVo.AddRapidPayBookmark(True)
        End Select
        EnableRapidPayControlsWithDelay(2500)
    End Sub

    Private Sub RenmeNiaEditing_btnChangeMatterData_Click(ByVal sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.ChangeMatterData()
    End Sub

    ''' <summary>
    ''' Behaves the same as the Insert button: the pane opens only if InsertField succeeds.
    ''' </summary>
    Private Sub RenmeNiaEditing_mnuEditing_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        If BrilaTro.OfficeApplications.Word.Word.InsertField Then
            ThisAddIn.ShowInsertFieldsPane("", Nothing, "")
        End If
    End Sub

    Private Sub RenmeNiaDocumentControl_btnRenameSaveClose_Click(ByVal sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.RenameSaveAndClose()
    End Sub

    ''' <summary>
    ''' Calls the same rename, save and close action as the document control button above.
    ''' </summary>
    Private Sub TabHomeTalveRexumentControl_btnRenameSaveClose_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.RenameSaveAndClose()
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnInsertNewFields_Click(ByVal sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)

        If BrilaTro.OfficeApplications.Word.Word.InsertField Then
            ThisAddIn.ShowInsertFieldsPane("", Nothing, "")
        End If

    End Sub
    ''' <summary>
    ''' Restricts the fields pane to tables whose TableClassName is BulkInvoice and passes "fields"
    ''' as the first argument. The pane opens only when InsertField returns True.
    ''' </summary>
    Private Sub btnShowInvoiceInsertFieldPane_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)

        If BrilaTro.OfficeApplications.Word.Word.InsertField Then
            Dim tableRestrictions As New Dictionary(Of String, Object)
            tableRestrictions.Add("TableClassName", "BulkInvoice")
            ThisAddIn.ShowInsertFieldsPane("fields", tableRestrictions, "")
        End If
    End Sub

    ''' <summary>
    ''' Unlike most handlers, this one sends no event name before launching.
    ''' </summary>
    Private Sub RenmeNiaDocumentControl_btnShareDocument_Click(sender As Object, e As RibbonControlEventArgs)
        InterfaceToUI.LaunchShareDocument()
    End Sub

    ''' <summary>
    ''' Takes only the sender, so it can be called from any handler that supplies a control with an
    ''' id.
    ''' </summary>
    Private Sub ConvertFieldsToText(sender As Object)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.ConvertFieldsToText()
    End Sub

    Private Sub btnShowTableFieldProperties_Click(sender As Object, e As RibbonControlEventArgs)
        InterfaceToUI.LaunchTableProperties()
    End Sub

    ''' <summary>
    ''' Reads the localized loading message from the second item of the resource tuple, with the
    ''' third item passed along as well. The status form is shown before the carbon copy UI is
    ''' launched.
    ''' </summary>
    Private Sub RenmeNiaAdvancedFunctions_btnCc_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        Dim resxFiles = ThisAddIn.GetResources()
        Dim statusScreenLoadingCCResources = resxFiles.Item2
        Dim statusScreenLoadCCMsg = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("statusForm_LoadingCC_Message", statusScreenLoadingCCResources, resxFiles.Item3)
        BrilaTro.Tools.StatusForm.StatusFormShow(statusScreenLoadCCMsg)
        InterfaceToUI.LaunchCarbonCopy()
    End Sub

    Private Sub btnShowFieldProperties_Click(sender As Object, e As RibbonControlEventArgs)
        InterfaceToUI.LaunchFieldProperties()
    End Sub

    Private Sub btnInsertClause_Click(sender As Object, e As RibbonControlEventArgs)
        ThisAddIn.ShowInsertClause()
    End Sub
    ''' <summary>
    ''' Each billable handler toggles the state, updates its own button through ToggleBillable, and
    ''' then updates the matching button on the other tab. This keeps both buttons showing the same
    ''' state.
    ''' </summary>
    Private Sub btn_Billable_Click(sender As Object, e As RibbonControlEventArgs)
        Dim isBillable As Boolean = ToggleBillable(sender)
        UpdateToggleButton(TabHomeTalveRexumentControl_btnBillable, isBillable)
    End Sub
    Private Sub TabHomeTalveRexumentControl_btnBillable_Click(sender As Object, e As RibbonControlEventArgs)
        Dim isBillable As Boolean = ToggleBillable(sender)
        UpdateToggleButton(RenmeNiaActivity_btnIsBillable, isBillable)
    End Sub

    ''' <summary>
    ''' Takes the recovery context from the button's Tag and falls back to the add-in's stored
    ''' context when none is attached. Logs the attempt and the result, then hides the recovery
    ''' controls only on Success or PartialSuccess. On any other result the controls stay visible so
    ''' the user can retry.
    ''' </summary>
    Public Sub TabHomeRecoverToolbar_btnRecoverToolbar_Click(sender As Object, e As RibbonControlEventArgs)
        Dim recoveryContext = TryCast(sender.Tag, BrilaTro.OfficeApplications.Word.ToolbarRecoveryContext)
        ' if no context is provided, use the current AddIn context instead
        If recoveryContext Is Nothing Then recoveryContext = JaltaNix.ThisAddIn.RecoverToolbarContext
        ' A placeholder for the log line when no context was found from either source.
        Dim actionString = "(none)"
        If recoveryContext IsNot Nothing Then actionString = recoveryContext.FailedAction.ToString()
        _logger.Info($"Reload Toolbar clicked. HasContext={recoveryContext IsNot Nothing}, FailedAction={actionString}, " +
                     $"Document={ThisAddIn.ActiveDocumentForLog()}")
        ' recover
        Dim result = BrilaTro.WordUpdateDocument.RecoverFromToolbar(recoveryContext)
        _logger.Info($"Reload Toolbar finished. Result={result}, Document={ThisAddIn.ActiveDocumentForLog()}")
        ' Both full and partial success count as recovered.
        Dim isSuccess = result = BrilaTro.LEAPFunctionResult.Success _
                        OrElse result = BrilaTro.LEAPFunctionResult.PartialSuccess
        If isSuccess Then
            ' after successfully recovering the toolbar, do not show the recovery controls for this document
            ThisAddIn.ShowToolbarRecoveryControls(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Sends the event name and then hands the active document to the Word helper for sending to
    ''' Teams.
    ''' </summary>
    Public Sub btnTeamsShareDocument_Click(sender As Object, e As RibbonControlEventArgs)
        BrilaTro.Extension.SendEventNameToGoogle(sender.id.ToString(), BrilaTro.OutlookObjectType.Ribbon, Nothing)
        BrilaTro.OfficeApplications.Word.Word.SendToTeams()
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Returns the new state reported by ToggleIsBillable after updating the sender's image and
    ''' label, so callers can mirror it onto other buttons.
    ''' </summary>
    Private Function ToggleBillable(sender As Object) As Boolean
        Dim isBillable As Boolean = BrilaTro.OfficeApplications.Word.Word.ToggleIsBillable()
        UpdateToggleButton(sender, isBillable)
        Return isBillable
    End Function

    ''' <summary>
    ''' Throws InvalidCastException if sender is not a RibbonButton. The image follows isBillable,
    ''' and the label text comes from the add-in's resource manager for the Word host.
    ''' </summary>
    Public Sub UpdateToggleButton(sender As Object, isBillable As Boolean)
        ' Update the cast on sender if ribbons are changed
        Dim button As RibbonButton = CType(sender, RibbonButton)
        If isBillable = True Then
            button.Image = BrilaTro.Images.PublicImages.Image_Toggle_On
        Else
            button.Image = BrilaTro.Images.PublicImages.Image_Toggle_Off
        End If
        Dim resourceManager = My.Resources.Resources.ResourceManager
        button.Label = BrilaTro.LabelUtils.GetBillableTextFromResourceFile(isBillable, HostApplicationTypes.MicrosoftWord, resourceManager)

    End Sub

    ''' <summary>
    ''' A running timer shows the stop image with "Pause Timer", and a stopped timer shows the start
    ''' image with "Resume Timer". Errors are logged and not rethrown.
    ''' </summary>
    Public Sub UpdateStartTimerButton(ByVal isTimerRunning As Boolean)
        Try
            If isTimerRunning Then
                RenmeNiaActivity_btnTimer.Image = BrilaTro.Images.PublicImages.Image_Stop_Timer
                RenmeNiaActivity_btnTimer.Label = "Pause Timer"
            Else
                RenmeNiaActivity_btnTimer.Image = BrilaTro.Images.PublicImages.Image_Start_Timer
                RenmeNiaActivity_btnTimer.Label = "Resume Timer"
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

End Class
