' A dialog that lists subscriber email addresses and, unless told to hide them, attendee addresses
' in a separate list view. The constructor only stores the lists. The Load handler sets the header
' icons and then fills the views. LoadEmails turns each address into a row object. Cancel closes
' the dialog with a Cancel result.
Imports ElriZa.Services.SuperDiary

Public Class fViewAssigneeSubscribers
    Private _attendees As List(Of EmailAddress)
    Private _subscribers As List(Of EmailAddress)
    Private _hideAttendees As Boolean = False

    Public Sub New(Attendees As List(Of EmailAddress), Subscribers As List(Of EmailAddress), Optional hideAttendees As Boolean = False)
        InitializeComponent()
        _attendees = Attendees
        _subscribers = Subscribers
        _hideAttendees = hideAttendees
    End Sub

    Private Sub PopulateListView(Attendees As List(Of EmailAddress), Subscribers As List(Of EmailAddress))

        Dim ltRowSubscribers = LoadEmails(Subscribers)

        liSubscribers.AddObjects(ltRowSubscribers)

        ' When attendees are hidden, their list is never filled.
        If _hideAttendees = False Then
            Dim ltRowAttendees = LoadEmails(Attendees)
            liAttendees.AddObjects(ltRowAttendees)
        Else
            pnlAttendee.Visible = False
            ' This fixed height lets the subscriber list take over the space left by the hidden
            ' attendee panel.
            liSubscribers.Height = 523
        End If
    End Sub

    Private Sub fViewAssigneeSubscribers_Load(sender As Object, e As EventArgs) Handles Me.Load
        pbHeader.Image = My.Resources.MatterContacts_32
        pbHeader2.Image = My.Resources.MatterContacts_32
        PopulateListView(_attendees, _subscribers)
    End Sub


    Private Function LoadEmails(addresses As List(Of EmailAddress)) As List(Of RecipientsRowData)
        Dim ltRows As New List(Of RecipientsRowData)()
        ' A list of Nothing gives an empty row list, so the view gets no rows and the loop never
        ' runs on a null list.
        If addresses Is Nothing Then
            Return ltRows
        End If
        For Each address In addresses

            Dim lrData As New RecipientsRowData()
            lrData.Address = address.Address
            lrData.Text = address.Name
            ' The row keeps the original EmailAddress in Tag.
            lrData.Tag = address
            ltRows.Add(lrData)
        Next

        Return ltRows
    End Function

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        ' Setting DialogResult on a form shown with ShowDialog closes it.
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
