' Shows a matter's documents in a checkable list so the user can pick attachments, and returns the
' picked records' XML through Attachments when OK is pressed. The list is fetched by MatterGUID,
' so the caller must set MatterGUID before the form loads. The caller may also set
' AttachmentFormat and CombinedPDF beforehand. In PDF mode the user can ask for one combined PDF,
' name it and reorder the items by hand. The column sort index is stored as "SortBy" in
' SettingsXML, and the sort direction is kept in SortDirection. Column clicks, sorting, header
' drawing and MoveItem all read these values. Closing the form writes size, direction and column
' layout back to the form settings.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles
Imports BrilaTro.FileRequest
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Friend Class fAttachments

    ''' <summary>
    ''' Grey placeholder shown in the search box while it is empty. TextChanged ignores it, so
    ''' showing it never starts a search delay.
    ''' </summary>
    Private Const SEARCH_TEXT As String = "Search Attachments"

    ''' <summary>
    ''' Placeholder for the combined PDF name box. cmdOK refuses to continue while the box still
    ''' holds exactly this text.
    ''' </summary>
    Private Const COMBINED_PDF_TEXT As String = "Combined PDF Name"

    Private ReadOnly _logger As ILogger

    ''' <summary>
    ''' Raised while Enter or Leave swaps the placeholder in code, so that TextChanged does not
    ''' treat those changes as typing.
    ''' </summary>
    Private m_bOnEnterLeave As Boolean = False
    Private m_ilLarge As New ImageList
    ''' <summary>
    ''' Holds the sort arrows at indexes 0 and 1, which DrawColumnHeader reads by number, followed
    ''' by file-type icons keyed by document type.
    ''' </summary>
    Private m_ilSmall As New ImageList
    ''' <summary>
    ''' Declared WithEvents so the Tick handler stays attached to whichever Timer instance is
    ''' assigned. Tick sets it back to Nothing, so the next keystroke creates a new one.
    ''' </summary>
    Private WithEvents m_oTimeSinceLastKeyPress As Timer = Nothing

    ''' <summary>
    ''' Defaults to PDF. Any value other than Original gets the PDF controls in
    ''' PrepareFormAccordingToAttachmentFormat.
    ''' </summary>
    Private _AttachmentFormat As FileRequestFormat = FileRequestFormat.PDF
    ''' <summary>
    ''' cmdOK appends the checked records to this list without clearing it first, so a list supplied
    ''' by the caller keeps its earlier items.
    ''' </summary>
    Private _Attachments As New List(Of XElement)
    ''' <summary>
    ''' The output directory comes from the configured PDF folder. Name is filled in by cmdOK only
    ''' when a combined PDF is requested.
    ''' </summary>
    Private _CombinedPDF As CombinedPDF = New CombinedPDF With {.Directory = My.DirectoryPaths.PDF.FullName}
    Private _MatterGUID As Guid = Guid.Empty
    ''' <summary>
    ''' Loaded in Load. Its "SortBy" element holds the index of the sorted column as text and is
    ''' converted to an integer wherever a column is looked up.
    ''' </summary>
    Private _SettingsXML As XElement
    ''' <summary>
    ''' The numeric value is used directly as an image index: Ascending (1) minus 1 gives 0, the up
    ''' arrow, and Descending (2) minus 1 gives 1, the down arrow.
    ''' </summary>
    Private _SortDirection As SortOrder
    Private _LEAPSource As LEAPSource

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _logger = LoggerFactory.Create(Of fAttachments)()

    End Sub


    Public Property AttachmentFormat As FileRequestFormat
        Get
            Return _AttachmentFormat
        End Get
        Set(value As FileRequestFormat)
            _AttachmentFormat = value
        End Set
    End Property


    ''' <summary>
    ''' This same list instance receives the checked records when OK is pressed.
    ''' </summary>
    Public Property Attachments As List(Of XElement)
        Get
            Return _Attachments
        End Get
        Set(value As List(Of XElement))
            _Attachments = value
        End Set
    End Property

    ''' <summary>
    ''' If Name is already set when the form loads in PDF mode, it is placed in the name box.
    ''' </summary>
    Public Property CombinedPDF As CombinedPDF
        Get
            Return _CombinedPDF
        End Get
        Set(value As CombinedPDF)
            _CombinedPDF = value
        End Set
    End Property

    ''' <summary>
    ''' Must not be Guid.Empty by the time the form loads. BuildAttachmentsList throws on an empty
    ''' value and the form stays hidden.
    ''' </summary>
    Public Property MatterGUID As Guid
        Get
            Return _MatterGUID
        End Get
        Set(value As Guid)
            _MatterGUID = value
        End Set
    End Property

    Private Property SettingsXML As XElement
        Get
            Return _SettingsXML
        End Get
        Set(value As XElement)
            _SettingsXML = value
        End Set
    End Property

    ''' <summary>
    ''' Written to the settings as an integer when the form closes, and toggled by column header
    ''' clicks.
    ''' </summary>
    Public Property SortDirection As SortOrder
        Get
            Return _SortDirection
        End Get
        Set(value As SortOrder)
            _SortDirection = value
        End Set
    End Property


    Public Property LEAPSource As LEAPSource
        Get
            Return _LEAPSource
        End Get
        Set(value As LEAPSource)
            _LEAPSource = value
        End Set
    End Property

    ''' <summary>
    ''' Creates an empty &lt;Attachments&gt; root when no settings were loaded, then records height,
    ''' sort direction, width and column layout, and saves them all. Dispose runs only after saving,
    ''' while the list view columns can still be read.
    ''' </summary>
    Private Sub fAttachments_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        If IsNothing(SettingsXML) Then
            SettingsXML = <Attachments></Attachments>
        End If

        With SettingsXML
            .SetElementValue("Height", Me.Height)
            .SetElementValue("SortDirection", CInt(Me.SortDirection))
            .SetElementValue("Width", Me.Width)
            Tools.XML.AddColumnXMLToXML(SettingsXML, lvAttachments)
        End With

        My.AutomationSettings.SetFormSettings(SettingsXML)

        MyBase.Dispose()

    End Sub

    'Form load event
    Private Sub fAttachments_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Stays False unless every load step succeeds. The Finally block uses it, so any failure
        ' or early exit leaves the form hidden.
        Dim bFormLoaded = False
        Try

            ThemeColor.SetPrimaryButtonColor(cmdOK)
            ThemeColor.SetSecondaryButtonColor(cmdCancel)
            ThemeColor.SetSecondaryButtonColor(cmdMoveDown)
            ThemeColor.SetSecondaryButtonColor(cmdMoveUp)
            ThemeColor.SetSecondaryButtonColor(cmdLock)

            ' Hides the form while its controls are themed, sized and filled.
            Me.Visible = bFormLoaded

            ' Besides the tooltips, this leaves the PDF name box and the move buttons disabled
            ' until chkCombined is checked.
            SetToolTips()
            pbHeader.Image = My.Resources.Attachment_16

            ' The settings are keyed by the form's Name and may come back as Nothing, which
            ' FormClosed later handles.
            SettingsXML = My.AutomationSettings.GetFormSettings(Me.Name)

            Tools.Toolbox.PrepareForm(Me, SettingsXML)
            Tools.Toolbox.PrepareListOnForm(Me, lvAttachments, SettingsXML)

            lvAttachments.LargeImageList = m_ilLarge
            lvAttachments.SmallImageList = m_ilSmall

            ' Sums the widths of every column except the last. Example: in a list 600 wide with
            ' columns of 300 and 100, the last column gets 600 - 400 - 5 = 195 pixels.
            Dim iWidth As Integer = (From header As ColumnHeader In lvAttachments.Columns.Cast(Of ColumnHeader)()
                                     Where header.Index < lvAttachments.Columns.Count - 1
                                     Select header.Width).Sum()

            lvAttachments.Columns(lvAttachments.Columns.Count - 1).Width = lvAttachments.Width - iWidth - 5
            ' The order of these Add calls sets the image indexes: Ascending is 0, Descending is 1
            ' and Search is 2. DrawColumnHeader depends on the arrows being at 0 and 1.
            m_ilSmall.Images.Add(SortOrder.Ascending.ToString, My.Resources.Arrow_Up)
            m_ilSmall.Images.Add(SortOrder.Descending.ToString, My.Resources.Arrow_Down)
            m_ilSmall.Images.Add("Search", My.Resources.Image_LEAPSearch)

            ' Populate the filters and attachments on form load.
            If BuildAttachmentsList() <> LEAPFunctionResult.Success Then
                ' Leaves bFormLoaded False, so the Finally block keeps the form hidden.
                Exit Sub
            End If

            ' Runs after the list is built, because the layout changes depend on the format and
            ' not on the data.
            PrepareFormAccordingToAttachmentFormat()

            bFormLoaded = True

        Catch ex As Exception

            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        Finally

            Me.Visible = bFormLoaded

        End Try

    End Sub

    'OK button click event
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click

        Try

            ' Checked items count here, not selected ones. Selection is used only for reordering.
            If lvAttachments.CheckedItems.Count = 0 Then
                MessageBox.Show("No attachments have been selected.", My.AutomationSettings.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' When a combined PDF is requested, the name box must hold a real name. The Leave
            ' handler turns a blank name back into the placeholder, so a blank name is caught here
            ' too.
            If AttachmentFormat = FileRequestFormat.PDF And chkCombined.Checked = True Then

                If txtCombinedPDF.Text = COMBINED_PDF_TEXT Then
                    MsgBox("Please enter a name for the Combined PDF", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                    Exit Sub
                Else
                    ' Adds a ".pdf" extension unless the name already ends with one.
                    CombinedPDF.Name = AddPDFExtension(txtCombinedPDF.Text)
                End If

            End If

            ' Fetch all the selected files from the listview and add into the collection
            For Each oSelected As ListViewItem In lvAttachments.CheckedItems
                ' Each item's Tag holds the document's XML string from BuildAttachmentsList. It is
                ' parsed back into a new XElement here and appended in list order, so a manual
                ' reorder carries through.
                Attachments.Add(XElement.Parse(oSelected.Tag))
            Next

            ' Setting the result closes the form when it is shown as a dialog.
            DialogResult = DialogResult.OK

        Catch ex As Exception

            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

    End Sub


    'txtSearch Enter event
    Private Sub txtSearch_Enter(sender As Object, e As EventArgs) Handles txtSearch.Enter
        ' Clears the placeholder only when it is showing, so text the user has typed is never
        ' wiped on focus.
        If txtSearch.Text = SEARCH_TEXT Then
            m_bOnEnterLeave = True
            With txtSearch
                .Text = String.Empty
                .ForeColor = Color.FromKnownColor(KnownColor.WindowText)
            End With
            m_bOnEnterLeave = False
        End If
    End Sub

    'txtSearch Leave event
    Private Sub txtSearch_Leave(sender As Object, e As EventArgs) Handles txtSearch.Leave
        ' A box that is empty or holds only spaces reverts to the grey placeholder when focus
        ' leaves.
        If Trim(txtSearch.Text) = "" Then
            m_bOnEnterLeave = True
            With txtSearch
                .Text = SEARCH_TEXT
                .ForeColor = Color.Gray
            End With
            m_bOnEnterLeave = False
        End If
    End Sub

    'txtSearch TextChanged event, set up searching when user is typing
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        Try
            ' Skips the change made when the placeholder is put back.
            If Trim(txtSearch.Text) = SEARCH_TEXT Then
                Exit Sub
            End If

            If m_bOnEnterLeave = True Then Exit Sub

            ' Debounces typing: each keystroke stops and restarts one 500 ms timer, so Tick fires
            ' only after half a second with no typing.
            If IsNothing(m_oTimeSinceLastKeyPress) Then
                m_oTimeSinceLastKeyPress = New Timer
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

    ''' <summary>
    ''' Rebuilds the list from the matter's document list, optionally filtered by sText. It returns
    ''' Success only after the items are added and sorted. It returns Failure when the fetch fails,
    ''' the list is Nothing, the staff list cannot load, or an exception occurs. Exceptions are
    ''' logged here but not shown to the user.
    ''' </summary>
    Private Function BuildAttachmentsList(Optional sText As String = "") As LEAPFunctionResult

        Dim bChecked As Boolean
        Dim sFilterSearchtext As String = sText
        Dim oAttachmentList As IEnumerable(Of XElement) = Nothing
        Dim docListResult As New DocumentListResult
        Dim oDocList As XElement = Nothing
        Dim oAttachment As ListViewItem
        Dim colAttachmentList As New List(Of ListViewItem)
        Dim iMaxRecords As Integer = My.AutomationSettings.MaxSearchRecords
        Dim oFunctionResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim sType As String
        Dim oFilteredDocList As IEnumerable(Of XElement) = Nothing
        Dim oStaffList As XElement = Nothing
        Dim oServerLocation As ServerLocation = ServerLocation.AU

        Try

            ' This throw is caught by the method's own Catch, so the caller simply receives
            ' Failure.
            If MatterGUID = Guid.Empty Then
                Throw New BrilaTroException("The Matter GUID cannot be empty.")
            End If

            ' BeginUpdate is paired with EndUpdate in the Finally block, so the list redraws even
            ' after an early Return.
            lvAttachments.BeginUpdate()
            lvAttachments.Items.Clear()

            docListResult = My.Matters.MatterInformation.GetDocList(MatterGUID, False)

            If docListResult.FunctionResult = LEAPFunctionResult.Failure Then
                ' Closes the form itself when the fetch fails, in addition to returning Failure.
                Me.Close()
                Return oFunctionResult
            End If

            oDocList = docListResult.DocumentList

            If IsNothing(oDocList) Then
                Return oFunctionResult
            End If

            ' Picks the records that contain an OrderId element. These are the order records that
            ' get extra fields below.
            oFilteredDocList = From oRecord In oDocList.Elements Where Not IsNothing(oRecord.Elements("OrderId").Value)

            If oFilteredDocList.Count <> 0 Then

                ' The staff list is loaded only when order records exist. Any non-zero result from
                ' the loader aborts the build with Failure.
                If Tools.XML.LoadXMLFile(oStaffList, My.FilePaths.StaffListXML.FullName, True, 5, True) <> 0 Then Return oFunctionResult

                For Each oDocument As XElement In oFilteredDocList

                    ' Gives each order record the Created, DeleteCode, ToFrom and Type fields that
                    ' the filters and columns below read. Created is taken from OrderedDate and
                    ' Type is set to "Search".
                    Tools.XML.AddElementIfItDoesntExist(oDocument, "Created", oDocument.Elements("OrderedDate").Value)
                    Tools.XML.AddElementIfItDoesntExist(oDocument, "DeleteCode", "0")
                    Tools.XML.AddElementIfItDoesntExist(oDocument, "ToFrom", "")
                    Tools.XML.AddElementIfItDoesntExist(oDocument, "Type", "Search")

                    ' Finds the staff member whose StaffId equals the order's OrderBy. The
                    ' initials stay blank when no staff member matches.
                    Dim oStaffListElement = (From oRecord In oStaffList.Elements Where oDocument.Elements("OrderBy").Value = oRecord.Elements("StaffId").Value).FirstOrDefault
                    Dim sStaffInitials = ""
                    If Not IsNothing(oStaffListElement) Then
                        sStaffInitials = oStaffListElement.Elements("Initials").Value
                    End If

                    Tools.XML.AddElementIfItDoesntExist(oDocument, "StaffInitials", sStaffInitials)

                Next

            End If

            If sFilterSearchtext = "" Then
                ' Without a filter this keeps records whose DeleteCode is "0", empty or absent,
                ' and drops the ofmx and eml types in any letter case. It sorts newest first by
                ' Created, treating a blank Created as today. This branch does not apply the
                ' MaxSearchRecords cap.
                oAttachmentList = (From oRecord In oDocList.Elements Where (oRecord.Elements("DeleteCode").Value = "0" Or oRecord.Elements("DeleteCode").Value = "") And UCase(oRecord.Elements("Type").Value) <> UCase("ofmx") And UCase(oRecord.Elements("Type").Value) <> UCase("eml")).OrderByDescending(Function(oRecord) If(Not String.IsNullOrWhiteSpace(Trim(oRecord.Elements("Created").Value)), CDate(oRecord.Elements("Created").Value), DateTime.Now.Date))
            Else
                ' Add a * to the start and finish if they are not already entered. This will be using the like function and we want to border the text searched on by
                ' wildcards
                If Not sFilterSearchtext.StartsWith("*") Then
                    ' Example: "smith" becomes "*smith*", so Like matches it anywhere in the
                    ' field. A pattern that already starts or ends with "*" is not given a second
                    ' one.
                    sFilterSearchtext = $"*{sFilterSearchtext}"
                End If
                If Not sFilterSearchtext.EndsWith("*") Then
                    sFilterSearchtext = $"{sFilterSearchtext}*"
                End If

                ' Both the pattern and the compared fields are lowercased, so the match ignores
                ' case.
                sFilterSearchtext = sFilterSearchtext.ToLower
                ' Matches the pattern against Name, ToFrom or the raw Created text, applies the
                ' same delete and type exclusions, sorts newest first with a blank Created counted
                ' as now, and keeps at most MaxSearchRecords items. The query runs only when the
                ' loop below enumerates it, so a bad date in Created fails there and is caught as
                ' Failure.
                oAttachmentList = (From oDoc In oDocList.Elements Where (oDoc.Elements("Name").Value.ToLower Like sFilterSearchtext Or
                                  oDoc.Elements("ToFrom").Value.ToLower Like sFilterSearchtext Or
                                  oDoc.Elements("Created").Value.ToLower Like sFilterSearchtext) _
                                  And
                                   (oDoc.Elements("DeleteCode").Value = "0" Or oDoc.Elements("DeleteCode").Value = "") _
                                   And
                                    UCase(oDoc.Elements("Type").Value) <> UCase("ofmx") And UCase(oDoc.Elements("Type").Value) <> UCase("eml")
                                  ).OrderByDescending(Function(oRecord) If(String.IsNullOrWhiteSpace(oRecord.Elements("Created").Value), DateTime.Now, CDate(oRecord.Elements("Created").Value))).Take(iMaxRecords)

            End If

            ' AU and UK show dates day-first, as in dd/MM/yyyy. Any other location shows them
            ' month-first.
            oServerLocation = My.AutomationSettings.LEAPServerLocation

            For Each docAttachment As XElement In oAttachmentList

                bChecked = True
                sType = docAttachment.Elements("Type").Value

                oAttachment = New ListViewItem
                With oAttachment
                    .Text = docAttachment.Elements("Name").Value

                    If oServerLocation = ServerLocation.AU OrElse oServerLocation = ServerLocation.UK Then
                        .SubItems.Add(If(String.IsNullOrWhiteSpace(docAttachment.Elements("Created").Value), "Not Found", CDate(docAttachment.Elements("Created").Value).ToString("dd/MM/yyyy")))
                    Else
                        .SubItems.Add(If(String.IsNullOrWhiteSpace(docAttachment.Elements("Created").Value), "Not Found", CDate(docAttachment.Elements("Created").Value).ToString("M/d/yyyy")))
                    End If

                    .SubItems.Add(docAttachment.Elements("StaffInitials").Value)
                    ' Stores the whole record as XML text, so cmdOK can return it unchanged.
                    .Tag = docAttachment.ToString

                    ' Icons are cached per type key, so the first record of a type sets the icon
                    ' for every later record of that type. A record with DocumentTypeId "1" gets
                    ' the comment image, and any other gets the system icon for its type.
                    If Not String.IsNullOrEmpty(sType) Then
                        If Not m_ilSmall.Images.ContainsKey(sType) Then
                            ' add the icon for the kind of file type
                            If docAttachment.Elements("DocumentTypeId").Value = "1" Then 'Comment
                                m_ilSmall.Images.Add(sType, My.Resources.Image_Comment)
                            Else
                                m_ilSmall.Images.Add(sType, Tools.FileSystem.GetFileExtensionIcon(sType, ReturnIconSize.SmallIcons))
                            End If
                        End If
                        .ImageKey = sType
                    End If
                End With

                ' If the status is not complete, they can't be printed. (Do not add them if they are not complete).
                If Not IsNothing(docAttachment.Elements("OrderId").Value) AndAlso (docAttachment.Elements("Status").Value.ToUpper <> "COMPLETE" Or docAttachment.Elements("Status").Value.ToUpper = "LIST") = True Then
                    bChecked = False
                End If

                If bChecked Then
                    colAttachmentList.Add(oAttachment)
                End If

            Next

            ' Adds all items in one call inside the BeginUpdate block.
            lvAttachments.Items.AddRange(colAttachmentList.ToArray)

            ' Sort the attachments
            SortAttachments()

            oFunctionResult = LEAPFunctionResult.Success

        Catch ex As Exception

            _logger.Error(ex, Nothing)

        Finally

            lvAttachments.EndUpdate()
            oStaffList = Nothing

        End Try

        Return oFunctionResult

    End Function

    ''' <summary>
    ''' Entering the box clears the placeholder. If a real name is present, it is selected instead
    ''' so typing replaces it.
    ''' </summary>
    Private Sub txtCombinedPDF_Enter(sender As Object, e As EventArgs) Handles txtCombinedPDF.Enter
        If txtCombinedPDF.Text = COMBINED_PDF_TEXT Then
            With txtCombinedPDF
                .Text = String.Empty
                .ForeColor = Color.FromKnownColor(KnownColor.WindowText)
            End With
        Else
            txtCombinedPDF.SelectAll()
        End If
    End Sub


    ''' <summary>
    ''' A blank name reverts to the placeholder, which cmdOK treats as no name.
    ''' </summary>
    Private Sub txtCombinedPDF_Leave(sender As Object, e As EventArgs) Handles txtCombinedPDF.Leave
        If Trim(txtCombinedPDF.Text) = "" Then
            With txtCombinedPDF
                .Text = COMBINED_PDF_TEXT
                .ForeColor = Color.Gray
            End With
        End If
    End Sub

    'This function prepares the form according to the attachment format the user requested
    Private Sub PrepareFormAccordingToAttachmentFormat()

        Dim bEnable = False

        Try

            ' Original format hides the PDF controls and gives their space to the list by making
            ' it 37 pixels taller. Every other format shows them, fills in any preset combined
            ' name and checks the lock button.
            Select Case AttachmentFormat

                Case FileRequestFormat.Original
                    bEnable = False

                    With lvAttachments
                        .Height += 37
                    End With

                    Me.Text = Me.Text + " (Original Format)"

                Case Else

                    bEnable = True

                    If Not String.IsNullOrEmpty(CombinedPDF.Name) Then
                        txtCombinedPDF.Text = CombinedPDF.Name
                    End If

                    Me.Text = Me.Text + " (PDF Format)"
                    cmdLock.Checked = True

            End Select

            ' Visibility here depends only on the format. Whether the name box and move buttons
            ' are enabled is controlled separately through chkCombined.
            chkCombined.Visible = bEnable
            txtCombinedPDF.Visible = bEnable
            cmdMoveDown.Visible = bEnable
            cmdMoveUp.Visible = bEnable
            cmdLock.Visible = bEnable

        Catch ex As Exception

            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

    End Sub

    ''' <summary>
    ''' Toggles the name box and both move buttons. The lock button is not changed here.
    ''' </summary>
    Private Sub EnableDisablePDFControls(bEnable As Boolean)

        Try
            txtCombinedPDF.Enabled = bEnable
            cmdMoveDown.Enabled = bEnable
            cmdMoveUp.Enabled = bEnable
        Catch ex As Exception

            _logger.Error(ex, Nothing)

        End Try

    End Sub

    Private Sub chkCombined_CheckedChanged(sender As Object, e As EventArgs) Handles chkCombined.CheckedChanged
        EnableDisablePDFControls(chkCombined.Checked)
    End Sub

    Private Sub cmdMoveUp_Click(sender As Object, e As EventArgs) Handles cmdMoveUp.Click
        MoveItem(MoveDirection.Up)
    End Sub

    Private Sub cmdMoveDown_Click(sender As Object, e As EventArgs) Handles cmdMoveDown.Click
        MoveItem(MoveDirection.Down)
    End Sub

    ''' <summary>
    ''' Only used to choose the direction in MoveItem. The numbers themselves are not used as
    ''' offsets.
    ''' </summary>
    Private Enum MoveDirection As Integer
        Down = 1
        Up = 2
    End Enum

    ''' <summary>
    ''' This method moves the selected items up or down in the list view
    ''' </summary>
    ''' <param name="oDirection"></param>
    Private Sub MoveItem(oDirection As MoveDirection)

        Dim oSelection As New List(Of ListViewItem)
        Dim iInsertIndex As Integer = 0
        Dim bAllowToMove As Boolean = False

        Try
            'prevent items from reordering and disable any sorting
            lvAttachments.Sorting = SortOrder.None
            lvAttachments.ListViewItemSorter = Nothing

            'remove sort arrows
            With lvAttachments.Columns(SettingsXML.Elements("SortBy").Value.ToInteger())
                .ImageKey = ""
                .TextAlign = HorizontalAlignment.Left
            End With

            Select Case oDirection
                Case MoveDirection.Down
                    ' The clone is inserted before the original is removed, so moving down needs
                    ' +2. Example: the item at index 3 is inserted at 5, then removing the
                    ' original at 3 shifts the clone to 4. Moving up inserts at 2, and removing
                    ' the original, now at 4, leaves the clone at 2.
                    iInsertIndex = 2
                Case MoveDirection.Up
                    iInsertIndex = -1
            End Select

            If lvAttachments.SelectedItems.Count > 0 Then

                For Each oSelectedDoc As ListViewItem In lvAttachments.SelectedItems
                    bAllowToMove = False

                    If oDirection = MoveDirection.Up Then
                        ' The first item cannot move up and the last cannot move down. Such items
                        ' stay where they are and are not reselected.
                        If oSelectedDoc.Index > 0 Then bAllowToMove = True
                    ElseIf oDirection = MoveDirection.Down Then
                        If oSelectedDoc.Index < lvAttachments.Items.Count - 1 Then bAllowToMove = True
                    End If

                    If bAllowToMove Then
                        With lvAttachments.Items
                            ' A clone is inserted because the original item is then removed. Each
                            ' clone is kept so it can be selected again afterwards.
                            oSelection.Add(.Insert(oSelectedDoc.Index + iInsertIndex, oSelectedDoc.Clone))
                            .Remove(oSelectedDoc)
                        End With
                    End If
                Next

            End If

            ' Reselects the moved items so repeated clicks keep moving the same items.
            For Each itm As ListViewItem In oSelection
                itm.Selected = True
            Next

        Catch ex As Exception

            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

        oSelection = Nothing

    End Sub

    ''' <summary>
    ''' This method sets the tool tips for the controls on the form
    ''' </summary>
    Private Sub SetToolTips()

        Try

            ' The controls are enabled while the tooltips are set. The Finally block disables them
            ' again, even after an error.
            EnableDisablePDFControls(True)

            ' Each control group gets its own ToolTip object, so each can show its own title.
            Dim toolTip1 As New ToolTip()

            With toolTip1
                .AutoPopDelay = LEAP_TOOLTIP_DELAY
                .ToolTipTitle = "Attachments"
            End With

            toolTip1.SetToolTip(lblHeader, "Select the relevant attachments")
            toolTip1.SetToolTip(pbHeader, "Select the relevant attachments")

            Dim toolTip2 As New ToolTip()

            With toolTip2
                .AutoPopDelay = LEAP_TOOLTIP_DELAY
                .ToolTipTitle = "Combined PDF"
            End With

            toolTip2.SetToolTip(chkCombined, "Click to create a combined PDF with the selected files." & vbCrLf &
                                         "To change the order in which the files will appear, click on the Move Up or Move Down buttons." & vbCrLf &
                                         "To protect the PDF, click on the Padlock.")


            Dim toolTip3 As New ToolTip()

            With toolTip3
                .AutoPopDelay = LEAP_TOOLTIP_DELAY
                .ToolTipTitle = "Combined PDF Filename"
            End With

            toolTip3.SetToolTip(txtCombinedPDF, "Enter the filename of the created combined PDF.")

            Dim toolTip4 As New ToolTip()

            With toolTip4
                .AutoPopDelay = LEAP_TOOLTIP_DELAY
                .ToolTipTitle = "Move Item up"
            End With

            toolTip4.SetToolTip(cmdMoveUp, "Click on this button the move the selected item(s) up in the list.")

            Dim toolTip5 As New ToolTip()

            With toolTip5
                .AutoPopDelay = LEAP_TOOLTIP_DELAY
                .ToolTipTitle = "Move Item Down"
            End With

            toolTip5.SetToolTip(cmdMoveDown, "Click on this button the move the selected item(s) down in the list.")

            Dim toolTip6 As New ToolTip()

            With toolTip6
                .AutoPopDelay = LEAP_TOOLTIP_DELAY
                .ToolTipTitle = "Protect  the PDF"
            End With

            toolTip6.SetToolTip(cmdLock, "Click on this button to protect the PDF.")

        Catch ex As Exception

            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        Finally

            EnableDisablePDFControls(False)

        End Try

    End Sub

    ''' <summary>
    ''' Stops the timer and drops the instance, so the next keystroke in TextChanged starts a fresh
    ''' 500 ms wait.
    ''' </summary>
    Private Sub m_oTimeSinceLastKeyPress_Tick(sender As Object, e As EventArgs) Handles m_oTimeSinceLastKeyPress.Tick
        Try
            'Added for Time Out on searching
            m_oTimeSinceLastKeyPress.Stop()

        Catch ex As Exception

            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        Finally

            If Not IsNothing(m_oTimeSinceLastKeyPress) Then
                m_oTimeSinceLastKeyPress = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Clears the arrow on the previously sorted column. A click on a different column stores its
    ''' index in SortBy and starts ascending, while a repeat click on the same column reverses the
    ''' direction. The list is then re-sorted.
    ''' </summary>
    Private Sub lvAttachments_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvAttachments.ColumnClick

        'remove sort arrows
        With lvAttachments.Columns(SettingsXML.Elements("SortBy").Value.ToInteger())
            .ImageKey = ""
            .TextAlign = HorizontalAlignment.Left
        End With

        'If user clicks different column, set the sort order to ascending.
        If SettingsXML.Elements("SortBy").Value <> e.Column Then
            SettingsXML.Elements("SortBy").Value = e.Column
            SortDirection = SortOrder.Ascending
        Else
            SortDirection = IIf(SortDirection = SortOrder.Ascending, SortOrder.Descending, SortOrder.Ascending)
        End If

        ' Sort by the new sort order
        SortAttachments()
    End Sub

    Private Sub SortAttachments()

        Try

            ' Assigning ListViewItemSorter makes the ListView sort its items with this comparer
            ' straight away, using the SortBy column and the current direction.
            Dim oComparer As New ListViewItemComparer(lvAttachments.Columns(SettingsXML.Elements("SortBy").Value.ToInteger()), Nothing)
            oComparer.SortOrder = SortDirection
            lvAttachments.ListViewItemSorter = oComparer

            'add arrow
            lvAttachments.Columns(SettingsXML.Elements("SortBy").Value.ToInteger()).ImageKey = SortDirection.ToString

        Catch ex As Exception

            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

    End Sub

    ''' <summary>
    ''' The extension check ignores case. Example: "Report" becomes "Report.pdf", while "Report.PDF"
    ''' is returned unchanged.
    ''' </summary>
    Private Function AddPDFExtension(sText As String) As String

        If UCase(sText).EndsWith(UCase(".pdf")) Then
            Return sText
        Else
            Return sText + ".pdf"
        End If

    End Function

    Private Sub lvAttachments_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs) Handles lvAttachments.DrawColumnHeader

        e.Graphics.SmoothingMode = SmoothingMode.HighQuality

        'first set the headers so that if a column is clicked, it is highlighted when the mouse is hovered over
        Dim oVisualStyleElement As VisualStyleElement = IIf(e.State = ListViewItemStates.Selected, VisualStyleElement.Header.Item.Hot, VisualStyleElement.Header.Item.Normal)
        Dim oVisualStyleRenderer As New VisualStyleRenderer(oVisualStyleElement)

        oVisualStyleRenderer.DrawBackground(e.Graphics, New Rectangle(e.Bounds.X + 1, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height))

        'then draw the up or down arrow if the column is being sorted
        'BUT only for the column that is currently sorted
        If SettingsXML.Elements("SortBy").Value = e.ColumnIndex Then
            ' Only the sorted column gets an arrow, drawn from the small image list at index
            ' SortDirection - 1. Its text is shifted 25 pixels right to clear the arrow, while
            ' other headers start at 5 pixels.
            oVisualStyleRenderer.DrawImage(e.Graphics, New Rectangle(e.Bounds.X + 5, e.Bounds.Y + 1, lvAttachments.SmallImageList.ImageSize.Width, lvAttachments.SmallImageList.ImageSize.Height), lvAttachments.SmallImageList, Me.SortDirection - 1)
            oVisualStyleRenderer.DrawText(e.Graphics, New Rectangle(e.Bounds.X + 25, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height), e.Header.Text, False, TextFormatFlags.SingleLine Or TextFormatFlags.LeftAndRightPadding)
        Else
            oVisualStyleRenderer.DrawText(e.Graphics, New Rectangle(e.Bounds.X + 5, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height), e.Header.Text, False, TextFormatFlags.SingleLine Or TextFormatFlags.LeftAndRightPadding)
        End If

    End Sub

    Private Sub lvAttachments_DrawItem(sender As Object, e As DrawListViewItemEventArgs) Handles lvAttachments.DrawItem
        ' Items use the default drawing, so only the column headers are custom-drawn.
        e.DrawDefault = True
    End Sub

    Private Sub lvAttachments_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs) Handles lvAttachments.DrawSubItem
        ' Sub-items also use the default drawing.
        e.DrawDefault = True
    End Sub

End Class
