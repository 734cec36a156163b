' Shows a searchable, sortable dialog of staff names read from the staff list XML file and returns
' the StaffId of each chosen row in oSelectedStaff. Typing in the search box restarts a 500 ms
' timer, and only when it fires is the list rebuilt by PopulateList through SupplyStaffList.
' SettingsXML is loaded or created in Load and shared by SortStaff and the column-click handler,
' which keep the sort column in its SortBy element. SaveSettings writes it back on close. Load
' must run SaveSettings before SortStaff so that SettingsXML is never Nothing when SortBy is read.
Option Explicit On

Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Friend Class fStaffList
    ''' <summary>
    ''' Filled by cmdOK_Click with the StaffId Tag of each selected row. It is only appended to,
    ''' never cleared here.
    ''' </summary>
    Public oSelectedStaff As New List(Of String)
    ''' <summary>
    ''' Placeholder shown in grey in the empty search box. The search code treats it the same as no
    ''' search text.
    ''' </summary>
    Private Const SEARCH_TEXT As String = "Search Staff"
    Private ReadOnly _logger As ILogger
    ''' <summary>
    ''' Set while Enter or Leave swaps the placeholder in or out, so that TextChanged does not start
    ''' a search for that change.
    ''' </summary>
    Private m_bOnEnterLeave As Boolean = False
    ''' <summary>
    ''' Debounce timer. It is created on the first keystroke and set back to Nothing after each
    ''' tick, and because it is declared WithEvents its Tick handler is attached and detached with
    ''' each assignment.
    ''' </summary>
    Private WithEvents m_oTimeSinceLastKeyPress As System.Windows.Forms.Timer = Nothing
    Private Property SettingsXML As System.Xml.Linq.XElement
    Public Property SortDirection As System.Windows.Forms.SortOrder
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        _logger = LoggerFactory.Create(Of fStaffList)()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Private Sub fStaffList_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Call SaveSettings()
        If Not IsNothing(lvStaff.SmallImageList) Then lvStaff.SmallImageList.Dispose()
        Dispose()
    End Sub
    ''' <summary>
    ''' Creates an empty fStaffList root the first time. It then stores the size and the sort
    ''' direction, where CStr on the enum writes its number (Ascending gives "1"), adds the column
    ''' layout and hands the element to the settings store.
    ''' </summary>
    Private Sub SaveSettings()
        If IsNothing(SettingsXML) Then
            SettingsXML = New System.Xml.Linq.XElement(New XElement("fStaffList", ""))
        End If
        With SettingsXML
            .SetElementValue("Height", Me.Height.ToString)
            .SetElementValue("SortDirection", CStr(Me.SortDirection))
            .SetElementValue("Width", Me.Width.ToString)
        End With
        Call Tools.XML.XML.AddColumnXMLToXML(SettingsXML, lvStaff)
        Call My.AutomationSettings.SetFormSettings(SettingsXML)
    End Sub
    Private Sub fStaffList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            'Button color
            ThemeColor.SetPrimaryButtonColor(cmdOK)
            ThemeColor.SetSecondaryButtonColor(cmdCancel)

            ' The form stays hidden while its layout, list and sort are applied, so the user does
            ' not see it being rebuilt.
            Me.Visible = False
            SettingsXML = My.AutomationSettings.GetFormSettings(Me.Name)
            If IsNothing(SettingsXML) Then
                ' When no settings are stored yet, this builds and saves the default element so
                ' that the later steps have a SettingsXML to read.
                Call SaveSettings()
            End If
            lvStaff.Clear()
            Call Tools.Toolbox.PrepareForm(Me, SettingsXML)
            Call Tools.Toolbox.PrepareListOnForm(Me, lvStaff, SettingsXML)
            Call PopulateList()
            Call SortStaff()
            Call Tools.WindowsAPI.WindowsAPI.CentreFormInHost(Me)
            Me.Visible = True
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            ' A failed load disposes the dialog instead of showing a part-built form.
            Me.Dispose()
        End Try
    End Sub
    Private Sub txtSearch_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles txtSearch.Enter
        If txtSearch.Text = SEARCH_TEXT Then
            m_bOnEnterLeave = True
            txtSearch.Text = String.Empty
            txtSearch.ForeColor = Drawing.Color.FromKnownColor(System.Drawing.KnownColor.WindowText)
            m_bOnEnterLeave = False
        End If
    End Sub
    Private Sub txtSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyUp
        Dim i As Integer = 0
        ' The Down arrow moves focus into the list. With two or more rows it selects index 1, and
        ' with a single row it selects index 0.
        If e.KeyCode = Keys.Down Then
            lvStaff.Select()
            Select Case lvStaff.Items.Count
                Case Is = 0
                    Exit Sub
                Case Is = 1
                    i = 0
                Case Else
                    i = 1
            End Select
            Dim oItem As ListViewItem = lvStaff.Items.Item(i)
            oItem.Selected = True
            oItem.Focused = True
        End If
    End Sub
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        Try
            ' A placeholder in the box or a programmatic swap causes no search. Any other change
            ' stops the running timer and starts it again, so the list is filtered only once
            ' typing has paused for 500 ms.
            If Trim(txtSearch.Text) = SEARCH_TEXT Then Exit Sub
            If m_bOnEnterLeave Then Exit Sub
            If IsNothing(m_oTimeSinceLastKeyPress) Then
                m_oTimeSinceLastKeyPress = New System.Windows.Forms.Timer
            Else
                m_oTimeSinceLastKeyPress.Stop()
            End If
            With m_oTimeSinceLastKeyPress
                .Interval = 500
                .Start()
            End With
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
    Private Sub txtSearch_Leave(sender As Object, e As EventArgs) Handles txtSearch.Leave
        If Trim(txtSearch.Text) = "" Then
            m_bOnEnterLeave = True
            txtSearch.Text = SEARCH_TEXT
            txtSearch.ForeColor = Drawing.Color.Gray
            m_bOnEnterLeave = False
        End If
    End Sub
    ''' <summary>
    ''' Stops the timer first so that it fires only once per pause. If the search throws, the search
    ''' box is cleared and the full list is rebuilt. Finally drops the timer, so the next keystroke
    ''' creates a new one.
    ''' </summary>
    Private Sub m_oTimeSinceLastKeyPress_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_oTimeSinceLastKeyPress.Tick
        Try
            m_oTimeSinceLastKeyPress.Stop()
            Call PopulateList()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            txtSearch.Text = ""
            Call PopulateList()
        Finally
            If Not IsNothing(m_oTimeSinceLastKeyPress) Then
                m_oTimeSinceLastKeyPress = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file fails to load, and the caller then keeps the rows it already
    ''' has. Records whose DeleteCode is "1" are always left out.
    ''' </summary>
    Private Function SupplyStaffList(sSearchText As String) As IEnumerable(Of XElement)
        Dim oStaffListXML As System.Xml.Linq.XElement = Nothing
        Dim oStaffXML As IEnumerable(Of XElement) = Nothing
        Try
            If Tools.XML.XML.LoadXMLFile(oStaffListXML, My.FilePaths.FilePaths.StaffListXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then Exit Function
            If Not String.IsNullOrEmpty(sSearchText) Then
                If sSearchText = SEARCH_TEXT Then
                    ' An empty search matches every name, because it leaves no terms to test.
                    sSearchText = String.Empty
                Else
                    ' Each space becomes a separator, so the terms match with OR, not AND. For
                    ' example, "ann  lee" becomes "ann OR  OR lee", and the split with
                    ' RemoveEmptyEntries gives the terms ann and lee. A name then matches when it
                    ' contains either term, ignoring case.
                    sSearchText = sSearchText.Replace(" ", " OR ")
                End If
            End If
            Dim sTerms() As String = sSearchText.Split(New String() {" OR "}, StringSplitOptions.RemoveEmptyEntries)
            oStaffXML = (From oRecord In oStaffListXML.Elements
                       Where (sTerms.Length = 0 OrElse sTerms.Any(Function(sTerm) oRecord.Elements("Name").Value.ToString.ToUpper.Contains(sTerm.ToUpper))) AndAlso oRecord.Elements("DeleteCode").Value <> "1").ToList
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return oStaffXML
    End Function
    Private Sub PopulateList()
        Dim oItems As New List(Of ListViewItem)
        Dim oListItem As ListViewItem
        Dim oStaff As IEnumerable(Of XElement) = Nothing
        Try
            oStaff = SupplyStaffList(Trim(txtSearch.Text))
            If IsNothing(oStaff) Then Exit Sub
            ' The old rows are cleared only after a result has come back. The new rows are built
            ' in a list and added in one AddRange call.
            lvStaff.Items.Clear()
            For Each oStaffDetails As XElement In oStaff
                oListItem = New ListViewItem
                With oListItem
                    .Text = oStaffDetails.Elements("Name").Value
                    ' The Tag holds the StaffId, which cmdOK_Click returns. The row text holds
                    ' only the name.
                    .Tag = oStaffDetails.Elements("StaffId").Value
                End With
                oItems.Add(oListItem)
                oListItem = Nothing
            Next
            lvStaff.Items.AddRange(oItems.ToArray)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' When nothing is selected but the filter has left exactly one row, that row is taken
            ' as the choice. Otherwise the user is asked to pick a row and the dialog stays open.
            If lvStaff.SelectedItems.Count = 0 Then
                If lvStaff.Items.Count = 1 Then
                    lvStaff.Items(0).Selected = True
                Else
                    MsgBox("Please select a staff member", vbInformation + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                    Exit Sub
                End If
            End If
            Me.Hide()
            ' The ListView can hold more than one selected row, so every selected StaffId is
            ' collected.
            For Each oStaffMember As Object In lvStaff.SelectedItems
                oSelectedStaff.Add(oStaffMember.Tag.ToString)
            Next
            DialogResult = System.Windows.Forms.DialogResult.OK
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub lvStaff_DoubleClick(sender As Object, e As EventArgs) Handles lvStaff.DoubleClick
        ' A double-click confirms the dialog through the same checks as the OK button.
        Call cmdOK_Click(sender, e)
    End Sub
    Private Sub SortStaff()
        Dim imgList As New ImageList
        Dim oLVSorter As ListViewItemComparer
        Try
            'Sort on column, for now make the default column =0
            If Not SettingsXML.Elements("SortBy").Any() Then
                SettingsXML.Add(New System.Xml.Linq.XElement("SortBy", "0"))
            End If
            ' The images are keyed by the SortOrder names so that a column's ImageKey can be set
            ' straight from SortDirection.ToString. A direction of None matches no key and so
            ' shows no arrow.
            imgList.Images.Add(SortOrder.Ascending.ToString, My.Resources.Resources.Arrow_Up)
            imgList.Images.Add(SortOrder.Descending.ToString, My.Resources.Resources.Arrow_Down)
            Dim oOldImgList As ImageList = lvStaff.SmallImageList
            lvStaff.SmallImageList = imgList
            ' The old image list is disposed only after the new one is attached, so the control
            ' never refers to a disposed list.
            If Not IsNothing(oOldImgList) Then oOldImgList.Dispose()
            oLVSorter = New ListViewItemComparer(lvStaff.Columns(Extension.ToInteger(SettingsXML.Elements("SortBy").Value)), Nothing)
            oLVSorter.SortOrder = Me.SortDirection
            ' Assigning the sorter applies the order. The arrow is then placed on the same SortBy
            ' column.
            lvStaff.ListViewItemSorter = oLVSorter
            lvStaff.Columns.Item(Extension.ToInteger(SettingsXML.Elements("SortBy").Value)).ImageKey = Me.SortDirection.ToString
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            imgList = Nothing
            oLVSorter = Nothing
        End Try
    End Sub
    Private Sub lvStaff_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvStaff.ColumnClick
        ' The arrow is removed from the current sort column before SortBy changes, because
        ' SortStaff only sets the image on the new column.
        Dim oCol As ColumnHeader = lvStaff.Columns.Item(Extension.ToInteger(SettingsXML.Elements("SortBy").Value))
        oCol.ImageKey = ""
        oCol.TextAlign = HorizontalAlignment.Left
        ' A new column starts ascending. Clicking the same column again flips the direction, so
        ' column 0 ascending becomes column 0 descending. IIf returns an Object, which is why
        ' CType is needed.
        If Extension.ToInteger(SettingsXML.Elements("SortBy").Value) <> e.Column Then
            SettingsXML.Elements("SortBy").Value = CStr(e.Column)
            Me.SortDirection = SortOrder.Ascending
        Else
            Me.SortDirection = CType(IIf(Me.SortDirection = SortOrder.Ascending, SortOrder.Descending, SortOrder.Ascending), SortOrder)
        End If
        Call SortStaff()
    End Sub

End Class
