' Ribbon callbacks for appointment windows. Each callback takes the clicked IRibbonControl, reads
' the item through control.Context.CurrentItem, hands it to an OutlookAppointment routine and then
' calls ConfigureRibbon. Most callbacks first report the control Id with the appointment type
' inside a Try that only logs failures, so a reporting error never blocks the action. The assign
' and remove callbacks add a gate: for items that IsSuperdiaryItem recognises, the action runs
' only when IsDefaultMailboxAndLinkedEmailTheSame(olFolderCalendar) passes; otherwise a message
' box is shown.
Imports System.Windows
Imports BrilaTro
Imports ElriZa.Robin
Imports BrilaTro.Forms.PickMatterFromListFormPublic
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.OfficeApplications.Outlook.Appointments
Imports NLog

Partial Public Class RenmeNiaRibbon

    Public Sub AddTimeEntry(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Appointment, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        OutlookAppointment.AddTimeEntry(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' Unlike the neighbouring callbacks, this one reports no event; the toggle goes straight to
    ''' OutlookAppointment.
    ''' </summary>
    Public Sub AddToggleBillable(ByVal control As Microsoft.Office.Core.IRibbonControl)
        OutlookAppointment.ToggleBillable(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    Public Sub AddVideoConferenceAppointment(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Appointment, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        OutlookAppointment.AddVideoAppointment(control.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    Public Sub TabMeetingGrpRenmeNia_btnAssignToMatter_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Appointment, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Dim isOutputOK As Boolean = True
        ' Kept in a variable because it serves both as part of the gate and as the last argument
        ' to AssignToMatter.
        Dim isSuperDiaryItem As Boolean = BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(control.Context.CurrentItem)

        ' The mailbox check runs only when the item is recognised and IsFirmUsingSuperDiary also
        ' returns true. Any other item keeps isOutputOK True and goes straight to the dialog.
        If isSuperDiaryItem And BrilaTro.SuperDiary.SuperDiary.IsFirmUsingSuperDiary() Then
            isOutputOK = BrilaTro.SuperDiary.SuperDiary.IsDefaultMailboxAndLinkedEmailTheSame(olFolderCalendar)
        End If

        If isOutputOK Then
            Dim output As ElriZa.Robin.AssignToMatter.AssignToMatterOutput
            output = CallAssignToMatterWindow(control, True)

            ' A null output or a blank MatterId leaves the appointment unchanged, and
            ' ConfigureRibbon still runs below.
            If Not output Is Nothing AndAlso Not String.IsNullOrWhiteSpace(output.MatterId) Then
                OutlookAppointment.AssignToMatter(control.Context.CurrentItem, output, isSuperDiaryItem)
            End If
        Else
            MessageBox.Show("Unable to change matter. Please make sure this account is the same as the account linked to LEAP")
        End If

        ConfigureRibbon()
    End Sub

    Public Sub RemoveFromMatter(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            BrilaTro.Extension.SendEventNameToGoogle(control.Id, BrilaTro.OutlookObjectType.Appointment, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Dim superDialyItemChecker As New BrilaTro.SuperDiaryChecker(New BrilaTro.SuperDiaryOutlookItem(control.Context.CurrentItem))
        Dim isOutputOK As Boolean = True

        ' Unlike the assign callback, only the item check gates the mailbox comparison here;
        ' IsFirmUsingSuperDiary is not consulted.
        If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(control.Context.CurrentItem) Then
            isOutputOK = BrilaTro.SuperDiary.SuperDiary.IsDefaultMailboxAndLinkedEmailTheSame(olFolderCalendar)
        End If

        If isOutputOK Then
            OutlookAppointment.RemoveFromMatter(control.Context.CurrentItem)
        Else
            MessageBox.Show("Unable to remove from matter. Please make sure this account is the same as the account linked to LEAP")
        End If

        ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' Opens the appointment's property view with no event report and no ConfigureRibbon call.
    ''' </summary>
    Public Sub ShowAppointmentProperties(ByVal control As Microsoft.Office.Core.IRibbonControl)
        OutlookAppointment.ShowAppointmentProperties(control.Context.CurrentItem)
    End Sub
End Class
