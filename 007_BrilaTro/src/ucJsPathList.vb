' Lets the user pick a table, an optional child table and then a field from a tree, and turns that
' choice into a JS-path mapping value. InitializeUserControl fills cmbTables from a source chosen
' by Mode, then SelectTable points the combos at the current mapping. A table change rebuilds the
' child-table combo and then reloads the tree through WordInsertFieldCommon. Typing in the search
' box is debounced by a 500 ms timer. Reading Mapping rebuilds it from the selected node through
' SelectedField. Setting Mapping reselects the table and field with the table handler detached, so
' PopulateChildTables is then called by hand.
Imports System.Drawing.Text
Imports BrilaTro.Extensions

Partial Public Class ucJsPathList
    ''' <summary>
    ''' Placeholder shown in an empty search box. Search text equal to it starts no search, and it
    ''' is passed to PopulateFields_JS with each query.
    ''' </summary>
    Const SEARCH_TEXT = "Search Fields"

    Private m_oMatterJSON As Newtonsoft.Json.Linq.JObject

#Region "EVENTS"
    Public Event DoubleClickedField(treeview As TreeView)
    ''' <summary>
    ''' GetNodeAt returns Nothing when the click lands on empty space, so subscribers can receive a
    ''' Nothing node.
    ''' </summary>
    Public Event RightClickedField(treeview As TreeView, node As TreeNode, mouseclickPoint As Point)
    Public Event SelectedFieldChanged(sender As Object, e As EventArgs)
#End Region
#Region " Properties "
    ''' <summary>
    ''' The getter rebuilds _mapping from the current tree selection on every read, so it returns
    ''' Nothing when no node is selected. The setter stores the value and then reselects the table
    ''' and field, which only happens once IsLoaded is true.
    ''' </summary>
    Public Property Mapping As ElriZa.Content.Models.LeapValue
        Get
            GetMapping()
            Return _mapping
        End Get
        Set(value As ElriZa.Content.Models.LeapValue)
            _mapping = value
            SelectField()
        End Set
    End Property

    ''' <summary>
    ''' Backing field for Mapping. InitializeUserControl resets it to an empty value, and GetMapping
    ''' may set it to Nothing.
    ''' </summary>
    Private _mapping As New ElriZa.Content.Models.LeapValue()
    ''' <summary>
    ''' Table list shown in cmbTables. Items are added in list order, so a cmbTables index is also
    ''' an index into this list.
    ''' </summary>
    Property ZendaLio As List(Of LEAPTable)
    ''' <summary>
    ''' Child tables of the selected parent table. cmbChildTables holds an extra blank first item,
    ''' so list index equals combo index minus one.
    ''' </summary>
    Private Property ChildZendaLio As New List(Of LEAPTable)
    ''' <summary>
    ''' Fallback table id and file order that SelectTable uses when the mapping's own table cannot
    ''' be found.
    ''' </summary>
    Property DefaultTable As String
    Property DefaultTableFileOrder As String
    Property InsertPaneData As InsertPaneSettings
    ''' <summary>
    ''' Chooses the table source in PopulateTables and is passed on to PopulateFields_JS.
    ''' </summary>
    Property Mode As InsertFieldMode = InsertFieldMode.Normal
    ''' <summary>
    ''' Set only at the end of InitializeUserControl. Until then, setting Mapping stores the value
    ''' without touching the combos or the tree.
    ''' </summary>
    ReadOnly Property IsLoaded As Boolean
#End Region
    Private m_sCollection As String = String.Empty
    ''' <summary>
    ''' True while PopulateTables runs, so that PopulateFields returns early during the initial
    ''' fill.
    ''' </summary>
    Private m_bLoading As Boolean = False
    ''' <summary>
    ''' Set while Enter or Leave swaps the placeholder text, so the resulting TextChanged does not
    ''' start a search.
    ''' </summary>
    Private m_bOnEnterLeave As Boolean = False
    ''' <summary>
    ''' True while SelectField has removed the cmbTables handler. SelectTable then fills the child
    ''' tables itself, because changing the combo text no longer does it.
    ''' </summary>
    Private m_bTableHandlerDetached As Boolean = False
    ''' <summary>
    ''' Debounce timer, created on the first keystroke and reused afterwards.
    ''' </summary>
    Private WithEvents m_oTimeSinceLastKeyPress As Timer = Nothing
    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger

    ''' <summary>
    ''' When the selected table's id equals this value, SelectedField replaces the table with
    ''' GetDefaultTable.
    ''' </summary>
    Const CARD_TABLEID = "2"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        _logger = ElriZa.Services.Logging.LoggerFactory.Create(NameOf(ucJsPathList))
    End Sub

#Region " Methods "

    ''' <summary>
    ''' Builds a fresh mapping from SelectedField. The JsPath that SelectedField computes, which is
    ''' only present for a root field of a child table, takes priority. Otherwise the path comes
    ''' from ReturnJSPath. DisplayName always mirrors the path.
    ''' </summary>
    Private Sub GetMapping()
        If tvFields.SelectedNode Is Nothing Then
            _mapping = Nothing
        Else
            Dim selection = Me.SelectedField
            ' Throws if the selected node's Tag is not a AlbeRel.
            Dim field As AlbeRel = CType(selection.SelectedNodeTag, AlbeRel)
            Dim table = Me.SelectedField.SelectedTable

            _mapping = New ElriZa.Content.Models.LeapValue()

            _mapping.TableId = table.id
            _mapping.FieldId = field.id
            _mapping.FileOrder = table.fileOrder
            _mapping.MappingType = ElriZa.Content.Contracts.Models.MappingType.JsPath
            If Not String.IsNullOrEmpty(selection.JsPath) Then
                _mapping.Mapping = selection.JsPath
            Else
                ' The file order passed here is the one read from the selected table a few lines
                ' above.
                _mapping.Mapping = BrilaTro.WordContentControls.WordContentControls.ReturnJSPath(table, field, _mapping.FileOrder, InsertPaneData.AuthToken, False, False)
            End If
            _mapping.DisplayName = _mapping.Mapping
            _mapping.DataType = field.dataType
        End If
    End Sub

    Private Sub ucJsPathList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _logger.Debug("****ucJsPathList Load Event*****")
        LoadLoadingAnimation()
        ' Records the designer position of the search box. ShowChildTableDropDown treats this
        ' position as the layout with the child combo showing.
        m_SearchBoxPosition_ChildShowing = txtSearch.Top
    End Sub

    ''' <summary>
    ''' Loads the tables with m_bLoading set so no tree is built yet. Then SelectTable runs with the
    ''' cmbTables handler attached, so setting the combo text fills the child tables and the tree.
    ''' IsLoaded becomes true even when either step fails.
    ''' </summary>
    Public Sub InitializeUserControl()
        Try
            _mapping = New ElriZa.Content.Models.LeapValue()
            m_bLoading = True
            PopulateTables()
        Catch ex As Exception
            _logger.[Error](ex)
            Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            ' Runs in Finally, so this value is cleared and the loading indicator hidden whether
            ' or not PopulateTables succeeded.
            LEAPLegalAidDocument.CustomLegalAidAccountingXml = Nothing
            IsLoading(False)
        End Try

        m_bLoading = False

        ' A failure to reselect the table is only logged, not shown to the user.
        Try
            SelectTable()
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        _IsLoaded = True
    End Sub

    Private Sub LoadLoadingAnimation()
        Dim img As Image = My.Resources.ResourceManager.GetObject("ajax_loader")
        picLoadingAnimation.Image = img
        ' Centres the image in the parent's client area. For example, a 200x100 parent and a 32x32
        ' image give (100-16, 50-16) = (84, 34).
        picLoadingAnimation.Location = New System.Drawing.Point((picLoadingAnimation.Parent.ClientSize.Width / 2) - (img.Width / 2), (picLoadingAnimation.Parent.ClientSize.Height / 2) - (img.Height / 2))
        picLoadingAnimation.Refresh()
    End Sub

    Private Sub IsLoading(showLoading As Boolean)
        lblLoading.Visible = showLoading
        ' Refresh repaints at once, so the label appears before the slow work that follows on the
        ' same thread.
        lblLoading.Refresh()
        picLoadingAnimation.Visible = showLoading
    End Sub
    ''' <summary>
    ''' Takes tables from one of three sources. In ApiTables mode it uses the local API tables. In
    ''' Normal mode it reuses a list already supplied in InsertPaneData. Otherwise it runs a local
    ''' lookup that includes card relations only in Signature mode. Combo items are appended, not
    ''' cleared first.
    ''' </summary>
    Private Sub PopulateTables()
        If Mode = InsertFieldMode.ApiTables Then
            ZendaLio = My.Matters.LocalZendaLio.GetLocalApiTables(InsertPaneData.MatterGUID)
        ElseIf Mode = InsertFieldMode.Normal AndAlso InsertPaneData.ZendaLio IsNot Nothing Then
            ZendaLio = InsertPaneData.ZendaLio
        Else
            Dim includeCardRelations = Mode = InsertFieldMode.Signature
            ZendaLio = My.Matters.LocalZendaLio.GetLocalZendaLio(InsertPaneData.MatterGUID, InsertPaneData.IsLegalAccountingDocument, InsertPaneData.AccountingDataXML, includeCardRelations, InsertPaneData.CardRelations)
        End If

        If ZendaLio IsNot Nothing Then
            For Each oLeapTable In ZendaLio
                cmbTables.Items.Add(oLeapTable.tableName)
            Next
        End If
    End Sub
    Private Function GetSelectedTable() As LEAPTable
        ' Child combo indexes are one ahead of ChildZendaLio because of the blank first item.
        If cmbChildTables.SelectedIndex > 0 Then
            Return WordInsertFieldCommon.SelectTable(txtFileOrder, ChildZendaLio, cmbChildTables.SelectedIndex - 1)
        End If
        Return WordInsertFieldCommon.SelectTable(txtFileOrder, ZendaLio, cmbTables.SelectedIndex)
    End Function
    ''' <summary>
    ''' Rebuilds the tree for the selected table, applying the show-hidden flag and the search text.
    ''' It then reselects the mapped field and restores its file order, which also fires
    ''' txtFileOrder_TextChanged.
    ''' </summary>
    Private Sub PopulateFields(Optional sQueryText As String = "")
        Try
            If m_bLoading Then Return

            Dim oTable As LEAPTable = GetSelectedTable()

            WordInsertFieldCommon.PopulateFields_JS(InsertPaneData.AuthToken, Me.tvFields, oTable, chkShowHiddenFields.Checked, SEARCH_TEXT, sQueryText, Mode)

            If _mapping IsNot Nothing Then
                SelectFieldNode(_mapping.FieldId)
                Me.txtFileOrder.Text = _mapping.FileOrder
            End If

            If _mapping IsNot Nothing Then
                SelectFieldNode(_mapping.FieldId)
                Me.txtFileOrder.Text = _mapping.FileOrder
            End If
        Catch ex As Exception
            _logger.[Error](ex)
            Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub
#End Region
    Private Sub chkShowHiddenFields_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowHiddenFields.CheckedChanged
        ' Keeps the current search filter when the hidden-field toggle changes.
        PopulateFields(Me.txtSearch.Text)
    End Sub
    ''' <summary>
    ''' Keeps only numeric characters, so "1a2" becomes "12". Assigning Text raises this handler
    ''' again, but the second pass finds only digits and stops.
    ''' </summary>
    Private Sub txtFileOrder_TextChanged(sender As Object, e As EventArgs) Handles txtFileOrder.TextChanged
        Dim sValue As String = ""

        Try
            If Not Me.txtFileOrder.Text.All(Function(c) Char.IsNumber(c)) Then
                For i As Integer = 0 To Me.txtFileOrder.Text.Length - 1
                    If Char.IsNumber(Me.txtFileOrder.Text(i)) Then
                        sValue &= Me.txtFileOrder.Text(i)
                    End If
                Next

                Me.txtFileOrder.Text = sValue
            End If
        Catch ex As Exception
            _logger.[Error](ex)
        End Try
    End Sub
    ''' <summary>
    ''' An empty box becomes "1". The value is then written onto the first ZendaLio table named like
    ''' the cmbTables text, changing that shared table object. The handler exits when no table
    ''' matches.
    ''' </summary>
    Private Sub txtFileOrder_Leave(sender As Object, e As EventArgs) Handles txtFileOrder.Leave
        Dim oTable As LEAPTable = Nothing

        Try
            If String.IsNullOrEmpty(txtFileOrder.Text) Then
                txtFileOrder.Text = "1"
            End If

            oTable = (From oRecord As LEAPTable In ZendaLio Where oRecord.tableName = Me.cmbTables.Text).FirstOrDefault

            If IsNothing(oTable) Then Exit Sub

            oTable.fileOrder = txtFileOrder.Text
        Catch ex As Exception
            _logger.[Error](ex)
        End Try
    End Sub
    Private Sub tvFields_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvFields.NodeMouseDoubleClick
        RaiseEvent DoubleClickedField(sender)
    End Sub

    Private Sub tvFields_MouseUp(sender As Object, e As MouseEventArgs) Handles tvFields.MouseUp
        ' Only the right button raises RightClickedField. The point is in tree client coordinates.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim locationClicked As Point = New Point(e.X, e.Y)
            Dim clickedNode = tvFields.GetNodeAt(locationClicked)
            RaiseEvent RightClickedField(sender, clickedNode, locationClicked)
        End If
    End Sub

    ''' <summary>
    ''' Each keystroke stops and restarts the 500 ms timer, so the tree is only reloaded once typing
    ''' pauses. For example, typing three letters 200 ms apart gives one reload 500 ms after the
    ''' last letter.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        Try
            If Trim(Me.txtSearch.Text) = SEARCH_TEXT Then
                Exit Sub
            End If

            If m_bOnEnterLeave Then Exit Sub

            If IsNothing(m_oTimeSinceLastKeyPress) Then
                m_oTimeSinceLastKeyPress = New Timer()
            Else
                m_oTimeSinceLastKeyPress.Stop()
            End If

            With m_oTimeSinceLastKeyPress
                .Interval = 500
                .Start()
            End With
        Catch ex As Exception
            _logger.[Error](ex)
            Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub txtSearch_Enter(sender As Object, e As EventArgs) Handles txtSearch.Enter
        ' Clears the placeholder on focus. The flag stops this change from starting a search.
        If Me.txtSearch.Text = SEARCH_TEXT Then
            m_bOnEnterLeave = True

            With Me.txtSearch
                .Text = String.Empty
                .ForeColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.WindowText)
            End With

            m_bOnEnterLeave = False
        End If
    End Sub

    Private Sub txtSearch_Leave(sender As Object, e As EventArgs) Handles txtSearch.Leave
        ' Restores the grey placeholder when the box is left blank or holds only spaces.
        If Trim(Me.txtSearch.Text) = "" Then
            m_bOnEnterLeave = True

            With Me.txtSearch
                .Text = SEARCH_TEXT
                .ForeColor = System.Drawing.Color.Gray
            End With

            m_bOnEnterLeave = False
        End If
    End Sub

    Private Sub cmbTables_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTables.SelectedIndexChanged
        Try
            IsLoading(True)
            ' Child tables must be rebuilt first. Clearing cmbChildTables resets its selection, so
            ' GetSelectedTable falls back to the new parent table instead of a stale child.
            PopulateChildTables()
            PopulateFields(Me.txtSearch.Text.Trim)
            Me.tvFields.Select()
        Catch ex As Exception
            _logger.[Error](ex)
            Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            IsLoading(False)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting the blank first item (index 0) shows the parent table's fields again.
    ''' </summary>
    Private Sub cmbChildTables_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbChildTables.SelectedIndexChanged
        Try
            IsLoading(True)
            PopulateFields(Me.txtSearch.Text.Trim)
            Me.tvFields.Select()
        Catch ex As Exception
            _logger.[Error](ex)
            Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            IsLoading(False)
        End Try
    End Sub

    ''' <summary>
    ''' Only a table whose exact type is LocalLeapTable and that carries a card id gets child
    ''' tables. MatterCardId is preferred, and CardId is used when MatterCardId is empty. The card
    ''' id and table id select a card relation, whose children fill the combo after a blank first
    ''' item. In every other case the combo is hidden.
    ''' </summary>
    Private Sub PopulateChildTables()
        cmbChildTables.Items.Clear()
        ChildZendaLio.Clear()

        ' cmbTables items were added in ZendaLio order, so the combo index is the list index.
        Dim t = ZendaLio(cmbTables.SelectedIndex)
        Dim oTable As LocalLeapTable
        If t.GetType Is GetType(LocalLeapTable) Then
            oTable = CType(t, LocalLeapTable)
        Else
            HideChildTableDropDown()
            Return
        End If

        Dim tableCardId As String = IIf(String.IsNullOrEmpty(oTable.MatterCardId), oTable.CardId, oTable.MatterCardId)

        If String.IsNullOrEmpty(tableCardId) Then
            HideChildTableDropDown()
            Return
        End If


        Dim cardRelation As ElriZa.Services.CardRelation = GetCardRelation(oTable.id, tableCardId)
        If cardRelation Is Nothing Then
            HideChildTableDropDown()
            Return
        End If

        ChildZendaLio = GetChildTables(cardRelation)

        cmbChildTables.Items.Add(String.Empty)

        For Each oChildTable In ChildZendaLio
            cmbChildTables.Items.Add(oChildTable.tableName)
        Next

        ShowChildTableDropDown()

    End Sub

    ''' <summary>
    ''' Returns the first relation whose parent table id and parent card id both match, or Nothing
    ''' when none does.
    ''' </summary>
    Private Function GetCardRelation(tableId As String, matterCardIdOrRecordId As String)
        Return InsertPaneData.CardRelations _
            .FirstOrDefault(Function(r) r.ParentTableId = tableId And r.ParentMatterCardId = matterCardIdOrRecordId)
    End Function

    ''' <summary>
    ''' Maps each child card of the relation to the first LocalLeapTable with the same table id.
    ''' Definable children match on CardId, others on MatterCardId. Children with no match are
    ''' skipped, and the rest keep the relation's order.
    ''' </summary>
    Private Function GetChildTables(relation As ElriZa.Services.CardRelation) As IList(Of LEAPTable)
        Dim childTables As New List(Of LEAPTable)

        For Each childCardInfo As ElriZa.Services.ChildCardInfo In relation.ChildMatterCards
            Dim matchedTable = ZendaLio _
                .FirstOrDefault(Function(r)
                                    If r.GetType Is GetType(LocalLeapTable) Then
                                        If childCardInfo.IsDefinable Then
                                            Return CType(r, LocalLeapTable).CardId = childCardInfo.MatterCardId And r.id = childCardInfo.TableId
                                        Else
                                            Return CType(r, LocalLeapTable).MatterCardId = childCardInfo.MatterCardId And r.id = childCardInfo.TableId
                                        End If
                                    Else
                                        Return False
                                    End If

                                End Function)

            If matchedTable IsNot Nothing Then
                childTables.Add(matchedTable)
            End If
        Next

        Return childTables
    End Function

    ''' <summary>
    ''' Top of the search box with the child combo visible, captured in the Load handler.
    ''' </summary>
    Private m_SearchBoxPosition_ChildShowing As Integer

    ''' <summary>
    ''' Moves the search box, tree and checkbox down by the combo height plus margins, and shrinks
    ''' the tree by the same amount so its bottom edge stays put. The txtSearch.Top check stops a
    ''' second call from shifting the controls twice.
    ''' </summary>
    Private Sub ShowChildTableDropDown()
        If Not cmbChildTables.Visible Then
            cmbChildTables.Visible = True

            If Me.txtSearch.Top < m_SearchBoxPosition_ChildShowing Then

                Dim moveBy As Integer = cmbChildTables.Height + cmbChildTables.Margin.Bottom + txtSearch.Margin.Top
                With Me.txtSearch
                    .Top = .Top + moveBy
                End With

                With Me.tvFields
                    .Top = .Top + moveBy
                End With

                With Me.chkShowHiddenFields
                    .Top = .Top + moveBy
                End With

                With Me.tvFields
                    .Height = .Height - moveBy
                End With

            End If
        End If
    End Sub

    ''' <summary>
    ''' Shifts the controls back up by the same amount as ShowChildTableDropDown, for example 21 + 3
    ''' + 3 = 27 pixels. It also runs when the control itself is hidden, because then
    ''' cmbChildTables.Visible reads False even if it was set True.
    ''' </summary>
    Public Sub HideChildTableDropDown()
        Dim userControlNotVisible As Boolean = Not (Me.Visible)
        If cmbChildTables.Visible Or userControlNotVisible Then
            cmbChildTables.Visible = False

            Dim moveBy As Integer = cmbChildTables.Height + cmbChildTables.Margin.Bottom + txtSearch.Margin.Top

            With Me.txtSearch
                .Top = .Top - moveBy
            End With

            With Me.tvFields
                .Top = .Top - moveBy
            End With

            With Me.chkShowHiddenFields
                .Top = .Top - moveBy
            End With

            With Me.tvFields
                .Height = .Height + moveBy
            End With

        End If
    End Sub

    Private Sub m_oTimeSinceLastKeyPress_Tick(sender As Object, e As EventArgs) Handles m_oTimeSinceLastKeyPress.Tick
        Try
            ' Stopping first makes each pause in typing trigger one reload only.
            m_oTimeSinceLastKeyPress.Stop()

            PopulateFields(Me.txtSearch.Text.Trim)
        Catch ex As Exception
            _logger.[Error](ex)
            Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the shared helper load the node's children, using the current table name and file
    ''' order. Finally then ends any label edit, turns label editing off and puts back the node's
    ''' text from before the expansion.
    ''' </summary>
    Private Sub tvFields_BeforeExpand(sender As Object, e As TreeViewCancelEventArgs) Handles tvFields.BeforeExpand
        Dim node = e.Node
        Dim sNodeText = node.Text

        Try
            WordInsertFieldCommon.HandleTreeNodeExpand(tvFields, node, ZendaLio, cmbTables.Text, txtFileOrder.Text, InsertPaneData.AuthToken, InsertPaneData.MatterGUID)
        Catch ex As Exception
            _logger.[Error](ex)
            Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            node.EndEdit(True)
            tvFields.LabelEdit = False
            node.Text = sNodeText
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the cmbTables handler so that setting the combo text does not rebuild the child
    ''' list and the tree on its own. PopulateFields then runs once explicitly, and Finally
    ''' reattaches the handler even after an error.
    ''' </summary>
    Public Sub SelectField()
        If IsLoaded Then
            Try
                RemoveHandler cmbTables.SelectedIndexChanged, AddressOf cmbTables_SelectedIndexChanged
                m_bTableHandlerDetached = True

                SelectTable()
                PopulateFields()
            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Finally
                AddHandler cmbTables.SelectedIndexChanged, AddressOf cmbTables_SelectedIndexChanged
                m_bTableHandlerDetached = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A relative JS path selects the parent table by JsName1 and FileOrder, then the child table
    ''' by JsName2 and ChildIndex. If no parent matches, nothing is selected. Any other mapping
    ''' selects by table id and file order, then by DefaultTable, and finally falls back to the
    ''' first combo item. A Nothing mapping leaves the combos unchanged.
    ''' </summary>
    Private Sub SelectTable()
        Dim tableName As String = String.Empty

        If _mapping IsNot Nothing Then
            'Try and select by table by JSPath
            If RelativeJsPathParser.IsRelative(_mapping.Mapping) Then
                Dim pathParser As New RelativeJsPathParser(_mapping.Mapping)
                Dim childTable = FindTableByJsNameAndFileOrder(pathParser.JsName1, pathParser.FileOrder)
                If childTable IsNot Nothing Then
                    ' When the SelectedIndexChanged handler is attached, setting Text fills
                    ' ChildZendaLio through PopulateChildTables. GetChildTable below
                    ' reads that list.
                    cmbTables.Text = childTable.tableName
                    If m_bTableHandlerDetached Then PopulateChildTables()

                    Dim grandChildTable = GetChildTable(pathParser.JsName2, pathParser.ChildIndex)
                    cmbChildTables.Text = grandChildTable.tableName
                    Return
                End If
            Else
                'Try and select table by table id
                If Not String.IsNullOrEmpty(_mapping.TableId) Then
                    tableName = FindTableNameById(_mapping.TableId, _mapping.FileOrder)
                End If

                If String.IsNullOrWhiteSpace(tableName) AndAlso Not String.IsNullOrEmpty(DefaultTable) Then
                    tableName = FindTableNameById(DefaultTable, DefaultTableFileOrder)
                End If

                If Not String.IsNullOrWhiteSpace(tableName) Then
                    cmbTables.Text = tableName
                Else
                    ' Reached when neither the mapped table nor the default table is in ZendaLio.
                    cmbTables.SelectedIndex = 0
                End If
                If m_bTableHandlerDetached Then PopulateChildTables()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the childIndex-th LocalLeapTable whose JSName matches, ignoring case, or Nothing
    ''' when the index is out of range. For example, two child tables named Contact and index "1"
    ''' give the second one.
    ''' </summary>
    Private Function GetChildTable(childJsName As String, childIndex As String) As LocalLeapTable
        Return ChildZendaLio.Where(Function(t)
                                         If t.GetType Is GetType(LocalLeapTable) Then
                                             Return CType(t, LocalLeapTable).JSName.ToLower = childJsName.ToLower
                                         Else
                                             Return False
                                         End If
                                     End Function).ElementAtOrDefault(childIndex)
    End Function

    ''' <summary>
    ''' JSName is compared ignoring case, but fileOrder must match as the exact string, so "1" and
    ''' "01" differ.
    ''' </summary>
    Private Function FindTableByJsNameAndFileOrder(jsName As String, fileOrderId As String) As LocalLeapTable
        Return ZendaLio.FirstOrDefault(Function(x)
                                             If x.GetType Is GetType(LocalLeapTable) Then
                                                 Return CType(x, LocalLeapTable).JSName.ToLower = jsName.ToLower And x.fileOrder = fileOrderId
                                             Else
                                                 Return False
                                             End If
                                         End Function)
    End Function

    ''' <summary>
    ''' Returns an empty string when there is no match, which SelectTable treats as a cue to try the
    ''' next fallback.
    ''' </summary>
    Private Function FindTableNameById(tableId As String, fileOrderId As String) As String
        Dim table = ZendaLio.FirstOrDefault(Function(x) x.id = tableId And x.fileOrder = fileOrderId)
        If table IsNot Nothing Then
            Return table.tableName
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Searches only the root nodes, and the first node whose AlbeRel id matches becomes the
    ''' selection. Nodes whose Tag is Nothing are skipped.
    ''' </summary>
    Private Sub SelectFieldNode(fieldId As String)
        Dim field As AlbeRel

        For Each oTreeNode As TreeNode In Me.tvFields.Nodes
            field = oTreeNode.Tag

            If field IsNot Nothing Then
                If field.id = fieldId Then
                    Me.tvFields.SelectedNode = oTreeNode
                    Exit Sub
                End If
            End If
        Next
    End Sub

    Private Sub txtSearch_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtSearch.KeyPress
    End Sub
    ''' <summary>
    ''' Raised with the control as sender, not the tree.
    ''' </summary>
    Private Sub tvFields_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvFields.AfterSelect
        RaiseEvent SelectedFieldChanged(Me, e)
    End Sub

    ''' <summary>
    ''' A selected node in an unfocused tree is painted with the system highlight colours, so the
    ''' selection stays visible after focus moves away. All other nodes use default drawing.
    ''' </summary>
    Private Sub tvFields_DrawNode(sender As Object, e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles tvFields.DrawNode
        If e.Node Is Nothing = False Then
            Dim nodeIsSelected As Boolean = (e.State And TreeNodeStates.Selected) = TreeNodeStates.Selected
            Dim treeViewIsNotInFocus As Boolean = Not (e.Node.TreeView.Focused)

            If nodeIsSelected AndAlso treeViewIsNotInFocus Then
                Dim drawFont = If(e.Node.NodeFont, e.Node.TreeView.Font)
                e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds)
                TextRenderer.DrawText(e.Graphics, e.Node.Text, drawFont, e.Bounds, SystemColors.HighlightText, TextFormatFlags.[Default])
            Else
                e.DrawDefault = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Nodes that have a parent are "tablefield" and carry the parent's Tag, while root nodes are
    ''' "alberel". ParentTable is set only when a real child table is selected, and JsPath is built
    ''' only for a root field in that case.
    ''' </summary>
    Public ReadOnly Property SelectedField As SelectedFieldInfo
        Get
            If tvFields.SelectedNode Is Nothing Then
                Return Nothing
            Else
                Dim selection = New SelectedFieldInfo()

                If tvFields.SelectedNode.Parent IsNot Nothing Then
                    selection.ParentNodeTag = tvFields.SelectedNode.Parent.Tag
                    selection.SelectedNodeTag = tvFields.SelectedNode.Tag
                    selection.FieldType = "tablefield"

                Else
                    selection.ParentNodeTag = Nothing
                    selection.SelectedNodeTag = tvFields.SelectedNode.Tag
                    selection.FieldType = "alberel"
                End If

                selection.SelectedTable = GetSelectedTable()

                If cmbChildTables.SelectedIndex > 0 Then
                    selection.ParentTable = WordInsertFieldCommon.SelectTable(txtFileOrder, ZendaLio, cmbTables.SelectedIndex)
                Else
                    selection.ParentTable = Nothing
                End If

                If selection.ParentTable IsNot Nothing AndAlso selection.FieldType = "alberel" Then
                    Dim parentTable = CType(selection.ParentTable, LocalLeapTable)
                    Dim childTable = CType(selection.SelectedTable, LocalLeapTable)
                    Dim fieldJsName As String = CType(selection.SelectedNodeTag, AlbeRel).propertyName

                    'MAPPING FORMAT MUST MATCH WITH ValbeLio ON SERVER TO SHARE THESE FORMATS FOR SIGNING FORMS
                    Dim selectedChildIndex As Integer = GetChildIndex(childTable)
                    ' Builds a path such as matter.xList[1].yList[0].firstName, where x and y are
                    ' the camel-cased JSName values of the parent and child tables. A parent
                    ' fileOrder of "2" becomes list index 1, because file order is 1-based and the
                    ' list index is 0-based. This path must keep the format ValbeLio uses on the
                    ' server.
                    selection.JsPath = $"matter.{parentTable.JSName.ToCamelCase}List[{CInt(parentTable.fileOrder) - 1}].{childTable.JSName.ToCamelCase}List[{selectedChildIndex}].{fieldJsName}"
                End If

                ' This swap happens after JsPath is built, so the path keeps the original table
                ' while GetMapping reads id and file order from the replacement.
                If selection.SelectedTable.id = CARD_TABLEID Then
                    selection.SelectedTable = My.Matters.LocalZendaLio.GetDefaultTable()
                End If

                Return selection
            End If
        End Get
    End Property

    ''' <summary>
    ''' Position of childTable among the ChildZendaLio entries with the same id, or -1 when none has
    ''' its fileOrder. For example, entries with file orders "1", "2" and "3" and a childTable with
    ''' "2" give 1. GetChildTable reads this index back while filtering by JSName instead.
    ''' </summary>
    Private Function GetChildIndex(childTable As LocalLeapTable)
        Return ChildZendaLio.Where(Function(t) t.id = childTable.id).ToList().FindIndex(Function(t) t.fileOrder = childTable.fileOrder)
    End Function

End Class
