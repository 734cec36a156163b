' Ribbon callbacks for email compose windows, plus property viewers for emails, appointments and
' tasks. Most callbacks follow the same order: report the control Id inside a Try that only logs
' failures, run an OutlookEmail action on control.Context.CurrentItem, then call ConfigureRibbon.
' Both assign callbacks here call CallAssignToMatterWindow(control) without the True argument that
' the read and preview callbacks pass. They also forward output.DocumentName whatever IsRenamed
' says. The plain property viewers skip both reporting and ConfigureRibbon.
Imports System.Windows
Imports ElriZa.Robin
Imports BrilaTro.DateTimeSettings
Imports BrilaTro.ExtensionPublic
Imports BrilaTro.Forms.PickMatterFromListFormPublic
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.OfficeApplications.Outlook.Appointments
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports NLog

Partial Public Class RenmeNiaRibbon

    Public Sub TabNewMailMessageGrpRenmeNia_btnAssignToMatter_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Dim output As ElriZa.Robin.AssignToMatter.AssignToMatterOutput
        ' Called without the second argument that the read and preview callbacks pass as True.
        output = CallAssignToMatterWindow(control)

        If Not output Is Nothing Then
            If Not String.IsNullOrWhiteSpace(output.MatterId) Then
                ' The sixth and seventh arguments are Nothing here, where the read-window
                ' callbacks pass a flag and output.IsBillable. The document name goes through
                ' unconditionally.
                OutlookEmail.AssignToMatter(control.Context.CurrentItem, EmailEvents.LaunchInspectorEmailAssignment, New Guid(output.MatterId), output.MatterFileNumber, output.FolderId, Nothing, Nothing, output.DocumentName)
            End If
        End If

        ConfigureRibbon()
    End Sub

    Public Sub TabNewMailMessageGrpRenmeNia_btnGotoMatter_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        OutlookEmail.GotoMatter(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' The body is identical to TabNewMailMessageGrpRenmeNia_btnRemoveFromMatter_Click below; only
    ''' the method name differs.
    ''' </summary>
    Public Sub NewMailMessage_btnRemoveLEAPMatterDetails_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        OutlookEmail.EmailRemoveMatterDetails(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    Public Sub NewMailMessage_btnAssignToMatterByFilenumber_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Dim output As ElriZa.Robin.AssignToMatter.AssignToMatterOutput
        output = CallAssignToMatterWindow(control)
        If Not output Is Nothing Then
            If Not String.IsNullOrWhiteSpace(output.MatterId) Then
                ' Passes False as the sixth argument and Nothing in the position where read
                ' windows pass output.IsBillable.
                OutlookEmail.AssignToMatter(control.Context.CurrentItem, EmailEvents.LaunchInspectorEmailAssignment, New Guid(output.MatterId), output.MatterFileNumber, output.FolderId, False, Nothing, output.DocumentName)
            End If
        End If

        ConfigureRibbon()
    End Sub

    Public Sub AddLEAPTimeEntry(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        ' Fully qualified call to the same OutlookEmail.AddNewTimeEntry that the read windows use.
        ' No ConfigureRibbon call follows it.
        BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.AddNewTimeEntry(control.Context.CurrentItem)
    End Sub
    Public Sub TabNewMailMessageGrpRenmeNia_btnRemoveFromMatter_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        OutlookEmail.EmailRemoveMatterDetails(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    Public Sub ShowEmailProperties(ByVal control As Microsoft.Office.Core.IRibbonControl)
        OutlookEmail.ShowEmailProperties(control.Context.CurrentItem)
    End Sub

    Public Sub ShowEmailAdvancedProperties(ByVal control As Microsoft.Office.Core.IRibbonControl)
        ' With PublicDebug.InDebugMode set and Ctrl held at click time, the plain property view
        ' opens instead. The method then returns before the event report and before
        ' ConfigureRibbon.
        If BrilaTro.[Public].Debug.PublicDebug.InDebugMode AndAlso My.Computer.Keyboard.CtrlKeyDown Then
            OutlookEmail.ShowEmailProperties(control.Context.CurrentItem)
            Return
        End If

        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Email, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        ' On the normal path, the advanced activity properties open through InterfaceToUI and
        ' ConfigureRibbon runs afterwards.
        InterfaceToUI.LaunchAdvanceActivityProperties(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' Calls the same OutlookAppointment.ShowAppointmentProperties as the calendar file's
    ''' ShowAppointmentProperties.
    ''' </summary>
    Public Sub ShowCalendarItemProperties(ByVal control As Microsoft.Office.Core.IRibbonControl)
        OutlookAppointment.ShowAppointmentProperties(control.Context.CurrentItem)
    End Sub

    Public Sub ShowTaskProperties(ByVal control As Microsoft.Office.Core.IRibbonControl)
        BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.ShowTaskProperties(control.Context.CurrentItem)
    End Sub

End Class
