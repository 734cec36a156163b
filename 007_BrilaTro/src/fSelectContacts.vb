' A modal dialog that lets the user pick email addresses, either from firm staff or from the
' contacts of the current item, and append them to the To, Cc or Bcc text boxes. On load it
' restores its layout from saved form settings, builds the list, and relabels the buttons for
' appointment items. Typing in the search box restarts a 500 ms timer, and each tick rebuilds the
' list through the filtering builders. SettingsXML is shared state: load reads it, column clicks
' update its SortBy, and closing writes size, sort direction and columns back. oItem has to be
' assigned before the form loads, because the first population reads matter contacts from it.
Option Explicit On

Imports System.Xml.Linq
Imports ElriZa.Utilities
Imports BrightIdeasSoftware
Imports BrilaTro.Tools.Toolbox
Imports BrilaTro.Tools.XML
Imports BrilaTro.Tools.WindowsAPI
Imports BrilaTro.My.FilePaths

Friend Class fSelectContacts
    ''' <summary>
    ''' Placeholder shown in grey while the search box is empty; every filter compares against it,
    ''' so the placeholder is never used as a search term.
    ''' </summary>
    Private Const SEARCH_TEXT As String = "Search Contacts..."
    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger

    ''' <summary>
    ''' True while the Enter and Leave handlers swap the placeholder text, so TextChanged ignores
    ''' those programmatic edits and starts no search.
    ''' </summary>
    Private m_bOnEnterLeave As Boolean = False
    ''' <summary>
    ''' Debounce timer. It is created on the first keystroke and set back to Nothing after each
    ''' tick, so the next burst of typing makes a new one.
    ''' </summary>
    Private WithEvents m_oTimeSinceLastKeyPress As System.Windows.Forms.Timer = Nothing

    Private _oItem As IMatterContactsOutlookItem
    Private Property SettingsXML As XElement
    ''' <summary>
    ''' Current sort direction. On close CStr stores it in the settings as the enum's numeric value.
    ''' </summary>
    Public Property SortDirection As SortOrder
    ''' <summary>
    ''' Target box for double-clicks: the recipient box that last got focus or last received
    ''' addresses.
    ''' </summary>
    Private Property LastUsedTextBox As TextBox
    ''' <summary>
    ''' Minimum column width in pixels; the width handlers refuse or undo anything narrower.
    ''' </summary>
    Const MIN_WIDTH = 45
    ''' <summary>
    ''' Holds the up and down arrow images, keyed by the SortOrder names Ascending and Descending.
    ''' </summary>
    Private smallImageList As New ImageList

    Public Property oItem() As IMatterContactsOutlookItem
        Get
            Return _oItem
        End Get
        Set(ByVal value As IMatterContactsOutlookItem)
            _oItem = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()

        _logger = ElriZa.Services.Logging.LoggerFactory.Create(Of fSelectContacts)()
    End Sub

    ''' <summary>
    ''' Creates a fresh fSelectContacts element when no settings were loaded. SetElementValue
    ''' replaces existing children, so repeated closes overwrite Height, Width and SortDirection
    ''' rather than duplicating them.
    ''' </summary>
    Private Sub Outlook_fMatterBasedEmail_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        'Save Settings
        If IsNothing(SettingsXML) Then
            Dim oElement As New XElement(XName.Get("fSelectContacts", ""))
            oElement.Add("")
            SettingsXML = New XElement(oElement)
        End If
        With SettingsXML
            .SetElementValue("Height", Me.Height.ToString)
            .SetElementValue("SortDirection", CStr(SortDirection))
            .SetElementValue("Width", Me.Width.ToString)
            XML.AddColumnXMLToXML(SettingsXML, lvObjContacts)
            My.AutomationSettings.SetFormSettings(SettingsXML)
        End With
    End Sub

    Private Sub fAssignToMatter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The form stays hidden while its layout is adjusted and is shown only after it has
            ' been centred, so the intermediate resizing is not visible.
            Visible = False

            SettingsXML = My.AutomationSettings.GetFormSettings(Name)

            If IsNothing(SettingsXML) = True Then
                ' Fallback: takes from the default settings resource the Forms child whose Name
                ' attribute equals this form's Name; FirstOrDefault leaves Nothing if none
                ' matches.
                SettingsXML = (From top As XElement In XElement.Parse(My.Resources.DefaultAutomationSettings).<Forms>.Elements() Where top.@Name = Name).FirstOrDefault
            End If

            PrepareForm(Me, SettingsXML)
            PrepareObjListOnForm(Me, lvObjContacts, True, SettingsXML)

            SetObjectListView(lvObjContacts, 35)
            lvObjContacts.SmallImageList = smallImageList

            ' The last column fills whatever width the others leave, less 5 px. Example: list
            ' width 500 with other columns of 150 and 120 gives 500 - 270 - 5 = 225 for the last
            ' column.
            Dim totalOtherWidth As Integer = (From header In lvObjContacts.Columns.Cast(Of OLVColumn)() Where header.Index < lvObjContacts.Columns.Count - 1).Sum(Function(header) header.Width)
            lvObjContacts.Columns(lvObjContacts.Columns.Count - 1).Width = lvObjContacts.Width - totalOtherWidth - 5
            smallImageList.Images.Add(SortOrder.Ascending.ToString(), My.Resources.Arrow_Up)
            smallImageList.Images.Add(SortOrder.Descending.ToString(), My.Resources.Arrow_Down)
            pbHeader.Image = My.Resources.MatterContacts_32
            lblHeader.Text = "Select Contacts"
            btnContactDisplay.Text = cms_MatterContacts.Text

            PopulateList()

            ' For appointment items the buttons become Required, Optional and Resources. Each
            ' button grows by 30 px, and its text box shifts 30 px right and shrinks by 30 px, so
            ' the box's right edge stays where it was.
            If TypeOf oItem Is LEAPAppointment OrElse TypeOf oItem Is SuperDiaryAPIAppointment Then
                btnTo.Text = "Required"
                btnCC.Text = "Optional"
                btnBcc.Text = "Resources"

                btnTo.Width = btnTo.Width + 30
                btnCC.Width = btnCC.Width + 30
                btnBcc.Width = btnBcc.Width + 30

                txtTo.Left = txtTo.Left + 30
                txtCc.Left = txtCc.Left + 30
                txtBcc.Left = txtBcc.Left + 30

                txtTo.Width = txtTo.Width - 30
                txtCc.Width = txtCc.Width - 30
                txtBcc.Width = txtBcc.Width - 30

            End If

            CentreFormInHost(Me)

            Visible = True

        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            ' If anything fails during load, the form is disposed so a half-prepared dialog is not
            ' shown.
            Me.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Clears the list and refills it in the mode shown on btnContactDisplay. Search filtering
    ''' happens inside the builders, not here.
    ''' </summary>
    Private Sub PopulateList()
        Try
            lvObjContacts.Items.Clear()

            Dim oItemArray As List(Of RecipientsRowData)
            ' The mode is read from the button caption compared with the menu item text, so the
            ' caption is the only record of which list is showing.
            If btnContactDisplay.Text = cms_FirmContacts.Text Then
                oItemArray = CreateFirmContactsArray()
            Else
                oItemArray = CreateMatterContactsArray()
            End If

            lvObjContacts.AddObjects(oItemArray)

        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' ListViewItem variant of the firm builder: the name goes in Text and the email in the second
    ''' subitem, with the same skipping and filtering as the function overload. It exits quietly if
    ''' the staff list cannot be loaded.
    ''' </summary>
    Private Sub CreateFirmContactsArray(ByRef oItemArray As List(Of ListViewItem))
        Dim oStaffListXML As XElement = Nothing
        Try
            If LoadXMLFile(oStaffListXML, FilePaths.StaffListXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then Exit Sub

            ' Staff whose DeleteCode is "1" are left out. A missing DeleteCode yields Nothing,
            ' which compares as empty and is therefore kept.
            Dim queriedStaff = From Staff As XElement In oStaffListXML.Elements Where Staff.<DeleteCode>.Value <> "1"

            For Each oTA_Staff As XElement In queriedStaff.ToList
                Dim oListItem As New ListViewItem
                Dim oStaffXML As XElement = Nothing
                ' Each staff member's own file is located by the GUID in StaffId. Entries whose
                ' file fails to load, or whose Email is empty, are skipped.
                If LoadXMLFile(oStaffXML, FilePaths.StaffXML(oTA_Staff.<StaffId>.Value.ToGUID()).FullName, False, 5, True) = LEAPFunctionResult.Failure Then Continue For
                If String.IsNullOrEmpty(oStaffXML.<Email>.Value) Then Continue For
                ' The filter applies only when the box holds real text. String.Contains is a
                ' case-sensitive substring test against name or email, so "smi" matches "smith"
                ' but not "Smith".
                If (txtSearch.Text <> SEARCH_TEXT And Not String.IsNullOrEmpty(txtSearch.Text)) Then
                    If oTA_Staff.<Name>.Value.Contains(txtSearch.Text) = False And _
                        oStaffXML.<Email>.Value.Contains(txtSearch.Text) = False Then Continue For
                End If


                oListItem.Text = oTA_Staff.<Name>.Value
                oListItem.SubItems.Add(oStaffXML.<Email>.Value)
                oItemArray.Add(oListItem)

            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds RecipientsRowData rows of staff name and email. Returns Nothing if the staff list
    ''' fails to load or an exception occurs, and an empty list if nobody qualifies.
    ''' </summary>
    Private Function CreateFirmContactsArray() As List(Of RecipientsRowData)
        Dim oContactItemArray As New List(Of RecipientsRowData)
        Dim oStaffListXML As XElement = Nothing
        Try
            If LoadXMLFile(oStaffListXML, FilePaths.StaffListXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then Return Nothing
            Dim queriedStaff = From Staff As XElement In oStaffListXML.Elements Where Staff.<DeleteCode>.Value <> "1"

            For Each oTA_Staff As XElement In queriedStaff.ToList
                Dim oListItem As New RecipientsRowData
                Dim oStaffXML As XElement = Nothing
                If LoadXMLFile(oStaffXML, FilePaths.StaffXML(oTA_Staff.<StaffId>.Value.ToGUID()).FullName, False, 5, True) = LEAPFunctionResult.Failure Then Continue For
                If String.IsNullOrEmpty(oStaffXML.<Email>.Value) Then Continue For
                If (txtSearch.Text <> SEARCH_TEXT And Not String.IsNullOrEmpty(txtSearch.Text)) Then
                    If oTA_Staff.<Name>.Value.Contains(txtSearch.Text) = False And _
                        oStaffXML.<Email>.Value.Contains(txtSearch.Text) = False Then Continue For
                End If


                oListItem.Text = oTA_Staff.<Name>.Value
                oListItem.Address = oStaffXML.<Email>.Value
                oContactItemArray.Add(oListItem)

            Next
            Return oContactItemArray
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Produces one row per address of every contact returned for oItem. Example: a contact
    ''' described as "Purchaser" with role "Client" and two addresses gives two rows, both labelled
    ''' "Purchaser (Client)". Returns Nothing after an error.
    ''' </summary>
    Private Function CreateMatterContactsArray() As List(Of RecipientsRowData)
        Dim oItemArray As New List(Of RecipientsRowData)
        Try
            For Each oContact As OutlookEmailContactDetails In Me.oItem.LEAPContacts(Me.oItem)
                For Each address In oContact.Addresses

                    Dim oListItem As New RecipientsRowData
                    If (txtSearch.Text <> SEARCH_TEXT And Not String.IsNullOrEmpty(txtSearch.Text)) Then
                        ' A row survives the search if the search text appears in its label
                        ' (description plus role) or in the address.
                        If String.Format("{0} ({1})", oContact.Description, oContact.LEAPRole).Contains(txtSearch.Text) = False And _
                            address.Contains(txtSearch.Text) = False Then Continue For
                    End If


                    oListItem.Text = String.Format("{0} ({1})", oContact.Description, oContact.LEAPRole)
                    oListItem.Address = address
                    oItemArray.Add(oListItem)
                    oListItem = Nothing

                Next
            Next
            Return oItemArray
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' ListViewItem variant of the matter builder: the address goes in the second subitem instead
    ''' of Address.
    ''' </summary>
    Private Sub CreateMatterContactsArray(ByRef oItemArray As List(Of ListViewItem))
        Try
            For Each oContact As OutlookEmailContactDetails In Me.oItem.LEAPContacts(Me.oItem)
                For Each address In oContact.Addresses

                    Dim oListItem As New ListViewItem
                    If (txtSearch.Text <> SEARCH_TEXT And Not String.IsNullOrEmpty(txtSearch.Text)) Then
                        If String.Format("{0} ({1})", oContact.Description, oContact.LEAPRole).Contains(txtSearch.Text) = False And _
                            address.Contains(txtSearch.Text) = False Then Continue For
                    End If


                    oListItem.Text = String.Format("{0} ({1})", oContact.Description, oContact.LEAPRole)
                    oListItem.SubItems.Add(address)
                    oItemArray.Add(oListItem)
                    oListItem = Nothing

                Next
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a comparer on the column whose index is stored in SettingsXML SortBy, using the
    ''' current direction, and hands it to the list as its item sorter.
    ''' </summary>
    Private Sub SortContacts()
        Dim oComparer As ListViewItemComparer
        Try
            oComparer = New ListViewItemComparer(lvObjContacts.Columns(SettingsXML.<SortBy>.Value.ToInteger), Nothing)
            oComparer.SortOrder = SortDirection
            lvObjContacts.ListViewItemSorter = oComparer
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oComparer = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Clicking a new column sorts by it ascending; clicking the current column flips the
    ''' direction. Example: sorted on column 0 ascending, clicking 0 gives descending, and clicking
    ''' 1 gives column 1 ascending.
    ''' </summary>
    Private Sub lvContacts_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvObjContacts.ColumnClick
        'Removes the image from the previous clicked Column Header.
        Dim oPreviousHeader As ColumnHeader = lvObjContacts.Columns(SettingsXML.<SortBy>.Value.ToInteger)
        oPreviousHeader.ImageKey = ""
        oPreviousHeader.TextAlign = HorizontalAlignment.Left
        If SettingsXML.<SortBy>.Value.ToInteger <> e.Column Then
            ' The column index is stored in the settings so it persists on close. Setting Value
            ' through the axis only changes an existing SortBy element.
            SettingsXML.<SortBy>.Value = e.Column
            SortDirection = SortOrder.Ascending
        Else
            SortDirection = CType(IIf(SortDirection = SortOrder.Ascending, SortOrder.Descending, SortOrder.Ascending), System.Windows.Forms.SortOrder)
        End If
        SortContacts()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Entering the box clears the placeholder and restores normal text colour; the flag keeps
    ''' TextChanged from treating this as typing.
    ''' </summary>
    Private Sub txtSearch_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.Enter
        If txtSearch.Text = SEARCH_TEXT Then
            m_bOnEnterLeave = True
            With txtSearch
                .Text = String.Empty
                .ForeColor = Color.FromKnownColor(KnownColor.WindowText)
            End With
            m_bOnEnterLeave = False
        End If
    End Sub

    ''' <summary>
    ''' The Down arrow moves focus to the list and selects the second row when there are two or more
    ''' rows, otherwise the first. With 3 rows, index 1 is chosen; with none, only focus moves.
    ''' </summary>
    Private Sub txtSearch_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSearch.KeyUp
        Dim ItemIndex As Integer = 0
        If e.KeyCode = Keys.Down Then
            lvObjContacts.Select()
            Select Case lvObjContacts.Items.Count
                Case 0
                    Exit Sub
                Case 1
                    ItemIndex = 0
                Case Else
                    ItemIndex = 1
            End Select
            With lvObjContacts.Items(ItemIndex)
                .Selected = True
                .Focused = True
            End With
        End If
    End Sub

    ''' <summary>
    ''' Leaving a blank or whitespace-only box restores the grey placeholder under the same guard
    ''' flag.
    ''' </summary>
    Private Sub txtSearch_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.Leave
        If Trim(txtSearch.Text) = "" Then
            m_bOnEnterLeave = True
            With txtSearch
                .Text = SEARCH_TEXT
                .ForeColor = Color.Gray
            End With
            m_bOnEnterLeave = False
        End If
    End Sub

    ''' <summary>
    ''' Each real edit stops and restarts the 500 ms timer, so the list rebuilds only after a pause.
    ''' Example: four characters typed 200 ms apart produce a single rebuild, 500 ms after the last
    ''' one.
    ''' </summary>
    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
        Try
            If Trim(txtSearch.Text) = SEARCH_TEXT Then
                Exit Sub
            ElseIf m_bOnEnterLeave = True Then
                Exit Sub
            Else
                If IsNothing(m_oTimeSinceLastKeyPress) Then
                    m_oTimeSinceLastKeyPress = New System.Windows.Forms.Timer
                Else
                    m_oTimeSinceLastKeyPress.Stop()
                End If
                With m_oTimeSinceLastKeyPress
                    .Interval = 500
                    .Start()
                End With

            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes the modal dialog; the chosen addresses remain in the three text
    ''' boxes.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    ''' <summary>
    ''' The sender passed on is a text box, not a button, so ContactAddClick keeps the remembered
    ''' box, or falls back to txtTo if none is remembered yet.
    ''' </summary>
    Private Sub lvContacts_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvObjContacts.DoubleClick
        ContactAddClick(LastUsedTextBox, e)
    End Sub

    ''' <summary>
    ''' Stops the timer before rebuilding. On error it clears the search and rebuilds unfiltered;
    ''' Finally releases the timer so TextChanged creates a new one next time.
    ''' </summary>
    Private Sub m_oTimeSinceLastKeyPress_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oTimeSinceLastKeyPress.Tick
        Try
            Me.m_oTimeSinceLastKeyPress.Stop()
            PopulateList()
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            txtSearch.Text = ""
            PopulateList()
        Finally
            If Not IsNothing(m_oTimeSinceLastKeyPress) Then
                m_oTimeSinceLastKeyPress = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both menu items: the caption becomes the clicked item's text, which PopulateList
    ''' reads to choose the mode.
    ''' </summary>
    Private Sub ChangeContactDisplay(sender As Object, e As EventArgs) Handles cms_FirmContacts.Click, cms_MatterContacts.Click
        btnContactDisplay.Text = sender.Text
        PopulateList()
    End Sub
    ''' <summary>
    ''' Opens the display menu just below the button's bottom-left corner, in screen coordinates.
    ''' </summary>
    Private Sub btnContactDisplay_Click(sender As Object, e As EventArgs) Handles btnContactDisplay.Click
        Dim menuLocation As Point = btnContactDisplay.PointToScreen(New Point(0, 0))
        Dim oldText = btnContactDisplay.Text
        menuLocation.Y += btnContactDisplay.Height
        cmsContactDisplay.Show(menuLocation)
        btnContactDisplay.Text = oldText
    End Sub

    ''' <summary>
    ''' Appends the second-column address of every selected row to the target box, separated by ";
    ''' ". Example: a box holding "a@x" with two rows selected becomes "a@x; b@x; c@x".
    ''' </summary>
    Private Sub ContactAddClick(sender As Object, e As EventArgs) Handles btnTo.Click, btnCC.Click, btnBcc.Click
        Dim oActiveTextBox As TextBox = LastUsedTextBox
        Try
            ' Only a call from one of the three buttons picks by sender; any other call keeps the
            ' remembered text box, and btnTo goes to txtTo.
            If sender Is btnTo OrElse sender Is btnCC OrElse sender Is btnBcc Then
                If sender Is btnBcc Then
                    oActiveTextBox = txtBcc
                ElseIf sender Is btnCC Then
                    oActiveTextBox = txtCc
                Else
                    oActiveTextBox = txtTo
                End If
            End If
            ' With no remembered box and no button sender, addresses go to txtTo.
            If IsNothing(oActiveTextBox) Then oActiveTextBox = txtTo
            ' Remembering the box lets a later double-click add to the same field.
            LastUsedTextBox = oActiveTextBox
            If lvObjContacts.SelectedItems.Count = 0 Then
                MsgBox("Please select a Contact", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Else
                For Each oListViewItem As ListViewItem In lvObjContacts.SelectedItems
                    If String.IsNullOrEmpty(oActiveTextBox.Text) = False Then
                        oActiveTextBox.Text = String.Format("{0}; {1}", oActiveTextBox.Text, oListViewItem.SubItems(1).Text)
                    Else
                        oActiveTextBox.Text = oListViewItem.SubItems(1).Text
                    End If
                Next
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Focusing any recipient box makes it the destination for later double-clicks.
    ''' </summary>
    Private Sub btnBcc_btnCc_BtnTo_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTo.Enter, txtCc.Enter, txtBcc.Enter
        LastUsedTextBox = CType(sender, TextBox)
    End Sub
    ''' <summary>
    ''' Draws the header background in the hot style when the state is Selected and in the normal
    ''' style otherwise. Text starts 25 px in on the sort column, leaving room for the arrow image,
    ''' and 5 px in on other columns.
    ''' </summary>
    Private Sub lvContacts_DrawColumnHeader(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewColumnHeaderEventArgs)
        With e
            .Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            Dim eVSE As VisualStyles.VisualStyleElement = CType(IIf(.State = ListViewItemStates.Selected, VisualStyles.VisualStyleElement.Header.Item.Hot, VisualStyles.VisualStyleElement.Header.Item.Normal), VisualStyles.VisualStyleElement)
            Dim oVSR As New VisualStyles.VisualStyleRenderer(eVSE)
            oVSR.DrawBackground(.Graphics, New Rectangle(.Bounds.X + 1, .Bounds.Y, .Bounds.Width, .Bounds.Height))
            'Controls a Distance between the sorter (image) and the Column Text on the Column Header
            If SettingsXML.<SortBy>.Value = .ColumnIndex Then
                oVSR.DrawText(.Graphics, New Rectangle(.Bounds.X + 25, .Bounds.Y, .Bounds.Width, .Bounds.Height), .Header.Text, False, TextFormatFlags.SingleLine Or TextFormatFlags.LeftAndRightPadding)
            Else
                oVSR.DrawText(.Graphics, New Rectangle(.Bounds.X + 5, .Bounds.Y, .Bounds.Width, .Bounds.Height), .Header.Text, False, TextFormatFlags.SingleLine Or TextFormatFlags.LeftAndRightPadding)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Rows use the list's standard rendering; only headers are drawn by hand.
    ''' </summary>
    Private Sub lvContacts_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewItemEventArgs) Handles lvObjContacts.DrawItem
        e.DrawDefault = True
    End Sub

    Private Sub lvContacts_DrawSubItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs) Handles lvObjContacts.DrawSubItem
        e.DrawDefault = True
    End Sub
    ''' <summary>
    ''' Cancels any drag that would make a column narrower than MIN_WIDTH.
    ''' </summary>
    Private Sub lvContacts_ColumnWidthChanging(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangingEventArgs) Handles lvObjContacts.ColumnWidthChanging
        If e.NewWidth < MIN_WIDTH Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Clamps a column back to MIN_WIDTH if its width has ended up below it.
    ''' </summary>
    Private Sub lvContacts_ColumnWidthChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangedEventArgs)
        If lvObjContacts.Columns(e.ColumnIndex).Width < MIN_WIDTH Then
            lvObjContacts.Columns(e.ColumnIndex).Width = MIN_WIDTH
        End If
    End Sub
    ''' <summary>
    ''' Headers are painted by the shared helper. The font is created for each paint and disposed by
    ''' the Using block.
    ''' </summary>
    Private Sub lvObjContacts_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs) Handles lvObjContacts.DrawColumnHeader
        Using headerFont As New Font("Segoe UI Semibold", 9.75)
            DrawObjectListViewHeader(e, headerFont, False)
        End Using
    End Sub
End Class
