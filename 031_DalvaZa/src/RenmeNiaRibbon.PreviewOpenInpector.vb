' Ribbon callbacks for the reading pane, mirroring the opened-email callbacks. Each callback
' reports the control Id with the email type inside a Try that only logs failures, then runs an
' OutlookEmail action on control.Context.CurrentItem. Every callback except the time-entry one
' ends with ConfigureRibbon. Both assign callbacks open CallAssignToMatterWindow(control, True)
' and pass EmailEvents.LaunchInspectorEmailAssignment, the same event value the inspector windows
' use.
Imports System.Windows
Imports ElriZa.Robin
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports NLog

Partial Public Class RenmeNiaRibbon

    Public Sub PreviewGrpRenmeNia_btnRemoveFromMatter_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        OutlookEmail.EmailRemoveMatterDetails(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    Public Sub PreviewGrpRenmeNia_btnGoto_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        OutlookEmail.GotoMatter(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    Public Sub PreviewGrpRenmeNia_btnAssignToMatter_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Dim output As ElriZa.Robin.AssignToMatter.AssignToMatterOutput

        output = CallAssignToMatterWindow(control, True)

        ' Nothing or a blank MatterId means no assignment. A non-blank value that is not GUID text
        ' makes New Guid throw.
        If Not output Is Nothing Then
            If Not String.IsNullOrWhiteSpace(output.MatterId) Then
                ' The sixth argument is True here and False in the by-file-number callback. The
                ' document name is forwarded only when IsRenamed is set, otherwise an empty string
                ' is passed.
                OutlookEmail.AssignToMatter(control.Context.CurrentItem, EmailEvents.LaunchInspectorEmailAssignment, New Guid(output.MatterId), output.MatterFileNumber, output.FolderId, True, output.IsBillable, If(output.IsRenamed, output.DocumentName, ""))
            End If
        End If
        ConfigureRibbon()

    End Sub

    Public Sub PreviewGrpRenmeNia_btnAssignToMatterByFilenumber_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Dim output As ElriZa.Robin.AssignToMatter.AssignToMatterOutput

        output = CallAssignToMatterWindow(control, True)

        If Not output Is Nothing Then
            If Not String.IsNullOrWhiteSpace(output.MatterId) Then
                ' Identical to the plain assign path apart from the False sixth argument.
                OutlookEmail.AssignToMatter(control.Context.CurrentItem, EmailEvents.LaunchInspectorEmailAssignment, New Guid(output.MatterId), output.MatterFileNumber, output.FolderId, False, output.IsBillable, If(output.IsRenamed, output.DocumentName, ""))
            End If
        End If
        ConfigureRibbon()
    End Sub

    Public Sub PreviewGrpRenmeNia_btnAddNewTimeEntry_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        ' No ConfigureRibbon call follows the time entry.
        OutlookEmail.AddNewTimeEntry(control.Context.CurrentItem)
    End Sub


End Class
