' Connects the ribbon to its behaviour by attaching handlers to events raised by
' BrilaTro.OfficeApplications.Word.Word and to the Click and DialogLauncherClick events of the
' ribbon's buttons and groups. Most subscriptions are lambdas that pass control to a named handler
' elsewhere in the partial class through CorrelationIdUtil rather than attaching it directly. Two
' Word events are attached without that wrapper. Several controls on different tabs share one
' handler, so one method serves more than one button. All registration runs inside a single Try
' block, and any exception is logged rather than raised to the caller.
Imports System.Resources
Imports ElriZa.Office.Services
Imports ElriZa.Services
Imports ElriZa.Services.Contracts.Office
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Logging.Contracts
Imports BrilaTro
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools


Partial Public Class RenmeNiaRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase


    ''' <summary>
    ''' Every subscription here is an anonymous lambda, so none can later be detached with
    ''' RemoveHandler, and each call to this method attaches a further copy of every handler. Call
    ''' it once per ribbon instance, after the ribbon controls it names exist, or each click would
    ''' run its handler more than once.
    ''' </summary>
    Private Sub AddEventHandlers()
        ' The registrations run in sequence inside one Try, so an exception on one AddHandler
        ' skips every registration after it while those before it stay attached.
        Try

            ' The four Word events below are wrapped in parameterless lambdas that call
            ' CorrelationIdUtil.CorrelatedAction. Any sender or argument values the events carry
            ' are not forwarded, so DisableToolbarEventHandler, EnableToolbarEventHandler,
            ' RequestSentEventHandler and ShowToolbarEventHandler take no parameters.
            AddHandler BrilaTro.OfficeApplications.Word.Word.DisableToolbar, Sub() CorrelationIdUtil.CorrelatedAction(Sub() DisableToolbarEventHandler())
            AddHandler BrilaTro.OfficeApplications.Word.Word.EnableToolbar, Sub() CorrelationIdUtil.CorrelatedAction(Sub() EnableToolbarEventHandler())
            AddHandler BrilaTro.OfficeApplications.Word.Word.RequestSent, Sub() CorrelationIdUtil.CorrelatedAction(Sub() RequestSentEventHandler())
            AddHandler BrilaTro.OfficeApplications.Word.Word.ShowToolbar, Sub() CorrelationIdUtil.CorrelatedAction(Sub() ShowToolbarEventHandler())
            ' These two Word events are attached with AddressOf and no CorrelationIdUtil wrapper.
            ' Their handlers receive the event's arguments directly, so they must keep a signature
            ' the event's delegate accepts.
            AddHandler BrilaTro.OfficeApplications.Word.Word.ShowToolbarRecovery, AddressOf ShowToolbarRecoveryEventHandler
            AddHandler BrilaTro.OfficeApplications.Word.Word.UpdateTeamsTabVisibility, AddressOf UpdateTeamsTabVisibilityEventHandler
            ' The Document Control Save & Close button runs RenmeNiaEditing_btnSave_Click, and the
            ' plain Save button on the next line runs RenmeNiaEditing_btnSaveAndContinue_Click.
            ' Check both targets before changing either button's behaviour.
            AddHandler RenmeNiaDocumentControl_btnSaveClose.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaEditing_btnSave_Click)
            AddHandler RenmeNiaDocumentControl_btnSave.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaEditing_btnSaveAndContinue_Click)
            AddHandler RenmeNiaDocumentControl_btnUpdate.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaDocumentControl_btnUpdate_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnRename.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnRename_Click)
            AddHandler RenmeNiaDocumentControl_btnDelete.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaDocumentControl_btnDelete_Click)
            ' The Document Control Cancel button is routed to btnSearchDocList_Click, not to a
            ' handler of its own.
            AddHandler RenmeNiaDocumentControl_btnCancel.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf btnSearchDocList_Click)
            ' Bring To Front on the Advanced Functions group and on the Home tab's
            ' document-control group share one handler, so a change to it affects both buttons.
            ' The two Format Fields buttons further down share a handler in the same way.
            AddHandler RenmeNiaAdvancedFunctions_btnBringToFront.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnBringToFront_Click)
            AddHandler TabHomeTalveRexumentControl_btnBringToFront.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnBringToFront_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnInsert.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnInsertField_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnRunFillins.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnRunFillins_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnToggleFields.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnToggleFields_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnShadeContentControls.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnShadeContentControls_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnCheckFields.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnCheckFields_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnConvertFieldsToText.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnConvertFieldsToText_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnReplaceReferences.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf BtnReplaceReferences_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnEncText.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnEncText_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnApplyContainer.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnApplyContainer_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnFormatFields.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnFormatFields_Click)
            AddHandler btnFormatFields.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnFormatFields_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnMultiplePrint.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnMultiplePrint_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnFeedback.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnFeedback_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnLeapSpellChecker.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnLeapSpellChecker_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnSaveNormal.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnSaveNormal_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnSpecialPaste.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnSpecialPaste_Click)
            ' The Home tab document-control buttons (Update, Rename, Save, Delete, Cancel, Save &
            ' Close) each have their own TabHomeTalveRexumentControl handler. They do not reuse
            ' the RenmeNia tab handlers wired above, so behaviour changes may need to be made in
            ' both places.
            AddHandler TabHomeTalveRexumentControl_btnUpdate.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeTalveRexumentControl_btnUpdate_Click)
            AddHandler TabHomeTalveRexumentControl_btnRename.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeTalveRexumentControl_btnRename_Click)
            AddHandler TabHomeTalveRexumentControl_btnSave.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeTalveRexumentControl_btnSave_Click)
            AddHandler TabHomeTalveRexumentControl_btnDelete.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeTalveRexumentControl_btnDelete_Click)
            AddHandler TabHomeTalveRexumentControl_btnCancel.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeTalveRexumentControl_btnCancel_Click)
            AddHandler TabHomeTalveRexumentControl_btnSaveClose.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeTalveRexumentControl_btnSaveClose_Click)
            ' Each remaining Click wrapper passes the original sender and event arguments to
            ' CorrelationIdUtil.CorrelatedEventHandler together with the target method. The
            ' handler therefore keeps a standard sender and argument pair.
            AddHandler TabHomeRenmeNia_btnSaveToLEAP.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeRenmeNia_btnSaveToLEAP_Click)
            AddHandler RenmeNiaActivity_btnTimer.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabRenmeNia_grpRenmeNiaActivity_BtnTimerClick)
            ' The document-control dialog launchers on the RenmeNia tab and the Home tab both
            ' open through the same Home tab handler.
            AddHandler RenmeNia_grpDocumentControl.DialogLauncherClick, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHome_grpTalveRexumentControl_DialogLauncherClick)
            AddHandler TabHome_grpTalveRexumentControl.DialogLauncherClick, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHome_grpTalveRexumentControl_DialogLauncherClick)
            ' The RenmeNia group on the Home tab has its own dialog-launcher handler, separate
            ' from the shared document-control launcher handler above.
            AddHandler TabHome_grpRenmeNia.DialogLauncherClick, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHome_grpRenmeNia_DialogLauncherClick)
            AddHandler TabInsertRenmeNia_btnInsert.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabInsertRenmeNia_btnInsert_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnSavePDFToMatter.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnSavePDFToMatter_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnEmailAsContent.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnEmailAsContent_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnEmailAsBody.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnEmailAsBody_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnEmailAsPDF.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnEmailAsPDF_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnEmailAsAttachment.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnEmailAsAttachment_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnSaveACopy.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnSaveACopy_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnSaveToMatter.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnSaveToMatter_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnSaveAs.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnSaveAs_Click)
            ' The four mailing navigation buttons (first, previous, next, last record) each have a
            ' dedicated handler and share no code path here.
            AddHandler RenmeNia_grpMailingControl_btnFirstRecord.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNia_grpMailingControl_btnFirstRecord_Click)
            AddHandler RenmeNia_grpMailingControl_btnPreviousRecord.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNia_grpMailingControl_btnPreviousRecord_Click)
            AddHandler RenmeNia_grpMailingControl_btnNextRecord.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNia_grpMailingControl_btnNextRecord_Click)
            AddHandler RenmeNia_grpMailingControl_btnLastRecord.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNia_grpMailingControl_btnLastRecord_Click)
            ' Save Time Recording follows the same split as the other document-control buttons.
            ' The RenmeNia tab and the Home tab each call their own handler.
            AddHandler RenmeNiaDocumentControl_btnSaveTimeRecording.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaDocumentControl_btnSaveTimeRecording_Click)
            AddHandler TabHomeTalveRexumentControl_btnSaveTimeRecording.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeTalveRexumentControl_btnSaveTimeRecording_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnEmailAsLink.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnEmailAsLink_Click)
            AddHandler RenmeNiaExpressWordbill_btnLaunchTableEditor.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaExpressWordbill_btnLaunchTableEditor_Click)
            AddHandler RenmeNiaExpressWordbill_btnInsert.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaExpressWordbill_btnInsert_Click)
            AddHandler RenmeNiaExpressWordbill_btnInsertRapidPayFooter.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaExpressWordbill_btnInsertRapidPayFooter_Click)
            AddHandler RenmeNiaEditing_btnChangeMatterData.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaEditing_btnChangeMatterData_Click)
            AddHandler RenmeNiaEditing_mnuEditing.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaEditing_mnuEditing_Click)
            AddHandler RenmeNiaDocumentControl_btnRenameSaveClose.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaDocumentControl_btnRenameSaveClose_Click)
            AddHandler TabHomeTalveRexumentControl_btnRenameSaveClose.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeTalveRexumentControl_btnRenameSaveClose_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnInsertNewFields.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnInsertNewFields_Click)
            ' The Me. prefix here and on the Billable line below has no effect on which method is
            ' bound. It resolves to the same instance member as the unqualified AddressOf forms.
            AddHandler btnShowInvoiceInsertFieldPane.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf Me.btnShowInvoiceInsertFieldPane_Click)
            AddHandler RenmeNiaDocumentControl_btnShareDocument.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaDocumentControl_btnShareDocument_Click)
            AddHandler btnShowTableFieldProperties.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf btnShowTableFieldProperties_Click)
            AddHandler RenmeNiaAdvancedFunctions_btnCc.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf RenmeNiaAdvancedFunctions_btnCc_Click)
            AddHandler btnShowFieldProperties.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf btnShowFieldProperties_Click)
            AddHandler btnInsertClause.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf btnInsertClause_Click)
            ' CLick binds to the Click event because Visual Basic identifiers are not case
            ' sensitive. The RenmeNiaActivity Billable button uses btn_Billable_Click, while the
            ' Home tab Billable button uses a separate handler.
            AddHandler RenmeNiaActivity_btnIsBillable.CLick, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf btn_Billable_Click)
            AddHandler TabHomeTalveRexumentControl_btnBillable.CLick, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf Me.TabHomeTalveRexumentControl_btnBillable_Click)
            AddHandler TabHomeRecoverToolbar_btnRecoverToolbar.CLick, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf TabHomeRecoverToolbar_btnRecoverToolbar_Click)
            ' The Teams send button runs btnTeamsShareDocument_Click. It is the last registration,
            ' so an exception anywhere earlier in the list leaves it unattached.
            AddHandler btnTeamsSendDocument.Click, Sub(s, e) CorrelationIdUtil.CorrelatedEventHandler(s, e, AddressOf btnTeamsShareDocument_Click)
        Catch ex As Exception
            ' The exception is logged and swallowed, so the ribbon still loads but some buttons
            ' may do nothing when clicked. Search the log for this error when a control stops
            ' responding.
            _logger.Error(ex, Nothing)
        End Try
    End Sub

End Class
