Imports BrilaTro
Imports BrilaTro.OfficeApplications.Excel
Imports ElriZa.Robin.Facade

''' <summary>
''' The ribbon's dialogs for Excel: the options, replace references and the activity properties of the active
''' LEAP workbook; each applies what its dialog returns.
''' </summary>
Friend NotInheritable Class InterfaceToUI

    Public Shared Sub LaunchSettings()
        ' Holding Ctrl shows the automation info instead of the settings dialog.
        If My.Computer.Keyboard.CtrlKeyDown Then
            BrilaTro.Tools.Toolbox.ShowAutomationInfo()
            Exit Sub
        End If
        If Excel.ActionInProgress <> ExcelAutomationAction.None Then Exit Sub

        Dim settingsInput = BrilaTro.My.AutomationSettings.GetAutomationInfo()
        settingsInput.SourceApplication = "Excel"
        Dim settingsOutput = New UIApplicationFacadeService().ShowSettingsDialog(settingsInput)
        If settingsOutput IsNot Nothing Then
            BrilaTro.My.ExcelSettings.ScreenUpdating = settingsOutput.ScreenUpdatingExcel
            BrilaTro.My.ExcelSettings.PromptForReasonOnDocumentSave = settingsOutput.PromptForReasonOnDocumentSaveExcel
        End If
    End Sub

    Public Shared Sub LaunchReplaceReferences()
        Dim oWorkbook As LEAPWorkbook = Nothing
        If ExcelMiscellaneous.GetExcelWorkbookFromCollection(Guid.Empty, oWorkbook) <> LEAPFunctionResult.Success Then Exit Sub

        Dim input As New ElriZa.Robin.ReplaceReferences.ReplaceReferencesInput()
        input.MatterId = oWorkbook.MatterGUID.ToString()
        PreprocessInput(input)
        Dim output = New UIApplicationFacadeService().ShowReplaceReferencesDialog(input)
        If output IsNot Nothing Then oWorkbook.ReplaceReferences(output.ReplacementXml)
    End Sub

    ''' <summary>The staff member and time the workbook's time entry is recorded with (kept on the workbook).</summary>
    Public Shared Sub LaunchAdvanceActivityProperties()
        Dim oWorkbook As LEAPWorkbook = Nothing
        If ExcelMiscellaneous.GetExcelWorkbookFromCollection(Guid.Empty, oWorkbook) <> LEAPFunctionResult.Success Then Exit Sub

        Dim inputs As New ElriZa.Robin.ActivityProperties.ActivityPropertiesInput
        inputs.AccessToken = BrilaTro.Modules.Auth.LeapAuth.GetAuthToken
        If oWorkbook.AdvancedActivityProperties Is Nothing Then
            inputs.TimeRecordingStaffId = BrilaTro.My.Staff.Staff.StaffGUID.ToString
            inputs.TimeElapsed = oWorkbook.TimeEntry.Elapsed
        Else
            inputs.TimeRecordingStaffId = oWorkbook.AdvancedActivityProperties.TimeRecordingStaffId
            inputs.TimeElapsed = oWorkbook.AdvancedActivityProperties.TimeElapsed
        End If
        PreprocessInput(inputs)
        Dim output = New UIApplicationFacadeService().ShowActivityPropertiesDialog(inputs)
        If output Is Nothing Then Exit Sub
        oWorkbook.AdvancedActivityProperties = New AutoTimeOverrides With {.TimeRecordingStaffId = output.TimeRecordingStaffId, .TimeElapsed = output.TimeElapsed}
    End Sub

    Private Shared Sub PreprocessInput(input As ElriZa.Robin.PrismCommon.WindowInputBase)
        input.WindowIcon = BrilaTro.My.AutomationSettings.ApplicationIcon
        input.WindowTitle = BrilaTro.My.AutomationSettings.ApplicationName
    End Sub

End Class
