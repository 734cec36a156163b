' Shows a checklist of staff members read from a staff XML file and hands the checked ones back
' through SelectedEmails. On load the form restores its saved layout, fills the list, then ticks
' rows matching a list passed to the constructor; ticking must come after filling. OK replaces
' SelectedEmails with the checked rows, Cancel leaves it untouched, and closing saves the form's
' size.
Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.SuperDiary
Imports ElriZa.Services.Utils

Public Class fSelectSubscribers

    Private Property SettingsXML As XElement
    Public Property SelectedEmails As New List(Of EmailAddress)
    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of fSelectSubscribers)()

    ''' <summary>
    ''' A Nothing argument keeps the empty default list, so SelectedEmails is never Nothing;
    ''' otherwise the caller's own list object is held until OK assigns a new one.
    ''' </summary>
    Public Sub New(ByVal emailsSelected As List(Of EmailAddress))
        MyBase.New()

        If emailsSelected IsNot Nothing Then
            Me.SelectedEmails = emailsSelected
        End If


        InitializeComponent()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub fSelectSubscribers_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        LoadFormSettings()

        PopulateListView()

        CheckSelectedEmails()

    End Sub

    Private Sub PopulateListView()
        Dim users = LoadStaff()

        Dim rows As New List(Of RecipientsRowData)
        For Each staffMember In users
            Dim row As New RecipientsRowData()
            row.Address = staffMember.Address
            row.Text = staffMember.Name
            ' The EmailAddress rides in Tag so that CheckSelectedEmails and cmdOK_Click can
            ' recover it from each row.
            row.Tag = staffMember

            rows.Add(row)
        Next
        liChkStaff.AddObjects(rows)

    End Sub

    Private Sub LoadFormSettings()

        Me.pbHeader.Image = My.Resources.MatterContacts_32
        'Get saved setting for this form
        SettingsXML = My.AutomationSettings.GetFormSettings(Name)
        ' Without saved settings the matching Forms entry from the built-in defaults is used; if
        ' that is missing too, SettingsXML stays Nothing and FormClosed creates a fresh element.
        If IsNothing(SettingsXML) Then
            SettingsXML = (From oRecord In XElement.Parse(My.Resources.DefaultAutomationSettings).Elements("Forms").Elements
                           Where oRecord.@Name = Name).FirstOrDefault
        End If

        'Setup the form based on default AND SAVED values
        Dim frm As Form = Me
        Tools.Toolbox.PrepareForm(frm, SettingsXML)


    End Sub

    Private Function LoadStaff() As List(Of EmailAddress)
        Dim staffxml As XElement

        Dim xeStaff As IEnumerable(Of XElement)
        Dim myString As New List(Of String)

        Dim users As New List(Of EmailAddress)


        Try
            ' If the file fails to load, the empty list is returned and the checklist shows no
            ' rows.
            If Tools.XML.XML.LoadXMLFile(staffxml, My.FilePaths.FilePaths.StaffListXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then
                Return users
            End If

            ' A missing DeleteCode child gives Nothing, which differs from "1", so such entries
            ' are kept.
            xeStaff = staffxml.Elements.Where(Function(x) x.Elements("DeleteCode").Value <> "1").ToList

            For Each staffMember As XElement In xeStaff
                Dim user As New EmailAddress

                ' Address holds the staff member's initials, not a full mail address.
                user.Address = staffMember.Elements("Initials").Value
                user.Name = staffMember.Elements("Name").Value
                user.StaffId = staffMember.Elements("StaffId").Value

                users.Add(user)

            Next


        Catch ex As Exception
            ' Users read before the exception are still returned after the error is logged and
            ' shown.
            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return users
    End Function

    Private Sub CheckSelectedEmails()
        If Me.SelectedEmails.Count > 0 Then

            For Each ListItem As BrightIdeasSoftware.OLVListItem In liChkStaff.Items

                Dim email = CType(CType(ListItem.RowObject, RecipientsRowData).Tag, EmailAddress)
                ' Matching uses StaffId only, so a preselected entry with no matching row is
                ' dropped once OK is pressed.
                If SelectedEmails.Where(Function(n) n.StaffId = email.StaffId).FirstOrDefault IsNot Nothing Then
                    ListItem.Checked = True
                End If

            Next

        End If

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        SelectedEmails = New List(Of EmailAddress)

        For Each ListItem As BrightIdeasSoftware.OLVListItem In liChkStaff.Items
            If ListItem.Checked = True Then
                Dim row = CType(ListItem.RowObject, RecipientsRowData)
                Me.SelectedEmails.Add(CType(row.Tag, EmailAddress))
            End If
        Next

        DialogResult = DialogResult.OK
    End Sub

    Private Sub fSelectSubscribers_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        If IsNothing(SettingsXML) Then
            SettingsXML = New XElement("fSelectSubscribers", "")
        End If

        With SettingsXML
            .SetElementValue("Height", Me.Height.ToString)
            .SetElementValue("Width", Me.Width.ToString)
        End With

        My.AutomationSettings.SetFormSettings(SettingsXML)

    End Sub
End Class
