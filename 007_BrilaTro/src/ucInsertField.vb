' A WinForms user control that lets the user choose a matter table in a combo box, browse or
' search that table's fields in a tree, and insert the chosen field into the host Office document.
' On load it takes the matter GUID, auth token and ZendaLio from the parent ucInsert (except under
' Excel), fetches the tables through GetTables, fills the combo and builds the tree. Each tree
' node holds its field definition as an XML string in Tag. At insert time that XML is parsed and
' sent down the JSON, accounting-data or standard path, depending on the field kind and the host
' application. Typing in the search box is debounced with a 500 ms timer, and m_bLoading stops
' tree rebuilds while the control is still loading.
Imports ElriZa.Content.Interop
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Public Class ucInsertField
    Private _ZendaLio As List(Of LEAPTable)
    Private Const SEARCH_TEXT As String = "Search Fields"
    ''' <summary>
    ''' Cache for the matter JSON, filled on the first read of MatterJSON and then kept for the life
    ''' of the control, so later changes to the file on disk are not picked up.
    ''' </summary>
    Private m_oMatterJSON As Newtonsoft.Json.Linq.JObject
    Private nodeRawValue As String = String.Empty
    Private RepeatingContentControlId As String = String.Empty
    Private CurrentSelectedNode As Object = Nothing

    'Read-only property to return the Matter's JSON object from the matter JSON file
    Private ReadOnly Property MatterJSON As Newtonsoft.Json.Linq.JObject
        Get
            ' The file path is built from MatterGUID, so MatterGUID must be set (in Load, or by
            ' the caller under Excel) before any JSON field is listed or inserted.
            If IsNothing(m_oMatterJSON) Then
                m_oMatterJSON = Newtonsoft.Json.JsonConvert.DeserializeObject(IO.File.ReadAllText(My.FilePaths.FilePaths.MatterJSON(Me.MatterGUID).FullName))
            End If

            Return m_oMatterJSON
        End Get
    End Property

    Private Const ALBEREL As String = "AlbeRel"
    Private Const LEAPTABLEFIELD As String = "LEAPTableField"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        _logger = LoggerFactory.Create("ucInsertField")

        ' Add any initialization after the InitializeComponent() call.
        ThemeColor.SetPrimaryButtonColor(Me.cmdInsert)
    End Sub

#Region " Properties "
    Public Property AuthToken As String
    Public Property MatterGUID As Guid
    Public Property IsLegalAccountingDocument As Boolean = False
    Public Property AccountingDataXML As XElement = Nothing
    Public Property Mode As InsertFieldMode = InsertFieldMode.Normal

    Private ReadOnly Property ParentInsertField As ucInsert
        Get
            ' This is resolved from Me.Parent on every read, so it can be Nothing when the control
            ' is not hosted inside a ucInsert. Load and Load_Classic both check for that case.
            Return My.UserControls.UserControls.GetUserControlInsert(Me.Parent)
        End Get
    End Property

    ''' <summary>
    ''' Tables comes from GetTables and drives the combo and the field list. ZendaLio comes from
    ''' the parent and is used for the file order and node expansion.
    ''' </summary>
    Private Property Tables As List(Of ILEAPTable)
#End Region

    Private Sub txtFileOrder_TextChanged(sender As Object, e As EventArgs) Handles txtFileOrder.TextChanged
        '    'PURPOSE: Only allow numbers in txtFileOrder
        '    'Removes characters that are not a num. 0-9

        Dim numsOnly = ""
        Try

            ' Example: "1a2" is rebuilt as "12". Writing Text raises TextChanged again, but the
            ' second pass finds only digits and stops. Char.IsNumber also accepts Unicode numeric
            ' characters other than 0-9, so those are kept.
            If Not txtFileOrder.Text.All(Function(c) Char.IsNumber(c)) Then
                For i = 0 To txtFileOrder.Text.Length - 1
                    If Char.IsNumber(txtFileOrder.Text(i)) Then
                        numsOnly = numsOnly + txtFileOrder.Text(i)
                    End If
                Next
                txtFileOrder.Text = numsOnly
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
        End Try
    End Sub
    Private Sub txtFileOrder_Leave(sender As Object, e As EventArgs) Handles txtFileOrder.Leave
        Dim currentTable As LEAPTable = Nothing
        Try
            ' An empty file order defaults to 1. It is stored on the ZendaLio entry whose name
            ' matches the combo text; if nothing matches, nothing changes.
            If String.IsNullOrEmpty(txtFileOrder.Text) Then
                txtFileOrder.Text = "1"
            End If

            ' Any exception from the lookup, such as ZendaLio still being Nothing, is only logged
            ' by the Catch below.
            currentTable = ZendaLio.Where(Function(oRecord) oRecord.tableName = cmbTables.Text).FirstOrDefault()
            If IsNothing(currentTable) Then Exit Sub
            currentTable.fileOrder = txtFileOrder.Text
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' This is Shared, so each new instance replaces the logger for all of them. The Shared
    ''' InsertTalveRexumentFieldsContentControl relies on a constructor having run first.
    ''' </summary>
    Private Shared _logger As ILogger
    Private m_sCollection As String = String.Empty

#Region "Public/Friend Methods"
    Private Function PerformAction() As LEAPFunctionResult

        ' Every insert trigger (the Insert button and a double-click on a leaf node) comes through
        ' here to the classic implementation.
        Return PerformAction_Classic()
    End Function

    Private Sub PopulateFields(Optional sQueryText As String = "")
        Try
            ' m_bLoading is True while Load fills the combo and the checkbox, so the
            ' SelectedIndexChanged and CheckedChanged events raised then do not each rebuild the
            ' tree. Load_Classic clears the flag just before its own single PopulateFields call.
            If m_bLoading Then Exit Sub

            PopulateFields_Classic(sQueryText)
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Property ZendaLio As List(Of LEAPTable)
        Get
            Return _ZendaLio
        End Get
        Set(value As List(Of LEAPTable))
            _ZendaLio = value
        End Set
    End Property

    Private Sub ucInsertField_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' The checkbox state is saved here and read back in Load_Classic, so the next instance
        ' opens with the same hidden-field setting.
        My.InsertFieldSettings.ShowHiddenFields = chkShowHiddenFields.Checked
        My.AutomationSettings.Save()
    End Sub

    Private Sub ucInsertField_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim oToolTip As New ToolTip

        Dim sToolTipText As String = My.Resources.ToolTipText_InsertField
        sToolTipText = String.Format(sToolTipText, My.AutomationSettings.ApplicationName)

        Try
            LoadLoadingAnimation()
            ' The label is refreshed at once because the loading work below runs on the UI thread
            ' and would otherwise block the repaint.
            IsLoading(True)

            m_bLoading = True

            oToolTip.AutoPopDelay = LEAP_TOOLTIP_DELAY
            oToolTip.ToolTipTitle = "Insert Field"
            oToolTip.SetToolTip(lblHeader, sToolTipText)
            oToolTip.SetToolTip(pbHeader, sToolTipText)

            pbHeader.Image = My.Resources.Insert_Field

            ' Under Excel nothing is copied from the parent, so the caller must set the public
            ' properties, and ZendaLio keeps its current value.
            If Not My.AutomationSettings.HostApplication.Type = HostApplicationTypes.MicrosoftExcel Then
                ' Exit Try still runs the Finally block. Execution then continues to SelectedIndex
                ' = 0, which fails on an empty combo; that failure is only logged by the second
                ' Try.
                If IsNothing(ParentInsertField) Then Exit Try
                Me.MatterGUID = ParentInsertField.MatterGUID
                Me.IsLegalAccountingDocument = ParentInsertField.IsLegalAccountingDocument
                Me.AuthToken = ParentInsertField.AuthToken
                ' Unlike the other values, the accounting XML comes from a shared property rather
                ' than the parent. The Finally block resets it to Nothing, so each value is
                ' consumed by a single load.
                Me.AccountingDataXML = LEAPLegalAidDocument.CustomLegalAidAccountingXml
                Me.ZendaLio = ParentInsertField.ZendaLio
            End If

            If Mode = InsertFieldMode.Signature Then
                Me.lblHeader.Text = "Insert eSignatures..."
            End If

            ucInsertField_Load_Classic(Mode)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            LEAPLegalAidDocument.CustomLegalAidAccountingXml = Nothing
            IsLoading(False)
        End Try
        m_bLoading = False

        Try
            ' This runs after m_bLoading is cleared, so a resulting SelectedIndexChanged does
            ' rebuild the tree.
            cmbTables.SelectedIndex = 0
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
        End Try
    End Sub

    Private Sub LoadLoadingAnimation()
        Dim img As Image = My.Resources.ResourceManager.GetObject("ajax_loader")

        picLoadingAnimation.Image = img
        ' The image is centred in the parent's client area. Example: a 300x200 parent and a 32x32
        ' image place it at (134, 84).
        picLoadingAnimation.Location = New Point(CInt(picLoadingAnimation.Parent.ClientSize.Width / 2 - img.Width / 2),
                                                 CInt(picLoadingAnimation.Parent.ClientSize.Height / 2 - img.Height / 2))
        picLoadingAnimation.Refresh()
    End Sub

    Private Sub IsLoading(ByVal showLoading As Boolean)
        lblLoading.Visible = showLoading
        lblLoading.Refresh()

        picLoadingAnimation.Visible = showLoading
    End Sub

    Private Sub tvFields_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles tvFields.MouseDoubleClick

        Dim oTree As TreeView = sender

        If oTree IsNot Nothing Then

            Dim oNode As TreeNode = oTree.SelectedNode

            ' Only nodes without children insert on double-click; a node with child nodes just
            ' expands or collapses.
            If oNode IsNot Nothing AndAlso oNode.Nodes.Count = 0 Then
                Call PerformAction()
            End If
        End If
    End Sub

#End Region

#Region " Private Functions "

#Region " Searching Fields "

    ''' <summary>
    ''' Set while the Enter and Leave handlers swap the placeholder text in and out, so that
    ''' txtSearch_TextChanged ignores those programmatic edits and starts no search.
    ''' </summary>
    Private m_bOnEnterLeave As Boolean = False
    Private Sub txtSearch_Enter(sender As Object, e As EventArgs) Handles txtSearch.Enter
        ' The box is cleared only when it holds the placeholder exactly, so a query the user typed
        ' survives leaving and re-entering the box.
        If txtSearch.Text = SEARCH_TEXT Then
            m_bOnEnterLeave = True

            With txtSearch
                .Text = String.Empty
                .ForeColor = Color.FromKnownColor(KnownColor.WindowText)
            End With

            m_bOnEnterLeave = False
        End If
    End Sub

    Private Sub txtSearch_Leave(sender As Object, e As EventArgs) Handles txtSearch.Leave
        ' Blank or whitespace-only text is treated as empty and replaced by the gray placeholder.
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
    ''' Created lazily on the first keystroke. WithEvents attaches the Tick handler as soon as the
    ''' field is assigned.
    ''' </summary>
    Private WithEvents m_oTimeSinceLastKeyPress As Timer = Nothing

    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        Try
            If Trim(txtSearch.Text) = SEARCH_TEXT Then Exit Sub
            If m_bOnEnterLeave = True Then Exit Sub

            ' Debounce: each change stops and restarts the 500 ms timer, so a search runs only
            ' once typing pauses. Typing "cli" quickly therefore runs one search for "cli", not
            ' three.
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
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Sub m_oTimeSinceLastKeyPress_Tick(sender As Object, e As EventArgs) Handles m_oTimeSinceLastKeyPress.Tick
        Try
            ' The timer is stopped first, so a pause triggers a single search rather than one
            ' every 500 ms.
            m_oTimeSinceLastKeyPress.Stop()

            PopulateFields(txtSearch.Text.Trim)
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

#End Region

#Region " Perform Action "

    Private Sub cmdInsert_Click(sender As Object, e As EventArgs) Handles cmdInsert.Click

        Call PerformAction()

    End Sub

#End Region

    Private Sub chkShowHiddenFields_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowHiddenFields.CheckedChanged

        ' Text may be the untrimmed placeholder here; PopulateFields_Classic maps SEARCH_TEXT to
        ' an empty query.
        Call PopulateFields(txtSearch.Text)

    End Sub

#Region " Drop Down "

    Private Sub cmbTables_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTables.SelectedIndexChanged
        Try
            IsLoading(True)

            ' The current query is kept across table changes. Through GetSelectedTable, this also
            ' resets the file order box to the new table's DisplaySequence.
            PopulateFields(txtSearch.Text.Trim)

            tvFields.Select()
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            IsLoading(False)
        End Try
    End Sub

#End Region
#End Region

#Region "Classic Functions"
    Private Function PerformAction_Classic() As LEAPFunctionResult

        ' Stays Failure unless all of the following hold: the host is running, a node is selected,
        ' the Word range check passes and the chosen insert path completes.
        Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If Not My.AutomationSettings.ApplicationRunning(True, "Insert Field") Then Exit Try

            If tvFields.SelectedNode Is Nothing Then Exit Try

            ' Under Word the selection range is validated before anything is inserted. An
            ' exception from the validator is caught below and leaves the result as Failure.
            If My.AutomationSettings.HostApplication.Type = HostApplicationTypes.MicrosoftWord Then _
                ElriZa.Services.ContentControls.FieldInsertionRangeValidator.ValidateMergefieldInsertionRange(OfficeApplications.Word.WordApplication.Selection.Range)

            ' The Tag XML decides the route: JSON fields are checked first, then accounting-data
            ' fields, and anything else is a standard field.
            If FieldUtils.IsFieldJson(XElement.Parse(tvFields.SelectedNode.Tag)) = True Then

                '2. If Match is a JSON field
                If PerformJSONFieldAction(tvFields.SelectedNode) = LEAPFunctionResult.Failure _
                    Then Exit Try
            ElseIf FieldUtils.IsAccountingDataField(XElement.Parse(tvFields.SelectedNode.Tag)) Then

                Dim oTalveRex As TalveRexument = Nothing
                ' The call fills oTalveRex through its ByRef argument. On Failure nothing is
                ' inserted.
                If OfficeApplications.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex, True) = LEAPFunctionResult.Failure Then
                    Exit Try
                Else
                    Call InsertAccountingDataField(XElement.Parse(tvFields.SelectedNode.Tag), oTalveRex)
                End If

            Else

                If PerformStandardFieldAction(tvFields.SelectedNode) = LEAPFunctionResult.Failure _
                    Then Exit Try

            End If

            oReturn = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        _logger.Debug("InsertField PerformAction: " & oReturn.ToString())
        Return oReturn

    End Function

    Private Function InsertAccountingDataField(oXML As XElement, ByRef oTalveRex As TalveRexument) As LEAPFunctionResult

        Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

        Dim sName As String = Nothing
        Try

            ' Name check example: "LEAPAccountingData.Trust.Account.value". The text before the
            ' last dot loses its prefix and becomes "Trust.Account". The tail ".value" becomes
            ' "/value". The XPath passed on is "Trust.Account/value". A name without the marker
            ' inserts nothing and returns Failure.
            If oXML.<Name>.Value.ToUpper().Contains("LEAPACCOUNTINGDATA") Then
                sName = oXML.<Name>.Value
                Dim sCustomPartXPath As String = sName.Substring(0, sName.LastIndexOf(".", StringComparison.Ordinal)) _
                    .Replace("LEAPAccountingData.", "") _
                + sName.Substring(sName.LastIndexOf(".", StringComparison.Ordinal), sName.Length - sName.LastIndexOf(".", StringComparison.Ordinal)) _
                    .Replace(".", "/")

                _logger.Debug($"Accounting data - fetch the following xPath: {sCustomPartXPath}.")

                InsertTalveRexumentFieldsContentControl(oTalveRex, sCustomPartXPath)

                oReturn = LEAPFunctionResult.Success
            End If

        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oReturn
    End Function

    Private Function PerformJSONFieldAction(tviItem As TreeNode) As LEAPFunctionResult

        Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' Word and Outlook both insert through the Word helper, using the parent's
            ' WordDocument and the cached matter JSON. Excel and other hosts throw
            ' NotImplementedException, which is caught and shown, so the result is Failure.
            Select Case My.AutomationSettings.HostApplication.Type()
                Case HostApplicationTypes.MicrosoftExcel
                    Throw New NotImplementedException
                Case HostApplicationTypes.MicrosoftWord
                    Dim oXML As XElement = XElement.Parse(tviItem.Tag)
                    OfficeApplications.Word.WordActions.InsertJSONObjectFieldIntoDocument(oXML, ParentInsertField.WordDocument, MatterJSON)
                Case HostApplicationTypes.MicrosoftOutlook
                    Dim oXML As XElement = XElement.Parse(tviItem.Tag)
                    OfficeApplications.Word.WordActions.InsertJSONObjectFieldIntoDocument(oXML, ParentInsertField.WordDocument, MatterJSON)
                Case Else
                    Throw New NotImplementedException
            End Select

            oReturn = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oReturn

    End Function

    ''' <summary>
    ''' Turns a JSON token into field nodes. For an object, its properties become nodes; for an
    ''' array, the properties of each element do. Tokens of any other type add nothing. Nothing is
    ''' added when the JS calculation engine is disabled.
    ''' </summary>
    Private Sub AddObjectArrayField(ByRef oItemList As List(Of TreeNode), oTable As LEAPMatterTable, oJSONField As Newtonsoft.Json.Linq.JToken, sDataType As String)
        Try
            'Display the Field Names in the Insert Fields dialog

            'Exit if the JS Engine is not enabled
            If Not My.AutomationSettings.JSCalculationEngineEnabled Then Exit Sub

            'Exit if the JSON field is nothing
            If IsNothing(oJSONField) Then Exit Sub

            If oJSONField.Type = Newtonsoft.Json.Linq.JTokenType.[Object] Then
                ProcessChildToken(oJSONField, oItemList, sDataType, oTable)
            ElseIf oJSONField.Type = Newtonsoft.Json.Linq.JTokenType.Array Then
                Dim oJSONArray As Newtonsoft.Json.Linq.JArray = oJSONField

                For Each oChildToken As Newtonsoft.Json.Linq.JToken In oJSONArray.Children
                    ProcessChildToken(oChildToken, oItemList, sDataType, oTable)
                Next
            End If

        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Sub ProcessChildToken(oObjectField As Newtonsoft.Json.Linq.JToken, ByRef oItemList As List(Of TreeNode), sDataType As String, oTable As LEAPMatterTable)
        Dim oFontColor As Color = Color.Black

        Try
            ' Properties whose name starts with "__" are skipped. A path that starts with "_"
            ' marks the field hidden: it is drawn in blue and its text drops that underscore.
            ' Example: path "_legalAid.caseRef" shows as "legalAid.caseRef", while FieldId and
            ' Name keep "_legalAid.caseRef".
            For Each oProp As Newtonsoft.Json.Linq.JProperty In oObjectField.Children
                'IF item doesn't start with __ then add it to the list of field names to show the user
                If Not Strings.Left(oProp.Name, 2) = "__" Then
                    'MatterXML - Allow fields to be hidden via the mattertypeXML file
                    Dim bHidden As Boolean = False
                    Dim sFieldJsonCode As String = oProp.Path
                    If Strings.Left(oProp.Path, 1) = "_" Then
                        bHidden = True
                        sFieldJsonCode = sFieldJsonCode.Substring(1, sFieldJsonCode.Length - 1)
                    End If

                    ' The XML uses the same element names as the standard field XML, so
                    ' PerformAction_Classic and the insert helpers can parse every node's Tag the
                    ' same way. The full JSON path serves as FieldId, Name, DocName and FieldCode.
                    Dim oNewField As New XElement("Field")
                    oNewField.Add(New XElement("TableId", oTable.TableId))
                    oNewField.Add(New XElement("FieldId", oProp.Path))
                    oNewField.Add(New XElement("Name", oProp.Path))
                    oNewField.Add(New XElement("DocName", oProp.Path))
                    oNewField.Add(New XElement("Type", "Definable_Field"))
                    oNewField.Add(New XElement("DataType", sDataType))
                    oNewField.Add(New XElement("Sort", "1"))
                    oNewField.Add(New XElement("Format", Nothing))
                    oNewField.Add(New XElement("Hidden", bHidden))
                    oNewField.Add(New XElement("DeleteCode", "0"))
                    oNewField.Add(New XElement("TableCode", oTable.TableId))
                    oNewField.Add(New XElement("TableOrder", oTable.DisplaySequence))
                    oNewField.Add(New XElement("FieldCode", oProp.Path))
                    oNewField.Add(New XElement("FieldFormat", sDataType))

                    Dim oItem As New TreeNode

                    oFontColor = IIf(bHidden = True, Color.Blue, Color.Black)

                    oItem.Text = sFieldJsonCode
                    oItem.Tag = oNewField.ToString
                    oItem.ForeColor = oFontColor

                    oItemList.Add(oItem)

                    oItem = Nothing
                End If
            Next
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Appends table and field codes to the caller's XElement in place, so passing the same element
    ''' twice adds duplicate elements. Hidden fields are drawn in blue, and the item's Tag holds the
    ''' extended XML as a string.
    ''' </summary>
    Private Sub AddStandardField(ByRef oItemList As List(Of ListViewItem), oField As XElement, oTable As LEAPMatterTable)
        Dim oFontColor As Color = Color.Black

        Try
            Dim oItem As New ListViewItem

            oField.Add(New XElement("TableCode", oTable.TableId))
            oField.Add(New XElement("TableOrder", oTable.DisplaySequence))
            oField.Add(New XElement("FieldCode", oField.<FieldId>.Value))
            oField.Add(New XElement("FieldFormat", oField.<DataType>.Value))
            oFontColor = IIf(oField.<Hidden>.Value.ToBoolean = True, Color.Blue, Color.Black)

            oItem.Text = oField.<Name>.Value
            oItem.Tag = oField.ToString
            oItem.ForeColor = oFontColor

            oItemList.Add(oItem)

            oItem = Nothing
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Sub ucInsertField_Load_Classic(mode As InsertFieldMode)
        Try
            Dim bIsSignatureMode As Boolean = mode = InsertFieldMode.Signature

            ' Set the Matter and whether it's a Legal Accounting one.
            Tables = My.Matters.MatterTables.GetTables(Me.MatterGUID, Me.IsLegalAccountingDocument, AccountingDataXML, bIsSignatureMode)

            If Tables?.Count > 0 Then

                ' Only show the Card fields if AllowDefaultFields is set to TRUE
                If ParentInsertField IsNot Nothing AndAlso ParentInsertField.AllowDefaultFields = False Then
                    ' Only the first table named "Card" is removed. If no Card table exists,
                    ' Remove receives Nothing and normally changes nothing.
                    Tables.Remove(Tables.Where(Function(oRecord) oRecord.Name = "Card").FirstOrDefault())
                End If

                ' Don't show the Archive Details table, as we will have a separate Archive File option in our Insert menu
                ' AND it's a world of pain!!!!!
                Tables = Tables _
                    .Where(Function(table) table.Name <> "Archive Details") _
                    .ToList()

                _logger.AddMethodName(NameOf(ucInsertField_Load_Classic)).ForContext("Tables Count", Tables?.Count, False).Debug("Before populating cmbTables.")

                ' The combo is filled in Tables order, skipping null tables and blank names. The
                ' filter below then drops the same entries from Tables, which keeps combo index i
                ' aligned with Tables(i). GetSelectedTable and ShowTableXML rely on that
                ' alignment.
                For Each table As ILEAPTable In Tables
                    Dim tableName As String = table?.Name

                    If String.IsNullOrWhiteSpace(tableName) Then
                        _logger.AddMethodName(NameOf(ucInsertField_Load_Classic)).ForContext("Table Id", table?.TableId, False).Warning("Table has a null or whitespace name.")
                    Else
                        cmbTables.Items.Add(tableName)
                    End If
                Next

                Tables = Tables _
                    .Where(Function(table) Not String.IsNullOrWhiteSpace(table?.Name)) _
                    .ToList()

                _logger.AddMethodName(NameOf(ucInsertField_Load_Classic)).ForContext("cmbTables Count", cmbTables.Items.Count, False).Debug("After populating cmbTables.")


                ' m_bLoading is still True here, so the SelectedIndexChanged raised now and the
                ' checkbox change below do not populate the tree yet.
                If cmbTables.Items.Count > 0 Then
                    cmbTables.SelectedIndex = 0
                End If

                chkShowHiddenFields.Checked = My.InsertFieldSettings.ShowHiddenFields

                If My.Debug.Debug.InDebugMode Then
                    cmbTables.ContextMenuStrip = Me.cmsMenuTables
                End If

                m_bLoading = False
                PopulateFields("")
            Else
                ' The exception is caught immediately below, logged and shown, leaving the combo
                ' and the tree empty.
                Throw New ApplicationException("Unable to load tables.")
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Sub ShowTableXMLToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowTableXMLToolStripMenuItem.Click
        ' Works only because the combo and Tables share indices. The menu is attached only in
        ' debug mode.
        Dim oTable = Me.Tables(cmbTables.SelectedIndex)

        Process.Start(My.FilePaths.FilePaths.TableXML(oTable.TableId).FullName)
    End Sub

    Private Sub ShowTableListXMLToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowTableListXMLToolStripMenuItem.Click
        Process.Start(My.FilePaths.FilePaths.TableListXML.FullName)
    End Sub

    Private Function PerformStandardFieldAction(tviItem As TreeNode) As LEAPFunctionResult

        Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' Excel receives the parsed field XML as a message. Word inserts into the parent's
            ' document, with the signature flag taken from Mode. Outlook sends the field through
            ' the Outlook markup helper.
            Select Case My.AutomationSettings.HostApplication.Type()
                Case HostApplicationTypes.MicrosoftExcel
                    OfficeApplications.Excel.Excel.SendInsertFieldMessage(XElement.Parse(tviItem.Tag))
                Case HostApplicationTypes.MicrosoftWord

                    Dim isSignatureMode As Boolean = Mode = InsertFieldMode.Signature

                    Dim oXML As XElement = XElement.Parse(tviItem.Tag)
                    OfficeApplications.Word.WordActions.InsertFieldIntoDocument(oXML, ParentInsertField.WordDocument, True, isSignatureMode)
                Case HostApplicationTypes.MicrosoftOutlook
                    Dim oXML As XElement = XElement.Parse(tviItem.Tag)
                    OfficeApplications.Outlook.OutlookLeapMarkup.SendLEAPInsertFieldIntoDocument(oXML, ParentInsertField.WordDocument)
                Case Else
                    Throw New NotImplementedException
            End Select

            oReturn = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oReturn

    End Function

    Private Function GetSelectedTable() As ILEAPTable
        ' Requires a combo selection; a SelectedIndex of -1 makes the indexer throw, and the
        ' caller catches that.
        If Me.Tables.Count = 0 Then Return Nothing

        Dim selectedTable = Me.Tables(cmbTables.SelectedIndex)

        ' Writing DisplaySequence here raises txtFileOrder.TextChanged when the selected table changes.
        If selectedTable IsNot m_oFileOrderTable Then
            txtFileOrder.Text = selectedTable.DisplaySequence
            m_oFileOrderTable = selectedTable
        End If

        Return selectedTable
    End Function

    Private m_bLoading As Boolean = False
    Private m_oFileOrderTable As ILEAPTable = Nothing

    Private Sub PopulateFields_Classic(Optional sQueryText As String = "")
        Dim oXML As XElement = Nothing

        Dim oField As XElement

        'Display the Field Names in the Insert Fields dialog
        Dim oSelectedTable As ILEAPTable
        Dim oTreeNodeList As New List(Of TreeNode)

        Dim oFields As IEnumerable(Of XElement) = Nothing
        Try
            ' The tree is cleared first, so any early exit below leaves it empty rather than
            ' stale.
            tvFields.Nodes.Clear()

            If Me.Tables.Count = 0 Then Exit Sub
            _logger.Debug("PopulateFields Classic for MergeFields")

            oSelectedTable = GetSelectedTable()
            ' Indexing the table with the checkbox state gives its field XML, with or without
            ' hidden fields. If that returns Nothing, the tree stays empty.
            oXML = oSelectedTable(chkShowHiddenFields.Checked)

            If IsNothing(oXML) Then
                Exit Sub
            End If

            If sQueryText = SEARCH_TEXT Then sQueryText = ""

            ' Escaping for Like: "[" is handled first so the brackets added later for #, ? and *
            ' are not escaped again. Example: query "a*b" becomes the pattern "*a[*]b*", which
            ' matches names containing the literal text "a*b", compared in lower case. A search
            ' checks only direct child elements, while the unfiltered list takes every Field
            ' descendant.
            If Not String.IsNullOrEmpty(sQueryText) Then
                'SEARCH FOR MERGE FIELDS DOESN'T SUPPORT '[' CHARACTER
                If sQueryText.Contains("[") = True Then sQueryText = sQueryText.Replace("[", "[[]")
                sQueryText = sQueryText.Replace("#", "[#]").Replace("?", "[?]").Replace("*", "[*]")
                oFields = From oRecord In oXML.Elements _
                          Where oRecord.<Name>.Value.ToLower Like String.Format("*{0}*", sQueryText.ToLower) _
                          Order By oRecord.<Name>.Value
            Else
                oFields = oXML.Descendants("Field") _
                               .OrderBy(Function(oItem) oItem.<Name>.Value)
            End If

            For Each oField In oFields
                Try

                    ' And binds tighter than Or, so this reads as (not Critical Dates AndAlso
                    ' Array) Or Object. Object fields therefore take the JSON path for every
                    ' table, and Array fields for every table except Critical Dates. These fields
                    ' skip the signature filter below.
                    If Not oSelectedTable.Name = "Critical Dates" AndAlso oField.<DataType>.Value = "Array" Or oField.<DataType>.Value = "Object" Then
                        ' The class name is lower-cased in its first letter. Example:
                        ' TableClassName "Client", DisplaySequence 2 and JSName "addresses" give
                        ' "clientList[2].addresses".
                        Dim strPath As String = $"{LCase(oSelectedTable.TableClassName.Substring(0, 1)) & oSelectedTable.TableClassName.Substring(1)}List[{oSelectedTable.DisplaySequence}].{oField.<JSName>.Value}"
                        Dim tempListToken As Newtonsoft.Json.Linq.JToken = MatterJSON.SelectToken(strPath)
                        AddObjectArrayField(oTreeNodeList, oSelectedTable, tempListToken, oField.<DataType>.Value)
                    ElseIf Mode = InsertFieldMode.Signature Then
                        ' Signature mode lists only signature fields, and normal mode lists
                        ' everything except them.
                        If FieldUtils.IsSignatureField(oField) Then
                            FieldUtils.AddStandardField(oTreeNodeList, oField, oSelectedTable)
                        End If
                    Else
                        If Not FieldUtils.IsSignatureField(oField) Then
                            FieldUtils.AddStandardField(oTreeNodeList, oField, oSelectedTable)
                        End If
                    End If

                Catch ex As Exception
                    ' A field that fails is logged and skipped, so the remaining fields still
                    ' appear.
                    _logger.[Error](ex, Nothing)
                End Try
            Next

            ' On the UK server the Matter table also lists the "_legalAid" object. Its property
            ' paths start with "_", so ProcessChildToken shows them as hidden, in blue.
            If oSelectedTable.Name = "Matter" And My.AutomationSettings.LEAPServerLocation = ServerLocation.UK Then
                AddObjectArrayField(oTreeNodeList, oSelectedTable, MatterJSON.SelectToken("_legalAid"), "Object")
            End If

            ' Nodes are collected first and added in one batch.
            tvFields.Nodes.AddRange(oTreeNodeList.ToArray())

        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        oSelectedTable = Nothing
    End Sub

    ''' <summary>
    ''' Looks up the active document itself rather than reading oWordDocument. It adds a rich-text
    ''' content control at the current selection and maps it into the document's accounting custom
    ''' XML part. Nothing is added unless a custom XML part exists whose namespace URI contains
    ''' "LEAPAccountingData".
    ''' </summary>
    Public Shared Sub InsertTalveRexumentFieldsContentControl(oWordDocument As Object, customXmlXPath As String)
        Dim oTalveRex As TalveRexument = Nothing
        ' Prefix declaration handed to SetMapping, so the "ns0:" steps in MappingPath resolve to
        ' the accounting namespace.
        Dim fieldNamespace As String = $"xmlns:ns0='{"http://LEAPAccountingData.com"}'"

        Try
            If OfficeApplications.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex, True) = LEAPFunctionResult.Failure Then
                Throw New BrilaTroException("Unable to locate the LEAP Document")
            End If

            Dim customXmlExists As Boolean = False
            ' Only the presence of a matching part matters. The loop does not stop at the first
            ' match.
            For Each customxml In oTalveRex.WordDocument.CustomXMLParts
                If customxml.NamespaceURI.ToString().Contains("LEAPAccountingData") Then
                    customXmlExists = True
                End If
            Next

            If customXmlExists Then
                Try
                    Dim oContentControl As Microsoft.Office.Interop.Word.ContentControl = oTalveRex.WordDocument.ContentControls.Add(Type:=Microsoft.Office.Interop.Word.WdContentControlType.wdContentControlRichText)
                    ' Takes the text from the last "/" onward, for example "/Total" from
                    ' "Invoice/Total". A path without "/" makes Substring throw, which the inner
                    ' Catch handles.
                    Dim CustomPartXPath As String = customXmlXPath.Substring(customXmlXPath.LastIndexOf("/", StringComparison.Ordinal), customXmlXPath.Length - customXmlXPath.LastIndexOf("/", StringComparison.Ordinal))
                    Dim MappingPath As String = String.Empty

                    If customXmlXPath.Contains("/value") Then
                        ' Example: "Trust.Account/value" gives accountVariable ".Account" and
                        ' MappingPath
                        ' "/ns0:AlbeRels[1]/ns0:Trust[1]/ns0:Account[1]/ns0:value[1]". Replace
                        ' removes every occurrence, so a segment that repeats elsewhere in the
                        ' path is removed there too.
                        Dim accountVariable As String = customXmlXPath.Substring(customXmlXPath.LastIndexOf(".", StringComparison.Ordinal), customXmlXPath.LastIndexOf("/", StringComparison.Ordinal) - customXmlXPath.LastIndexOf(".", StringComparison.Ordinal))
                        MappingPath = $"{"/ns0:"}AlbeRels[1]{"/ns0:"}{customXmlXPath.Replace(CustomPartXPath, "").Replace(accountVariable, "")}[1]{"/ns0:"}{accountVariable.Replace(".", "")}[1]{"/ns0:"}{CustomPartXPath.Replace("/", "")}[1]"
                    Else
                        ' Example: "Invoice/Total" maps to
                        ' "/ns0:AlbeRels[1]/ns0:Invoice[1]/ns0:Total[1]".
                        MappingPath = $"{"/ns0:"}AlbeRels[1]{"/ns0:"}{customXmlXPath.Replace(CustomPartXPath, "")}[1]{"/ns0:"}{CustomPartXPath.Replace("/", "")}[1]"
                    End If

                    ' The Title keeps the dotted/slashed path it was built from, and the Tag
                    ' stores the XPath Word recorded for the mapping.
                    oContentControl.XMLMapping.SetMapping(MappingPath, fieldNamespace, oTalveRex.DocumentAccountingCustomPart)
                    oContentControl.Title = customXmlXPath
                    oContentControl.Tag = oContentControl.XMLMapping.XPath

                Catch ex As Exception
                    _logger.[Error](ex, Nothing)
                    ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
                End Try
            Else
                _logger.Debug($"Unable to insert a Content Control - CustomXMLPart (nameSpace: {fieldNamespace}) not found.")
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Private Sub tvFields_BeforeExpand(sender As Object, e As TreeViewCancelEventArgs) Handles tvFields.BeforeExpand
        Dim tvNode As TreeNode = e.Node
        Dim currentLabel As String = tvNode.Text

        Try
            ' Expansion is delegated along with ZendaLio, the table name and the file order text.
            ' The Finally block then disables label editing and restores the label captured before
            ' the call, so the node keeps its text whatever the helper did.
            WordInsertFieldCommon.HandleTreeNodeExpand(tvFields, tvNode, ZendaLio, cmbTables.Text, txtFileOrder.Text, AuthToken, MatterGUID)
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            tvNode.EndEdit(True)
            tvFields.LabelEdit = False
            tvNode.Text = currentLabel
        End Try

    End Sub


#End Region
End Class
