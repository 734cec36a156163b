Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Content.DependencyRegistrationExtensions
Imports ElriZa.Content.Interop.DependencyRegistrationExtensions
Imports ElriZa.LeapEventsService.DependencyRegistrationExtensions
Imports ElriZa.Robin.DependencyRegistration
Imports ElriZa.Services.Contracts.DependencyRegistration
Imports BrilaTro.Branding
Imports BrilaTro.Images

Partial Public Class RenmeNiaRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    ''' <summary>
    ''' Assigns ribbon images in two independent Try blocks, one for the brand and one for the
    ''' shared image library, so a failure in the first block does not stop the second. Within each
    ''' block, an exception skips every assignment after the failing line, and those buttons keep
    ''' whatever image they already had.
    ''' </summary>
    Private Sub AssignIcons()
        Dim branding As IBrand = Nothing
        Try
            ' If GetBrand returns Nothing, the next line raises NullReferenceException, and none
            ' of the four brand-based images is set.
            branding = BrilaTro.Public.PublicInformation.GetBrand
            TabHomeRenmeNia_btnSaveToLEAP.Image = branding.SaveToMatterImageLarge
            ' The brand's application icon is converted from its icon handle into a Bitmap so it
            ' can be used as the button's Image.
            RenmeNiaEditing_btnChangeMatterData.Image = System.Drawing.Bitmap.FromHicon(branding.ApplicationIcon.Handle)
            TabHomeTalveRexumentControl_btnBringToFront.Image = branding.BringToFrontImage
            RenmeNiaAdvancedFunctions_btnBringToFront.Image = branding.BringToFrontImage
        Catch ex As NullReferenceException
            ' A null reference, such as a missing brand, is logged only at Debug level. Any other
            ' failure in this block goes to the Error handler below.
            _logger.Debug(ex)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        ' The statement order in this block matters. Several later lines copy the Image of buttons
        ' set earlier in this same block, so those source assignments must stay above the lines
        ' that read them.
        Try
            'Insert Group
            btnInsertClause.Image = PublicImages.Image_InsertClause
            RenmeNiaAdvancedFunctions_btnApplyContainer.Image = PublicImages.Image_ApplyContainer
            RenmeNiaAdvancedFunctions_btnConvertFieldsToText.Image = PublicImages.Image_ConvertFieldToText_Small
            RenmeNiaDocumentControl_btnDelete.Image = PublicImages.Image_Delete
            RenmeNiaAdvancedFunctions_mnuEmail.Image = PublicImages.Image_Email
            RenmeNiaAdvancedFunctions_btnEmailAsAttachment.Image = PublicImages.Image_Attach
            RenmeNiaAdvancedFunctions_btnEmailAsPDF.Image = PublicImages.Image_PDF
            RenmeNiaAdvancedFunctions_btnEmailAsContent.Image = PublicImages.Image_SendAs_Content
            RenmeNiaAdvancedFunctions_btnEmailAsBody.Image = PublicImages.Image_SendAs_Body
            RenmeNiaAdvancedFunctions_btnEmailAsLink.Image = PublicImages.Image_Link
            RenmeNiaAdvancedFunctions_btnEncText.Image = PublicImages.Image_Enc
            RenmeNiaAdvancedFunctions_btnReplaceReferences.Image = PublicImages.Image_ReplaceReferencesSmall ' btnReplaceReferences
            RenmeNiaAdvancedFunctions_btnInsertNewFields.Image = PublicImages.Image_InsertMergeFields_Small
            RenmeNiaAdvancedFunctions_btnInsert.Image = PublicImages.Image_InsertLegacyFields
            RenmeNiaAdvancedFunctions_btnFeedback.Image = PublicImages.Image_Feedback
            RenmeNiaAdvancedFunctions_btnFormatFields.Image = PublicImages.Image_FormatField
            RenmeNiaAdvancedFunctions_btnMultiplePrint.Image = PublicImages.Image_Print
            RenmeNiaAdvancedFunctions_btnRunFillins.Image = PublicImages.Image_RunFillins
            RenmeNiaAdvancedFunctions_btnRename.Image = PublicImages.Image_Rename
            RenmeNiaAdvancedFunctions_btnCc.Image = PublicImages.Image_CC
            btnFormatFields.Image = PublicImages.Image_FormatField
            btnShowFieldProperties.Image = PublicImages.Image_FieldProperties
            btnShowTableFieldProperties.Image = PublicImages.Image_TableFieldProperties
            ' The Activity billable toggle and the TabHome billable toggle below both start with
            ' the "on" toggle image. This method does not read any billable state to choose it.
            RenmeNiaActivity_btnIsBillable.Image = PublicImages.Image_Toggle_On
            'Save Group
            TabHomeTalveRexumentControl_btnBillable.Image = PublicImages.Image_Toggle_On
            RenmeNiaDocumentControl_btnShareDocument.Image = PublicImages.Image_ObvoLioShareScreen
            RenmeNiaDocumentControl_btnSave.Image = PublicImages.Image_Save
            RenmeNiaAdvancedFunctions_btnSaveAs.Image = PublicImages.Image_SaveDisk
            RenmeNiaDocumentControl_btnSaveTimeRecording.Image = PublicImages.Image_NewTimeEntry
            RenmeNiaExpressWordbill_btnInsert.Image = PublicImages.Image_TableAdd
            RenmeNiaExpressWordbill_btnLaunchTableEditor.Image = PublicImages.Image_TableEdit
            RenmeNiaExpressWordbill_btnInsertRapidPayFooter.Image = PublicImages.Image_RapidPay

            RenmeNiaAdvancedFunctions_btnSaveACopy.Image = PublicImages.Image_SaveCopy
            RenmeNiaAdvancedFunctions_btnSaveToMatter.Image = PublicImages.Image_SaveNew
            RenmeNiaAdvancedFunctions_mnuSaveAs.Image = PublicImages.Image_SaveAs_Small
            RenmeNiaDocumentControl_btnSaveClose.Image = PublicImages.Image_SaveClose
            RenmeNiaAdvancedFunctions_btnSpecialPaste.Image = PublicImages.Image_Paste
            RenmeNiaAdvancedFunctions_btnLeapSpellChecker.Image = PublicImages.Image_Spell
            RenmeNiaDocumentControl_btnRenameSaveClose.Image = PublicImages.Image_RenameSaveClose
            RenmeNiaAdvancedFunctions_btnSavePDFToMatter.Image = PublicImages.Image_PDF
            RenmeNiaAdvancedFunctions_btnToggleFields.Image = PublicImages.Image_ToggleFields_Small
            RenmeNiaAdvancedFunctions_btnCheckFields.Image = PublicImages.Image_CheckFields

            'Document Control
            RenmeNiaDocumentControl_btnUpdate.Image = PublicImages.Image_Update
            'TabHome
            TabHomeTalveRexumentControl_btnSaveClose.Image = RenmeNiaDocumentControl_btnSaveClose.Image
            TabHomeTalveRexumentControl_btnSave.Image = RenmeNiaDocumentControl_btnSave.Image
            ' The TabHome Delete and Update buttons take the small image variants rather than
            ' copying from the document-control buttons.
            TabHomeTalveRexumentControl_btnDelete.Image = PublicImages.Image_Delete_Small
            TabHomeTalveRexumentControl_btnRename.Image = RenmeNiaAdvancedFunctions_btnRename.Image
            TabHomeTalveRexumentControl_btnRenameSaveClose.Image = RenmeNiaDocumentControl_btnRenameSaveClose.Image
            TabHomeTalveRexumentControl_btnUpdate.Image = PublicImages.Image_Update_Small
            TabHomeTalveRexumentControl_btnCancel.Image = PublicImages.Image_Cancel
            RenmeNiaDocumentControl_btnCancel.Image = PublicImages.Image_Cancel
            TabHomeTalveRexumentControl_btnSaveTimeRecording.Image = RenmeNiaDocumentControl_btnSaveTimeRecording.Image
            RenmeNiaEditing_mnuEditing.Image = PublicImages.Image_Edit
            RenmeNiaAdvancedFunctions_btnShadeContentControls.Image = PublicImages.Image_ToggleFieldShading

            'Insert Group
            TabInsertRenmeNia_btnInsert.Image = RenmeNiaAdvancedFunctions_btnInsert.Image
            btnShowInvoiceInsertFieldPane.Image = RenmeNiaAdvancedFunctions_btnInsert.Image

            'Home tab
            TabHomeRecoverToolbar_btnRecoverToolbar.Image = PublicImages.Image_ReloadToolbar
            btnTeamsSendDocument.Image = PublicImages.Image_TeamsShareDocument
            'Activity tab
            RenmeNiaActivity_btnTimer.Image = If(ThisAddIn.TimerIsRunning, PublicImages.Image_Start_Timer, PublicImages.Image_Stop_Timer)
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the Save-to-matter button text and gives the tab and three groups the application name.
    ''' It then writes the resulting labels to the log.
    ''' </summary>
    Private Sub AssignLabels()
        Try
            ' If reading the default button text throws, the four name labels below are not
            ' assigned either, because they share this Try block.
            TabHomeRenmeNia_btnSaveToLEAP.Label = BrilaTro.Public.PublicInformation.DefaultSaveToMatterButtonText

            TabRenmeNia.Label = BrilaTro.Public.PublicInformation.ApplicationName
            TabHome_grpTalveRexumentControl.Label = BrilaTro.Public.PublicInformation.ApplicationName
            TabHome_grpRenmeNia.Label = BrilaTro.Public.PublicInformation.ApplicationName
            TabInsert_grpRenmeNia.Label = BrilaTro.Public.PublicInformation.ApplicationName
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        ' This runs after the Try block whether or not it succeeded. The Debug entry therefore
        ' records the labels actually in place, including any left unchanged by a failed
        ' assignment. Each ForContext call attaches one label under its control's name.
        _logger.AddMethodName("AssignLabels") _
            .ForContext("TabHome_grpTalveRexumentControl", TabHome_grpTalveRexumentControl.Label) _
            .ForContext("TabHome_grpRenmeNia", TabHome_grpRenmeNia.Label) _
            .ForContext("TabInsert_grpRenmeNia", TabInsert_grpRenmeNia.Label) _
            .ForContext("TabRenmeNia", TabRenmeNia.Label) _
            .Debug("Finished")
    End Sub

End Class
