' Supports the question editor's tree of questions and groups and its grid of answer choices, and
' inserts a selected question into the Word document as a field content control. Inserting by
' double click or by the context menu runs through CreateAlbeRelFromAsk. Duplicating and pasting
' both go through DuplicateOrPasteAsk, which adds a tree node, loads the copy into the editor,
' saves it and then reports unresolved references. HasMissingDependencies fills the shared
' _MissingQuestions and _MissingFunctions dictionaries, and ShowDependencyErrors reads and then
' clears them, so the check must run before the report. Drag handlers track the drop position in
' fields that persist between repeated DragOver events.
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Content.Models
Imports ElriZa.Content.Repository
Imports ElriZa.Services
Imports ElriZa.Services.ContentControls
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Microsoft.Office.Interop
Imports Newtonsoft.Json

Partial Friend Class ucInsertAskView
    Inherits System.Windows.Forms.UserControl


    Private Sub dgvChoices_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles dgvChoices.CurrentCellDirtyStateChanged
        ' This event handler, handle issue with first click/mouse down to select check/uncheck in the checkbox, which is 
        ' otherwise commits only on mouse-up or mouse-out.
        If TypeOf Me.dgvChoices.CurrentCell Is DataGridViewCheckBoxCell And dgvChoices.IsCurrentCellDirty Then
            ' Committing at once means the new check state is already in the cell when
            ' CellContentClick and other handlers read it.
            dgvChoices.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    'Create LEAP Field From an Ask
    Private Sub CreateAlbeRelFromAsk(ask As LeapAsk, insertAsCheckbox As Boolean, op As LeapValueOps)
        ' The BrilaTroException and Exception handlers are ordered so that expected messages are
        ' shown as such and all other errors get the generic insert failure text.
        Try
            'Disabled context menu items on locked document/Field
            If Not WordContentControls.WordContentControls.CheckContentControlsCompatibility(_TalveRex) Then
                ' If the compatibility check fails, the method returns without a message or an
                ' exception, so nothing is inserted.
                Return
            End If

            ' An ask without an Id has never been saved, and its Id is needed below to build the
            ' field key.
            If String.IsNullOrEmpty(ask.Id) Then
                Throw New BrilaTroException("Please save this question before inserting it as a field into the document.")
            End If

            Dim fieldCCService = ServiceLocator.Resolve(Of IAlbeRelContentControlService)()
            ' YesNo asks are inserted as check boxes only from the checkbox menu; double click and
            ' Insert always pass False and therefore produce a text control.
            Dim fieldCCType = If(insertAsCheckbox, ContentControlType.CheckBox, ContentControlType.Text)

            ' The control is inserted before the document data is ensured, and the returned
            ' control is passed on to the update-list step at the end.
            Dim cc As Word.ContentControl = fieldCCService.InsertField(_TalveRex.GetTalveRexumentInfo(), ask, op, fieldCCType)

            Dim docInfo = _TalveRex.GetTalveRexumentInfo()
            _customXmlService.EnsureDocumentHasTalveRexumentData(docInfo)

            ' Each field is keyed by the ask's Id with a prefix; for example, Id "abc" gives
            ' "LEAPAsk/abc".
            Dim fieldNames As New List(Of String) From
                {
                    $"LEAPAsk/{ask.Id}"
                }
            _customXmlService.UpdateFields(docInfo, fieldNames, False)

            ' Perform AlbeRel Update List
            WordInsertFieldCommon.UpdateIfFieldUpdateList(docInfo, cc)

        Catch ex As BrilaTroException
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, $"Unable to insert this question as a field")
        End Try
    End Sub

    Private Sub tvAsks_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvAsks.NodeMouseDoubleClick
        Try
            ' Only a double click on the label inserts a field, so double clicking the expand
            ' glyph or the indent only toggles the node.
            If tvAsks.HitTest(e.Location).Location = TreeViewHitTestLocations.Label Then
                Dim nodeTag = CType(e.Node.Tag, NodeTag)
                If nodeTag.Type = QuestionNodeTypes.Question Then
                    Dim ask = CType(nodeTag.Item, LeapAsk)
                    ' Op 0 and False give a plain text field with the default value operation.
                    CreateAlbeRelFromAsk(ask, False, 0)
                End If
            End If
        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub dgvChoices_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvChoices.RowValidating
        ' The grid's placeholder row for new entries is skipped, so an empty trailing row never
        ' blocks leaving the grid.
        If dgvChoices.Rows(e.RowIndex) Is Nothing OrElse dgvChoices.Rows(e.RowIndex).IsNewRow Then Return
        If String.IsNullOrWhiteSpace(CType(dgvChoices.Rows(e.RowIndex).Cells(0).FormattedValue, String)) Then
            ' Cancelling keeps focus in the invalid row until the first cell has non-blank text;
            ' the error text is cleared again once it is valid.
            e.Cancel = True
            dgvChoices.Rows(e.RowIndex).Cells(0).ErrorText = "Choice Text is required"
        Else
            dgvChoices.Rows(e.RowIndex).Cells(0).ErrorText = String.Empty
        End If
    End Sub

    ' Uncheck all other checkboxes when the "single selection only" radiobutton is selected
    Private Sub dgvChoices_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvChoices.CellContentClick
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso TypeOf dgvChoices.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
            Dim check = CType(Me.dgvChoices.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewCheckBoxCell)
            ' EditingCellFormattedValue gives the check state that the click has just produced,
            ' not the value stored before it.
            Dim currentChecked = CType(check.EditingCellFormattedValue, Boolean)

            If rbSingle.Checked Then
                ' Only a newly checked box clears the others; unchecking leaves the remaining rows
                ' untouched, so zero checked rows is allowed.
                If currentChecked Then
                    For Each row As DataGridViewRow In Me.dgvChoices.Rows
                        If row.Index <> e.RowIndex Then
                            row.Cells(e.ColumnIndex).Value = check.FalseValue
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    Private Sub tvAsks_MouseUp(sender As Object, e As MouseEventArgs) Handles tvAsks.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim pt = New Point(e.X, e.Y)
            Dim node As TreeNode = tvAsks.GetNodeAt(pt)

            'Disable context menus for mapped questions
            If Not node Is Nothing AndAlso CType(node.Tag, NodeTag).Type = QuestionNodeTypes.Question Then
                menuDelete.Visible = True
                menuDuplicate.Visible = True
                menuInsert.Visible = True
                menuCopy.Visible = True
                ' Paste is offered only when the clipboard holds data under the same format name
                ' that menuCopy writes.
                menuPaste.Visible = Clipboard.ContainsData(XmlConverterFactory.LeapAsksConfig.ElementName)
                Dim ask = CType(CType(node.Tag, NodeTag).Item, LeapAsk)
                ' Insert as checkbox is offered only for YesNo asks; IsEmpty and IsNotEmpty are
                ' offered for every other ask except those whose answer type is Object.
                Dim isCheckbox As Boolean = If(ask Is Nothing, False, ask.UIType = LeapAskUIType.YesNo)
                menuInsertAsCheckbox.Visible = isCheckbox
                Dim isText As Boolean = If(ask Is Nothing, False, ask.UIType <> LeapAskUIType.YesNo AndAlso ask.AnswerType <> LeapAskAnswerType.[Object])
                menuInsertAsIsEmpty.Visible = isText
                menuInsertAsIsNotEmpty.Visible = isText
                ' The node is selected before the menu opens because the menu commands act on
                ' tvAsks.SelectedNode, not on the clicked point.
                tvAsks.SelectedNode = node
                menu.Show(DirectCast(sender, Control), pt)
            Else
                Dim isPaste As Boolean = Clipboard.ContainsData(XmlConverterFactory.LeapAsksConfig.ElementName)
                menuPaste.Visible = isPaste
                menuDelete.Visible = False
                menuDuplicate.Visible = False
                menuInsert.Visible = False
                menuInsertAsIsEmpty.Visible = False
                menuInsertAsIsNotEmpty.Visible = False
                menuCopy.Visible = False
                menuInsertAsCheckbox.Visible = False
                If node IsNot Nothing Then tvAsks.SelectedNode = node
                ' With nothing on the clipboard no command would be visible, so the menu is not
                ' shown at all.
                If isPaste Then menu.Show(DirectCast(tvAsks, Control), pt)
            End If
        End If
    End Sub

    Private Sub menuInsert_Click(sender As System.Object, e As System.EventArgs) Handles menuInsert.Click
        Try
            ' The selected node is assumed to be a question, which tvAsks_MouseUp guarantees by
            ' showing Insert only for question nodes.
            Dim ask = CType(CType(tvAsks.SelectedNode.Tag, NodeTag).Item, LeapAsk)
            CreateAlbeRelFromAsk(ask, False, 0)
        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub menuDelete_Click(sender As Object, e As EventArgs) Handles menuDelete.Click
        DeleteAskOrGroup()
    End Sub

    Private Sub menuDuplicate_Click(sender As Object, e As EventArgs) Handles menuDuplicate.Click
        Try
            Dim nodeTag As NodeTag = CType(tvAsks.SelectedNode.Tag, NodeTag)
            If nodeTag IsNot Nothing Then
                Dim ask As LeapAsk = CType(nodeTag.Item, LeapAsk)
                ' An unsaved ask has no Id, and DuplicateOrPasteAsk matches existing asks by Id.
                If String.IsNullOrEmpty(ask.Id) Then
                    Throw New ApplicationException("Please save this question before duplicating it.")
                End If
                ' CanChangeCurrentItem is checked before the copy replaces the item loaded in the
                ' editor.
                If CanChangeCurrentItem() Then
                    DuplicateAsk(ask)
                End If
            End If
        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub DuplicateAsk(askToCopy As LeapAsk)
        DuplicateOrPasteAsk(askToCopy, False)
    End Sub

    Private Sub PasteAsk(askToCopy As LeapAsk)
        If CanChangeCurrentItem() Then
            DuplicateOrPasteAsk(askToCopy, True)
        End If
    End Sub

    Private Sub DuplicateOrPasteAsk(askToCopy As LeapAsk, promptConfirmation As Boolean)
        ' When duplicating, the ask always comes from _LeapAskList, so dup is found; a pasted ask
        ' from elsewhere may have no match.
        Dim dup As LeapAsk = _LeapAskList.FirstOrDefault(Function(a) a.Id = askToCopy.Id)

        ' The confirmation is asked only when pasting and only when the Id already exists;
        ' duplicating never prompts.
        If dup IsNot Nothing AndAlso promptConfirmation AndAlso MessageBox.Show($"Question with the same ID ({dup.Id}) already exists. Do you want to make a copy?", "Question already exists", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then Return

        ' The Boolean tells Copy whether the Id clashes with an existing ask.
        Dim copy As LeapAsk = askToCopy.Copy(dup IsNot Nothing)

        ' The name is made unique against the list before the copy is added to it, so the copy is
        ' never compared with itself.
        copy.Name = UniqueNaming.MakeNameUnique(copy.Name, (From a As LeapAsk In _LeapAskList
                                                            Select a.Name).ToList())
        ' The node is added next to the current selection, which sets the group and position that
        ' are read back below.
        AddNewAskNode(copy)
        HighlightCurrentNode()
        LoadItem(copy)
        SetToEditMode()
        txtName.SelectAll()
        txtName.Focus()

        ' Dependencies are checked against the source ask while _LeapAskList still lacks the copy;
        ' a paste from another document can reference questions or calculations that do not exist
        ' here.
        If HasMissingDependencies(askToCopy) Then
            ShowDependencyErrors()
        End If

        ' The save index is taken from the node's place in the tree after insertion, so tree order
        ' and stored order stay aligned.
        Dim newIndex As Integer = GetQuestionIndex(tvAsks.SelectedNode)
        _LeapAskService.AddOrUpdate(copy, newIndex)
        UpdateGroupsOrder(copy)
        WordInsertFieldCommon.AddTalveRexumentData(_TalveRex)
        ' The copy joins the in-memory list last, after saving and regrouping.
        _LeapAskList.Add(copy)
    End Sub

    Private Function HasMissingDependencies(ask As LeapAsk) As Boolean
        ' Each unresolved reference adds one, so the result is True when at least one prompt
        ' parameter, condition or default answer is unresolved.
        Dim missingDependencies As Integer = 0
        ' The function list is loaded from the document only the first time a calculation mapping
        ' is met, and stays Nothing if none are.
        Dim functionList As List(Of LeapFunction) = Nothing

        ' Both dictionaries are reset so each check reports only this ask; ShowDependencyErrors
        ' reads them afterwards.
        _MissingQuestions.Clear()
        _MissingFunctions.Clear()

        ' Check mapped dependencies in the prompt parameters
        For Each prompt In ask.PromptParameters
            If prompt.MappingType = MappingType.Question Then
                If _LeapAskList.FirstOrDefault(Function(item) prompt.MappingValue.Mapping = item.Id) Is Nothing Then
                    ' The dictionary is keyed by parameter name, and Dictionary.Add throws if the
                    ' same key is added twice in one check.
                    _MissingQuestions.Add(prompt.ParameterName, prompt.MappingValue.DisplayName)
                    missingDependencies += 1
                End If
            ElseIf prompt.MappingType = MappingType.Calculation Then
                If functionList Is Nothing Then functionList = GetFunctionList()
                If functionList.FirstOrDefault(Function(item) prompt.MappingValue.Mapping = item.Id) Is Nothing Then
                    _MissingFunctions.Add(prompt.ParameterName, prompt.MappingValue.DisplayName)
                    missingDependencies += 1
                End If
            End If
        Next

        ' Check unmapped dependencies in the condition and defaultanswer
        If ask.Condition IsNot Nothing AndAlso ask.Condition.MappingType <> MappingType.Value Then
            If CheckForMissingDependency(functionList, ask.Condition, "Condition") Then
                missingDependencies += 1
            End If
        End If

        If ask.DefaultTextAnswer IsNot Nothing AndAlso ask.DefaultTextAnswer.MappingType <> MappingType.Value Then
            If CheckForMissingDependency(functionList, ask.DefaultTextAnswer, "DefaultAnswer") Then
                missingDependencies += 1
            End If
        End If

        Return missingDependencies > 0
    End Function

    ''' <summary>
    ''' The objectName becomes the dictionary key, so a missing condition calculation is reported as
    ''' referenced by 'Condition'.
    ''' </summary>
    Private Function CheckForMissingDependency(functionList As List(Of LeapFunction), mapping As LeapValue, objectName As String) As Boolean
        If mapping.MappingType = MappingType.Calculation Then
            ' The list is assigned to the local parameter, so a list loaded here is not seen by
            ' the caller.
            If functionList Is Nothing Then functionList = GetFunctionList()
            If functionList.FirstOrDefault(Function(item) mapping.Mapping = item.Id) Is Nothing Then
                _MissingFunctions.Add(objectName, mapping.DisplayName)
                Return True
            End If
        ElseIf mapping.MappingType = MappingType.Question Then
            If _LeapAskList.FirstOrDefault(Function(item) mapping.Mapping = item.Id) Is Nothing Then
                _MissingQuestions.Add(objectName, mapping.DisplayName)
                Return True
            End If
        End If

        Return False
    End Function

    Private Function GetFunctionList() As List(Of LeapFunction)
        ' The repository reads from the current Word document's data store, so the functions found
        ' are those saved in this document.
        Dim functionRepository As IRepository(Of LeapFunction) = New EntityRepository(Of LeapFunction, WordDocumentDataStore)(XmlConverterFactory.GetXmlConverter(Of LeapFunction), New WordDocumentDataStore(_TalveRex.WordDocument))
        Return New ElriZa.Content.LeapFunctionService(functionRepository).getFunctions()
    End Function

    Public Sub ShowDependencyErrors()
        ' The Prompt Parameters tab is brought forward because most references being reported come
        ' from there.
        TabControl1.SelectedTab = tpPromptParameters
        Dim missingCalculationsErrMessage = BuildMissingDependencyErrorMessage(_MissingFunctions, "calculation")
        Dim missingQuestionsErrMessage = BuildMissingDependencyErrorMessage(_MissingQuestions, "question")
        ' When both lists have entries, the calculation message comes first, followed by the
        ' question message on a new line; otherwise only the question message, possibly empty, is
        ' shown.
        Dim errMessage = If(Not String.IsNullOrEmpty(missingCalculationsErrMessage), missingCalculationsErrMessage & vbCrLf & missingQuestionsErrMessage, missingQuestionsErrMessage)
        MessageBox.Show($"{errMessage}{vbCrLf}", "Missing Dependencies", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ' Clearing here means a later report cannot repeat these entries without a new
        ' HasMissingDependencies call.
        _MissingFunctions.Clear()
        _MissingQuestions.Clear()
    End Sub

    Private Function BuildMissingDependencyErrorMessage(missingDependenciesList As Dictionary(Of String, String), type As String) As String
        Dim errMessage As String = String.Empty
        If missingDependenciesList.Count > 0 Then
            ' One entry gives a single sentence, for example {"Rate": "TaxCalc"} with
            ' "calculation" gives "Cannot find calculation 'TaxCalc' referenced by 'Rate'"; two or
            ' more give a heading and one line per entry.
            If missingDependenciesList.Count > 1 Then
                errMessage = $"Cannot find the following {type}s" & vbCrLf & vbCrLf
                For Each item In missingDependenciesList
                    errMessage &= $"'{item.Value}' (referenced by '{item.Key}')" & vbCrLf
                Next
            Else
                errMessage = $"Cannot find {type} '{missingDependenciesList.Values(0)}' referenced by '{missingDependenciesList.Keys(0)}'" & vbCrLf
            End If
        End If
        Return errMessage
    End Function

    Private Sub AddNewAskGroupNode(ByVal group As LeapAskGroup)
        Try
            ' The flag suppresses the editor's selection handling while nodes are inserted and
            ' selected programmatically; Finally resets it even if insertion fails.
            _DisableSelectEvent = True
            Dim node = ConvertToTreeNode(group)
            tvAsks.BeginUpdate()
            If tvAsks.SelectedNode IsNot Nothing Then
                ' Groups are kept at the root: the new group goes right after the selected group,
                ' or after the group that holds the selected question.
                Dim parent = If(tvAsks.SelectedNode.Level = 0, tvAsks.SelectedNode, tvAsks.SelectedNode.Parent)
                tvAsks.Nodes.Insert(parent.Index + 1, node)
            Else
                tvAsks.Nodes.Add(node)
            End If
            tvAsks.EndUpdate()
            tvAsks.SelectedNode = node
        Finally
            _DisableSelectEvent = False
        End Try
    End Sub

    Private Sub AddNewAskNode(ask As LeapAsk)
        Try
            _DisableSelectEvent = True
            Dim node As TreeNode = ConvertToTreeNode(ask)
            tvAsks.BeginUpdate()
            ' Selected root question: insert after it at root. Selected question in a group:
            ' insert after it in the same group. Selected group: append to that group. Nothing
            ' selected: append at root.
            If (tvAsks.SelectedNode IsNot Nothing) Then
                If CType(tvAsks.SelectedNode.Tag, NodeTag).Type = QuestionNodeTypes.Question Then
                    Dim index As Integer = tvAsks.SelectedNode.Index + 1
                    If tvAsks.SelectedNode.Level = 0 Then
                        tvAsks.Nodes.Insert(index, node)
                    Else
                        Dim parent As TreeNode = tvAsks.SelectedNode.Parent
                        CreateNewChildAskNode(parent, ask, node, index)
                    End If
                Else
                    CreateNewChildAskNode(tvAsks.SelectedNode, ask, node, -1)
                End If
            Else
                tvAsks.Nodes.Add(node)
            End If
            tvAsks.EndUpdate()
            ' Selecting the new node makes it the reference point for GetQuestionIndex and the
            ' editor.
            tvAsks.SelectedNode = node
        Finally
            _DisableSelectEvent = False
        End Try
    End Sub

    Sub CreateNewChildAskNode(ByVal groupNode As TreeNode, ask As LeapAsk, node As TreeNode, Optional index As Integer = -1)
        Dim Group As LeapAskGroup = CType(CType(groupNode.Tag, NodeTag).Item, LeapAskGroup)
        ' The ask's GroupId is set from the group node's tag, so the model matches where the node
        ' is placed in the tree.
        ask.GroupId = group.Id
        ' An index of -1 appends the node at the end of the group; any other value inserts it at
        ' that position.
        If index <> -1 Then
            groupNode.Nodes.Insert(index, node)
        Else
            groupNode.Nodes.Add(node)
        End If
    End Sub

    Private Sub menuCopy_Click(sender As Object, e As EventArgs) Handles menuCopy.Click
        Try
            Dim askTag As NodeTag = CType(tvAsks.SelectedNode.Tag, NodeTag)
            If askTag IsNot Nothing Then
                Dim ask As LeapAsk = CType(askTag.Item, LeapAsk)
                ' Only saved asks can be copied, because paste matches by Id.
                If String.IsNullOrEmpty(ask.Id) Then
                    Throw New BrilaTroException("Please save this question before copying it.")
                End If
                Dim config = XmlConverterFactory.LeapAsksConfig
                ' The ask is serialized as JSON and stored under the format name that the paste
                ' check and menuPaste read.
                Dim askXml = JsonConvert.SerializeObject(ask)
                Clipboard.SetData(config.ElementName, askXml)
            End If
        Catch ex As BrilaTroException
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub menuPaste_Click(sender As Object, e As EventArgs) Handles menuPaste.Click
        Dim config = XmlConverterFactory.LeapAsksConfig.ElementName
        If Clipboard.ContainsData(config) Then
            Dim askXml As String = CStr(Clipboard.GetData(config))
            ' The pasted ask keeps its original Id; DuplicateOrPasteAsk decides whether it
            ' clashes.
            Dim ask As LeapAsk = JsonConvert.DeserializeObject(Of LeapAsk)(askXml)
            PasteAsk(ask)
        End If
    End Sub

    Private Sub tvAsks_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles tvAsks.ItemDrag
        ' The dragged node is selected first so it stays highlighted during the drag.
        tvAsks.SelectedNode = CType(e.Item, TreeNode)
        DoDragDrop(e.Item, DragDropEffects.Move)
    End Sub

    Private Sub tvAsks_DragEnter(sender As Object, e As DragEventArgs) Handles tvAsks.DragEnter
        ' Only drags carrying a TreeNode are accepted, so drags from outside the tree show the
        ' no-drop cursor.
        e.Effect = If(e.Data.GetDataPresent(GetType(TreeNode)), DragDropEffects.Move, DragDropEffects.None)
    End Sub

    Private Sub tvAsks_DragOver(sender As Object, e As DragEventArgs) Handles tvAsks.DragOver
        _logger.Debug($"DragOver event")
        Dim nodeToMove As TreeNode = CType(e.Data.GetData(GetType(TreeNode)), TreeNode)
        If nodeToMove Is Nothing Then
            e.Effect = DragDropEffects.None
            Return
        End If
        ' Drag coordinates are screen based and must be converted before hit-testing nodes.
        Dim mousepoint As Point = tvAsks.PointToClient(New Point(e.X, e.Y))

        ' The tree scrolls while the pointer is within 20 pixels of its bottom or top edge, so
        ' off-screen targets can be reached.
        If mousepoint.Y + 20 > tvAsks.Height Then
            'scroll down a little bit
            Tools.WindowsAPI.WindowsAPI.SendMessage(tvAsks.Handle, &H115, 1, 0)
        ElseIf mousepoint.Y < 20 Then
            'scroll up a little bit
            Tools.WindowsAPI.WindowsAPI.SendMessage(tvAsks.Handle, &H115, 0, 0)
        End If

        Dim nodeToBeDisplace = tvAsks.GetNodeAt(mousepoint)
        ' Hovering the dragged node over itself draws no target line.
        If nodeToBeDisplace IsNot Nothing AndAlso nodeToBeDisplace IsNot nodeToMove Then
            If CType(nodeToBeDisplace.Tag, NodeTag).Type = QuestionNodeTypes.Question Then
                DragOverQuestion(nodeToMove, nodeToBeDisplace, mousepoint)
            Else
                DragOverGroup(nodeToMove, nodeToBeDisplace, mousepoint)
            End If
        End If
    End Sub

    Private Sub DragOverQuestion(nodeToMove As TreeNode, nodeToBeDisplace As TreeNode, mousepoint As Point)
        Dim nodeTag As NodeTag = CType(nodeToMove.Tag, NodeTag)
        ' A group may not be dropped beside a question inside a group, which keeps groups at the
        ' root level.
        If nodeToBeDisplace.Level > 0 AndAlso nodeTag.Type = QuestionNodeTypes.Group Then
            Return
        End If
        ' A node split at mid-height: with Top 40 and Height 18, Bottom is 58 and the boundary is
        ' 49, so a pointer at Y 52 means a drop after it.
        Dim boundary = nodeToBeDisplace.Bounds.Bottom - nodeToBeDisplace.Bounds.Height \ 2
        Dim moveAfter As Boolean = mousepoint.Y >= boundary

        If moveAfter Then
            _DragDropMoveLocationMode = DragDropLocationMode.MoveAfterQuestion
        Else
            _DragDropMoveLocationMode = DragDropLocationMode.MoveBeforeQuestion
        End If
        ' The line position is the sibling index the node would take, so hovering the lower half
        ' of node 3 gives 4.
        Dim lineposition As Integer = If(moveAfter, nodeToBeDisplace.Index + 1, nodeToBeDisplace.Index)

        ' DragOver fires repeatedly; the line is erased and redrawn only when the position
        ' changes, which avoids constant repainting.
        If _prevDropDestinationLinePosition <> lineposition Then
            _prevDropDestinationLinePosition = lineposition
            'erase previous target line
            Me.Refresh()
            If moveAfter Then
                'draw new line
                DrawDropDestinationLineOnBottom(nodeToBeDisplace)
            Else
                DrawDropDestinationLineOnTop(nodeToBeDisplace)
            End If
        End If
    End Sub

    Private Function GetMoveLocationMode(nodeToMove As TreeNode, nodeToBeDisplace As TreeNode, mousepoint As Point) As String
        Dim moveLocationMode As DragDropLocationMode
        ' A question dropped on a group uses fifths of the node's height: Top 100, Height 20 gives
        ' 104 and 116; Y 110 goes inside, Y 118 after, Y 102 before, and Y exactly 116 before.
        If CType(nodeToMove.Tag, NodeTag).Type = QuestionNodeTypes.Question Then
            Dim boundaryAfter = nodeToBeDisplace.Bounds.Bottom - nodeToBeDisplace.Bounds.Height \ 5
            Dim boundaryBefore = nodeToBeDisplace.Bounds.Top + nodeToBeDisplace.Bounds.Height \ 5
            _logger.Debug($"GetMoveLocationMode() - nodeToBeDisplace.Bounds>> H:{nodeToBeDisplace.Bounds.Height}, Top:{nodeToBeDisplace.Bounds.Top}, Bottom:{nodeToBeDisplace.Bounds.Bottom}")
            _logger.Debug($"GetMoveLocationMode() - nodeToBeDisplace: {nodeToBeDisplace.Text}, low:{boundaryAfter}, high:{boundaryBefore}, mousepoint.Y :{mousepoint.Y}")
            If mousepoint.Y < boundaryAfter AndAlso mousepoint.Y > boundaryBefore Then
                moveLocationMode = DragDropLocationMode.MoveInsideGroup
            ElseIf mousepoint.Y > boundaryAfter Then
                moveLocationMode = DragDropLocationMode.MoveAfterGroup
            Else
                moveLocationMode = DragDropLocationMode.MoveBeforeGroup
            End If
        Else
            ' A group dropped on a group has no inside zone and is placed before or after by the
            ' node's midpoint.
            Dim boundary = nodeToBeDisplace.Bounds.Bottom - nodeToBeDisplace.Bounds.Height \ 2
            If mousepoint.Y < boundary Then
                moveLocationMode = DragDropLocationMode.MoveBeforeGroup
            Else
                moveLocationMode = DragDropLocationMode.MoveAfterGroup
            End If
        End If
        _logger.Debug($"GetMoveLocationMode() - moveLocationMode: {moveLocationMode}")
        Return moveLocationMode
    End Function

End Class
