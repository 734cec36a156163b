' Ribbon callbacks for an opened received email. Each callback reports the control Id with the
' email type, logging and swallowing any failure, then runs an OutlookEmail action on
' control.Context.CurrentItem. All except the time-entry callback then call ConfigureRibbon. The
' two assign callbacks share one flow: CallAssignToMatterWindow(control, True), then
' AssignToMatter only when the dialog returns a non-blank MatterId. They differ only in the sixth
' argument.
Imports ElriZa.Robin
Imports BrilaTro.DateTimeSettings
Imports BrilaTro.Forms.PickMatterFromListFormPublic
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports NLog

Partial Public Class RenmeNiaRibbon

    Public Sub TabReadMessageGrpRenmeNia_btnRemoveFromMatter_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        OutlookEmail.EmailRemoveMatterDetails(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    Public Sub TabReadMessageGrpRenmeNia_btnGoto_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        OutlookEmail.GotoMatter(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    Public Sub TabReadMessageGrpRenmeNia_btnAssignToMatter_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Dim output As ElriZa.Robin.AssignToMatter.AssignToMatterOutput

        output = CallAssignToMatterWindow(control, True)

        ' A cancelled or empty dialog skips assignment. Only blank values are screened here, so a
        ' non-blank MatterId that is not GUID text makes New Guid throw.
        If Not output Is Nothing Then
            If Not String.IsNullOrWhiteSpace(output.MatterId) Then
                ' Passes True as the sixth argument; the by-file-number callback passes False. The
                ' document name is sent only when the dialog reports IsRenamed, otherwise an empty
                ' string is passed.
                OutlookEmail.AssignToMatter(control.Context.CurrentItem, EmailEvents.LaunchInspectorEmailAssignment, New Guid(output.MatterId), output.MatterFileNumber, output.FolderId, True, output.IsBillable, If(output.IsRenamed, output.DocumentName, ""))
            End If
        End If
        ConfigureRibbon()
    End Sub

    Public Sub TabReadMessageGrpRenmeNia_btnAssignAdvancedFields_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        ' Delegates with this same control, so the event report and the debug shortcut in
        ' ShowEmailAdvancedProperties both act with this button's Id.
        ShowEmailAdvancedProperties(control)
    End Sub

    Public Sub TabReadMessageGrpRenmeNia_btnAssignToMatterByFilenumber_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Dim output As ElriZa.Robin.AssignToMatter.AssignToMatterOutput

        output = CallAssignToMatterWindow(control, True)

        If Not output Is Nothing Then
            If Not String.IsNullOrWhiteSpace(output.MatterId) Then
                ' Same call as the plain assign callback, except that the sixth argument is False.
                OutlookEmail.AssignToMatter(control.Context.CurrentItem, EmailEvents.LaunchInspectorEmailAssignment, New Guid(output.MatterId), output.MatterFileNumber, output.FolderId, False, output.IsBillable, If(output.IsRenamed, output.DocumentName, ""))
            End If
        End If
        ConfigureRibbon()
    End Sub

    Public Sub TabReadMessageGrpRenmeNia_btnAddNewTimeEntry_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        ' Ends without ConfigureRibbon, unlike the matter callbacks in this window.
        OutlookEmail.AddNewTimeEntry(control.Context.CurrentItem)
    End Sub


End Class
