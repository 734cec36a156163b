' Handles the asks tree's drag-and-drop reordering, the prompt-parameter grid, the header editor
' and several edit-pane toggles of the insert-ask control. A drop runs tvAsks_DragDrop, which
' moves the node, fixes the moved ask's GroupId, saves that ask with its new index, and then sends
' every order through UpdateOrders. DragOverGroup tracks the drop position in
' _DragDropMoveLocationMode, which the drop helpers read later to place the node. The parameter
' grid and the prompt text are kept in step: each row's Tag holds its parameter, and the
' context-menu actions work on the row stored in rowIndex by the last right-click. Edits set
' IsModified, which the cancel path checks before asking whether to save.
Imports System.ComponentModel
Imports System.ServiceModel
Imports ElriZa.Content
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Content.Models
Imports ElriZa.Services
Imports ElriZa.Services.Contracts.Services
Imports ElriZa.Utilities
Imports Microsoft.Office.Interop

Partial Friend Class ucInsertAskView
    Inherits UserControl

#Region "Asks - Drag-Drop functions"
    Private Sub DragOverGroup(ByVal nodeToMove As TreeNode, ByVal nodeToBeDisplace As TreeNode, ByVal mousepoint As Point)
        ' The mode is stored in the shared field because DragDropToQuestion and DragDropToGroup
        ' read it on drop to choose the insert index.
        _DragDropMoveLocationMode = GetMoveLocationMode(nodeToMove, nodeToBeDisplace, mousepoint)

        ' Before and after map to whole numbers and inside maps to index + 0.5. For a group at
        ' index 2, the three positions give 2, 3 and 2.5, so a move from "before" to "inside"
        ' counts as a change even though the index is the same.
        Dim linePosition As Double
        If _DragDropMoveLocationMode = DragDropLocationMode.MoveAfterGroup Then
            linePosition = nodeToBeDisplace.Index + 1
        ElseIf _DragDropMoveLocationMode = DragDropLocationMode.MoveBeforeGroup Then
            linePosition = nodeToBeDisplace.Index
        Else
            linePosition = nodeToBeDisplace.Index + 0.5
        End If

        ' The indicator is redrawn only when the position changes. Refresh erases the previous
        ' indicator, because the drawing methods paint straight onto the tree and nothing keeps
        ' what they draw.
        If _prevDropDestinationLinePosition <> linePosition Then
            _prevDropDestinationLinePosition = linePosition
            Refresh()

            If _DragDropMoveLocationMode = DragDropLocationMode.MoveAfterGroup Then
                DrawDropDestinationLineOnBottom(nodeToBeDisplace)
            ElseIf _DragDropMoveLocationMode = DragDropLocationMode.MoveBeforeGroup Then
                DrawDropDestinationLineOnTop(nodeToBeDisplace)
            Else
                DrawDropDestinationBox(nodeToBeDisplace)
            End If
        End If
    End Sub

    Private Sub tvAsks_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles tvAsks.DragDrop
        ' Drag event coordinates are in screen space and must be converted before GetNodeAt can
        ' hit-test them.
        Dim pointLocation As Point = tvAsks.PointToClient(New Point(e.X, e.Y))

        Dim nodeToMove As TreeNode = e.Data.GetData(GetType(TreeNode))
        Dim nodeToBeDisplace As TreeNode = tvAsks.GetNodeAt(pointLocation)

        ' A drop on empty space below the nodes targets the last root node. This happens only when
        ' there is more than one root node.
        If nodeToBeDisplace Is Nothing AndAlso tvAsks.Nodes.Count > 1 Then
            nodeToBeDisplace = tvAsks.Nodes(tvAsks.Nodes.Count - 1)
        End If

        ' A node cannot be dropped on itself or on one of its direct children. Any rejected drop
        ' just repaints to clear the indicator.
        If nodeToBeDisplace IsNot Nothing AndAlso nodeToBeDisplace IsNot nodeToMove AndAlso nodeToBeDisplace.Parent IsNot nodeToMove Then
            tvAsks.BeginUpdate()

            ' The node is removed before the target's Index is read in the helpers, so the index
            ' reflects the tree without it. For example, moving root node 1 after root node 3:
            ' after removal the target sits at 2 and is inserted at 3, right behind it.
            nodeToMove.Remove()

            If DirectCast(nodeToBeDisplace.Tag, NodeTag).Type = QuestionNodeTypes.Question Then
                DragDropToQuestion(nodeToMove, nodeToBeDisplace)
            Else
                DragDropToGroup(nodeToMove, nodeToBeDisplace)
            End If

            ' Only a moved question is saved on its own here, with its position from
            ' GetQuestionIndex. UpdateOrders then sends the order of every question and group.
            If DirectCast(nodeToMove.Tag, NodeTag).Type = QuestionNodeTypes.Question Then
                Dim questionIndex As Integer = GetQuestionIndex(nodeToMove)
                _LeapAskService.AddOrUpdate(nodeToMove.Tag.Item, questionIndex)
            End If

            UpdateOrders()

            tvAsks.EndUpdate()

            tvAsks.SelectedNode = nodeToMove
            _TalveRex.RobinHavePendingChanges = True
        Else
            Refresh()
        End If
    End Sub

    Private Sub DragDropToQuestion(ByVal nodeToMove As TreeNode, ByVal nodeToBeDisplace As TreeNode)

        ' toIndex is the target's position among its siblings. After-question adds one, and any
        ' other mode inserts in front of the target.
        Dim toIndex = nodeToBeDisplace.Index

        If _DragDropMoveLocationMode = DragDropLocationMode.MoveAfterQuestion Then
            toIndex += 1
        End If

        Dim moveTag = DirectCast(nodeToMove.Tag, NodeTag)

        ' A target at the root puts the moved node at the root, and a question moved there loses
        ' its group. Inside a group, the moved item is taken as a LeapAsk and gets the target
        ' question's GroupId.
        If nodeToBeDisplace.Level = 0 Then
            tvAsks.Nodes.Insert(toIndex, nodeToMove)
            If moveTag.Type = QuestionNodeTypes.Question Then
                DirectCast(moveTag.Item, LeapAsk).GroupId = String.Empty
            End If
        Else
            Dim parentNode As TreeNode = nodeToBeDisplace.Parent
            parentNode.Nodes.Insert(toIndex, nodeToMove)
            Dim q As LeapAsk = DirectCast(DirectCast(nodeToBeDisplace.Tag, NodeTag).Item, LeapAsk)

            DirectCast(moveTag.Item, LeapAsk).GroupId = q.GroupId

        End If

    End Sub

    Private Sub DragDropToGroup(ByVal nodeToMove As TreeNode, ByVal nodeToBeDisplace As TreeNode)
        Dim toIndex = nodeToBeDisplace.Index
        Dim moveTag As NodeTag = nodeToMove.Tag

        ' Inside-group drops append the node as the group's last child and tag the ask with the
        ' group's Id. Before and after drops place the node at the root beside the group.
        If _DragDropMoveLocationMode = DragDropLocationMode.MoveInsideGroup Then
            nodeToBeDisplace.Nodes.Add(nodeToMove)

            Dim asksGroup As LeapAskGroup = DirectCast(DirectCast(nodeToBeDisplace.Tag, NodeTag).Item, LeapAskGroup)

            DirectCast(moveTag.Item, LeapAsk).GroupId = asksGroup.Id

        Else
            If _DragDropMoveLocationMode = DragDropLocationMode.MoveAfterGroup Then
                toIndex += 1
            End If
            tvAsks.Nodes.Insert(toIndex, nodeToMove)

            ' Only a question carries a GroupId. A group moved beside another group keeps its item
            ' unchanged, and its order is set later by UpdateOrders.
            If moveTag.Type = QuestionNodeTypes.Question Then
                DirectCast(moveTag.Item, LeapAsk).GroupId = String.Empty
            End If
        End If

    End Sub

    Private Sub PersistGroups(ByVal currentGroup As LeapAskGroup)
        ' Starts from the stored groups and replaces any entry with the same Id by currentGroup,
        ' which adds it if it is new.
        Dim groups As List(Of LeapAskGroup) = _LeapAskService.GetLeapAskGroups()
        Dim matchingGroup = groups.FirstOrDefault(Function(g) g.Id = currentGroup.Id)
        If matchingGroup IsNot Nothing Then
            groups.Remove(matchingGroup)
        End If
        groups.Add(currentGroup)

        ' Each group at the root has its stored Index set to its position in the tree. Groups that
        ' are stored but not in the tree keep their old Index.
        For Each n As TreeNode In tvAsks.Nodes
            If n.Tag IsNot Nothing Then
                Dim ntag As NodeTag = DirectCast(n.Tag, NodeTag)
                If ntag.Type = QuestionNodeTypes.Group Then
                    Dim queryGroup = DirectCast(ntag.Item, LeapAskGroup)
                    Dim existingGroup = groups.FirstOrDefault(Function(g) g.Id = queryGroup.Id)
                    If existingGroup IsNot Nothing Then existingGroup.Index = n.Index
                End If
            End If
        Next

        _LeapAskService.SaveGroups(groups)

        ' Saving is followed by a document update event so the Word document shows the change.
        ' UpdateOrders and PersistHeader do the same.
        _TalveRex.LeapEventsService.SendUpdateDocumentEvent(_TalveRex.WordDocument)
    End Sub

    Private Function GetGroupsOrder() As Dictionary(Of String, Integer)
        ' Has a side effect: it writes each root group's tree position into its LeapAskGroup.Index
        ' as well as returning Id to index. Dictionary.Add throws if two groups share an Id.
        Dim gOrder As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

        For Each n As TreeNode In tvAsks.Nodes
            If n.Tag IsNot Nothing Then
                Dim ntag As NodeTag = n.Tag
                If ntag.Type = QuestionNodeTypes.Group Then
                    Dim queryGroup = DirectCast(ntag.Item, LeapAskGroup)
                    queryGroup.Index = n.Index
                    gOrder.Add(queryGroup.Id, queryGroup.Index)
                End If
            End If
        Next

        Return gOrder
    End Function

    Private Sub UpdateOrders()
        ' questionsOrder is a flat, depth-first list of question Ids in tree order. groupsOrder
        ' maps each group Id to its root index. For the tree Q1, G1{Q2, Q3}, Q4, it gives
        ' questions Q1, Q2, Q3, Q4 and groups {G1: 1}.
        Dim questionsOrder As List(Of String) = New List(Of String)
        Dim groupsOrder As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

        For Each n As TreeNode In tvAsks.Nodes
            If n.Tag IsNot Nothing Then
                Dim ntag As NodeTag = n.Tag

                If ntag.Type = QuestionNodeTypes.Question Then
                    Dim q = DirectCast(ntag.Item, LeapAsk)
                    ' Items with no Id yet, such as an unsaved new ask, are left out of the order
                    ' lists.
                    If Not String.IsNullOrEmpty(q.Id) Then
                        questionsOrder.Add(q.Id)
                    End If
                Else
                    Dim groupTag As NodeTag = n.Tag
                    Dim g = DirectCast(groupTag.Item, LeapAskGroup)
                    If Not String.IsNullOrEmpty(g.Id) Then
                        groupsOrder.Add(g.Id, n.Index)
                    End If

                    For Each n2 As TreeNode In n.Nodes
                        If n2.Tag IsNot Nothing Then
                            Dim q2 = DirectCast(DirectCast(n2.Tag, NodeTag).Item, LeapAsk)
                            If Not String.IsNullOrEmpty(q2.Id) Then
                                questionsOrder.Add(q2.Id)
                            End If
                        End If
                    Next

                End If
            End If
        Next

        _LeapAskService.UpdateOrders(groupsOrder, questionsOrder)

        _TalveRex.LeapEventsService.SendUpdateDocumentEvent(_TalveRex.WordDocument)
    End Sub

    Private Sub PersistHeader()
        _LeapAskService.SaveHeader(_headerText)
        _TalveRex.LeapEventsService.SendUpdateDocumentEvent(_TalveRex.WordDocument)
    End Sub

    ' Draws a wedge to the insertion point to indicate the insertion point.
    Private Sub DrawDropDestinationLineOnTop(ByVal nodeOver As TreeNode)
        ' The Graphics object is drawn on directly, so what it paints lasts only until the next
        ' Refresh. DragOverGroup relies on that to erase the old indicator.
        Dim g As Graphics = tvAsks.CreateGraphics()

        ' Moves the left edge back past the node's icon plus an 8-pixel gap so the marker also
        ' covers the icon.
        Dim imageWidth As Integer = tvAsks.ImageList.Images(nodeOver.ImageIndex).Size.Width + 8

        Dim leftPos As Integer = nodeOver.Bounds.Left - imageWidth
        Dim rightPos As Integer = tvAsks.Width - 4

        ' Each array holds five points that form a small filled arrowhead, 4 pixels wide, at one
        ' end of the line. One arrowhead points in from the left edge and the other from the
        ' right.
        Dim leftTriangle As Point() = New Point(4) {New Point(leftPos, nodeOver.Bounds.Top - 4), New Point(leftPos, nodeOver.Bounds.Top + 4), New Point(leftPos + 4, nodeOver.Bounds.Y), New Point(leftPos + 4, nodeOver.Bounds.Top - 1), New Point(leftPos, nodeOver.Bounds.Top - 5)}
        Dim rightTriangle As Point() = New Point(4) {New Point(rightPos, nodeOver.Bounds.Top - 4), New Point(rightPos, nodeOver.Bounds.Top + 4), New Point(rightPos - 4, nodeOver.Bounds.Y), New Point(rightPos - 4, nodeOver.Bounds.Top - 1), New Point(rightPos, nodeOver.Bounds.Top - 5)}

        g.FillPolygon(Brushes.Black, leftTriangle)
        g.FillPolygon(Brushes.Black, rightTriangle)
        Using p As New Pen(Color.Black, 2)
            g.DrawLine(p, New Point(leftPos, nodeOver.Bounds.Top), New Point(rightPos, nodeOver.Bounds.Top))
        End Using
        g.Dispose()
    End Sub

    Private Sub DrawDropDestinationBox(ByVal nodeOver As TreeNode)
        Dim g As Graphics = tvAsks.CreateGraphics()
        ' Same left edge as the line markers. The width is the tree width minus 30, whatever
        ' leftPos is, and the box spans the node's full height.
        Dim imageWidth As Integer = tvAsks.ImageList.Images(nodeOver.ImageIndex).Size.Width + 8
        Dim leftPos As Integer = nodeOver.Bounds.Left - imageWidth
        Dim r As Rectangle = New Rectangle(leftPos, nodeOver.Bounds.Top, tvAsks.Width - 30, nodeOver.Bounds.Height)
        Using p As New Pen(Color.Black, 2)
            g.DrawRectangle(p, r)
        End Using
        g.Dispose()
    End Sub

    Private Sub DrawDropDestinationLineOnBottom(ByVal nodeOver As TreeNode)
        Dim g As Graphics = tvAsks.CreateGraphics()
        Dim imageWidth As Integer = tvAsks.ImageList.Images(nodeOver.ImageIndex).Size.Width + 8

        Dim leftPos As Integer = nodeOver.Bounds.Left - imageWidth
        Dim rightPos As Integer = tvAsks.Width - 4

        ' Same arrowhead shapes as the top marker, but placed on the node's bottom edge so they
        ' mark the slot after it.
        Dim leftTriangle As Point() = New Point(4) {New Point(leftPos, nodeOver.Bounds.Bottom - 4), New Point(leftPos, nodeOver.Bounds.Bottom + 4), New Point(leftPos + 4, nodeOver.Bounds.Bottom), New Point(leftPos + 4, nodeOver.Bounds.Bottom - 1), New Point(leftPos, nodeOver.Bounds.Bottom - 5)}
        Dim rightTriangle As Point() = New Point(4) {New Point(rightPos, nodeOver.Bounds.Bottom - 4), New Point(rightPos, nodeOver.Bounds.Bottom + 4), New Point(rightPos - 4, nodeOver.Bounds.Bottom), New Point(rightPos - 4, nodeOver.Bounds.Bottom - 1), New Point(rightPos, nodeOver.Bounds.Bottom - 5)}

        g.FillPolygon(Brushes.Black, leftTriangle)
        g.FillPolygon(Brushes.Black, rightTriangle)
        Using p As New Pen(Color.Black, 2)
            g.DrawLine(p, New Point(leftPos, nodeOver.Bounds.Bottom), New Point(rightPos, nodeOver.Bounds.Bottom))
        End Using
        g.Dispose()
    End Sub

#End Region
#Region "Parameters"
    Private Sub cmdAddParameter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddParameter.Click
        ' A new parameter starts with a JsPath mapping. It is added to the grid and its display
        ' form is appended to the prompt, after a space, only if the dialog returns OK.
        Dim frm As New fPromptParameter(InsertPaneData, New LeapAskPromptParameter With {.MappingValue = New LeapValue With {.MappingType = MappingType.JsPath}})
        frm.AskId = _CurrentItemId
        If frm.ShowDialog() = DialogResult.OK Then
            AddParamstoGridview(frm.Value)
            txtPrompt.Text += " " & frm.Value.ParameterNameDisplay
        End If
    End Sub
    Public Function ParamName(ByVal name As String) As String
        ' Wraps a name in braces, so "Client" becomes "{Client}". tsEdit_Click uses this to build
        ' the old placeholder it searches for in the prompt.
        Return "{" & name & "}"
    End Function
    Public Sub AddParamstoGridview(ByVal param As LeapAskPromptParameter)
        ' Row 0 is used as the template for cell layout, so the grid must already hold a row. The
        ' Tag carries the parameter object that the edit and delete actions read back.
        Dim r As DataGridViewRow = DirectCast(dgParameters.Rows(0).Clone, DataGridViewRow)
        r.Tag = param
        r.Cells(0).Value = param.ParameterName
        r.Cells(1).Value = param.MappingValue.MappingType.GetDescription
        r.Cells(2).Value = param.MappingValue.DisplayName

        dgParameters.Rows.Add(r)
    End Sub
    Public Sub EditGridviewParams(ByVal param As LeapAskPromptParameter)
        ' Overwrites the row at rowIndex, which holds the last row right-clicked in
        ' dgParameters_CellMouseUp.
        Dim r As DataGridViewRow = dgParameters.Rows(rowIndex)
        r.Tag = param
        r.Cells(0).Value = param.ParameterName
        r.Cells(1).Value = param.MappingValue.MappingType.GetDescription
        r.Cells(2).Value = param.MappingValue.DisplayName
    End Sub
    Private Sub tsEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsEdit.Click

        Dim oldParam As LeapAskPromptParameter = dgParameters.Rows(rowIndex).Tag
        Dim oldParamName As String = dgParameters.Rows(rowIndex).Cells(0).Value
        Dim frm As New fPromptParameter(InsertPaneData, oldParam)
        frm.AskId = _CurrentItemId

        If frm.ShowDialog() = DialogResult.OK Then
            ' The grid and prompt are changed only when the name or the mapping differs. Replace
            ' swaps every occurrence of the old braced name in the prompt for the new display
            ' text.
            If frm.Name <> oldParamName OrElse Not frm.Value.MappingValue.Equals(oldParam.MappingValue) Then
                Dim oldText As String = ParamName(oldParamName)
                Dim newText As String = frm.Value.ParameterNameDisplay

                EditGridviewParams(frm.Value)
                txtPrompt.Text = txtPrompt.Text.Replace(oldText, newText)
            End If
        End If
    End Sub
    Private Sub tsDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsDelete.Click
        Dim promptParam As LeapAskPromptParameter = dgParameters.Rows(rowIndex).Tag
        If CanDeletePromptParameter(promptParam) Then
            ' Removes every occurrence of the parameter's display text from the prompt, then
            ' removes the row at rowIndex.
            txtPrompt.Text = txtPrompt.Text.Replace(promptParam.ParameterNameDisplay, "")
            dgParameters.Rows.RemoveAt(rowIndex)
        End If
    End Sub

    Private Function CanDeletePromptParameter(ByVal promptParam As LeapAskPromptParameter) As Boolean
        ' A parameter that is not used in the prompt can be deleted at once. One that is used
        ' needs the user to answer Yes.
        If txtPrompt.Text.Contains(promptParam.ParameterNameDisplay) Then
            If MessageBox.Show(String.Format("Parameter {0} is in use. Are you sure you want to delete it?", promptParam.ParameterName), "Delete Text Parameter", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.Yes Then
                Return True
            Else
                Return False
            End If
        End If

        Return True
    End Function
    Private Function IsPromptParameterInUse(ByVal promptParam As LeapAskPromptParameter) As Boolean
        Return txtPrompt.Text.Contains(promptParam.ParameterNameDisplay)
    End Function
    Private Sub dgParameters_CellMouseUp(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles dgParameters.CellMouseUp
        ' Only a right-click on a data row whose Tag holds a parameter opens the menu. rowIndex is
        ' stored here for tsEdit, tsDelete and EditGridviewParams.
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso e.RowIndex >= 0 Then
            If dgParameters.Rows(e.RowIndex).Tag IsNot Nothing Then
                dgParameters.Rows(e.RowIndex).Selected = True
                rowIndex = e.RowIndex
                dgParameters.CurrentCell = dgParameters.Rows(e.RowIndex).Cells(1)
                menuParam.Show(dgParameters, e.Location)
                menuParam.Show(Cursor.Position)
            End If
        End If
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        If _IsModified Then
            ' Any _CurrentItemType other than "Question" is named as a group in the prompt.
            Dim defaultName As String = If(_CurrentItemType = "Question", "the new question", "the new group")

            Dim itemName As String = If(String.IsNullOrWhiteSpace(txtName.Text), defaultName, txtName.Text.Trim())
            Dim confirmSave = New fSaveChanges(itemName)
            Dim saveResult As DialogResult = confirmSave.ShowDialog()

            ' Yes saves and No discards. Any other dialog result leaves the pane in edit mode with
            ' its changes.
            If saveResult = DialogResult.Yes Then
                Save()
                SetToViewMode()
            ElseIf saveResult = DialogResult.No Then
                DiscardChanges()
            End If
        Else
            SetToViewMode()
        End If
    End Sub

    Public Sub DiscardChanges()
        If _IsModified Then
            ' Only an item that was never saved, shown by an empty _CurrentItemId, is removed. In
            ' every case the pane returns to view mode.
            If String.IsNullOrEmpty(_CurrentItemId) Then
                DiscardNewQuestionOrGroup()
            End If
        End If

        SetToViewMode()
    End Sub

    Private Sub AddOnChangeHandlerToInputControls(ByVal ctrl As Control)
        ' Walks the control tree and wires the change event of each known input type. It recurses
        ' only into containers that are not themselves one of those types, so the children of a
        ' ucMappingValue are not wired on their own.
        For Each c As Control In ctrl.Controls
            If TypeOf (c) Is TextBox Then
                AddHandler c.TextChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf (c) Is CheckBox Then
                AddHandler DirectCast(c, CheckBox).CheckedChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf (c) Is RadioButton Then
                AddHandler DirectCast(c, RadioButton).CheckedChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf (c) Is ListBox Then
                AddHandler DirectCast(c, ListBox).SelectedIndexChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf (c) Is ComboBox Then
                AddHandler DirectCast(c, ComboBox).SelectedIndexChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf (c) Is ucMappingValue Then
                AddHandler DirectCast(c, ucMappingValue).ValueChanged, AddressOf InputControls_OnChange
            ElseIf c.Controls.Count > 0 Then
                AddOnChangeHandlerToInputControls(c)
            End If
        Next
    End Sub

    Private Sub InputControls_OnChange(ByVal sender As Object, ByVal e As EventArgs)
        IsModified = True
    End Sub

    Private Sub mapCondition_EditMapping(sender As Object, e As EventArgs) Handles mapCondition.EditMapping, mapDefaultTextMapping.EditMapping, mapOptionsMapping.EditMapping, mapDefaultStateMapping.EditMapping
        ' One handler serves four mapping controls and tells them apart by control Name. Options
        ' must map to an "Array" data type and default state to a "Boolean" one, and all other
        ' mappings are unrestricted.
        Dim ucValue As ucMappingValue = sender
        Dim frm As New fMapping(InsertPaneData, ucValue.Value)

        If ucValue.Name = "mapOptionsMapping" Then
            frm.AllowedMappingTypes = 8
            frm.RestrictDatatype = True
            frm.DatatypeType = "Array"
        ElseIf ucValue.Name = "mapDefaultStateMapping" Then
            frm.AllowedMappingTypes = 10
            frm.RestrictDatatype = True
            frm.DatatypeType = "Boolean"
        Else
            frm.AllowedMappingTypes = ucMapping.ALLMAPPING
            frm.RestrictDatatype = False
        End If

        ' While an existing ask is being edited, its own mapping is excluded, so it cannot map to
        ' itself.
        If Not String.IsNullOrEmpty(_CurrentItemId) Then
            frm.ExcludedMapping = New LeapValue With {.MappingType = MappingType.Ask, .Mapping = _CurrentItemId}
        End If

        If frm.ShowDialog() = DialogResult.OK Then
            ucValue.Value = frm.Mapping

            ' A chosen JsPath mapping stores its table and file order as the defaults for the next
            ' mapping dialog.
            If frm.Mapping.MappingType = MappingType.JsPath Then
                _InsertPaneData.DefaultJsPathTable = frm.Mapping.TableId
                _InsertPaneData.DefaultJsPathTableFileOrder = frm.Mapping.FileOrder
            End If
        End If
    End Sub

    Private Sub MoveUp(dgv As DataGridView)
        If dgv.Rows.Count > 0 AndAlso dgv.SelectedRows.Count > 0 Then

            ' MoveUp takes the row above the selection and reinserts it at the selected index, so
            ' the two rows swap. With selection 3, row 2 moves to 3 and the selection becomes
            ' index 2.
            Dim selectedRowIndex = dgv.SelectedRows(0).Index

            If selectedRowIndex <> 0 Then
                Dim selectedRow As DataGridViewRow = dgv.Rows(selectedRowIndex - 1)
                dgv.Rows.Remove(selectedRow)
                selectedRow.Frozen = False
                dgv.Rows.Insert(selectedRowIndex, selectedRow)

                dgv.ClearSelection()
                dgv.Rows(selectedRowIndex - 1).Selected = True

                IsModified = True
            End If
        End If
    End Sub

    Private Sub MoveDown(dgv As DataGridView)
        If dgv.Rows.Count > 0 AndAlso dgv.SelectedRows.Count > 0 Then

            Dim selectedRowIndex = dgv.SelectedRows(0).Index
            Dim dgvRowCount = dgv.Rows.Count

            ' Moving down swaps with the row below. No move is made when the selection is at index
            ' Rows.Count - 2, so the last row in the collection never swaps upward.
            If selectedRowIndex <> dgvRowCount - 2 Then
                Dim selectedRow As DataGridViewRow = dgv.Rows(selectedRowIndex + 1)
                dgv.Rows.Remove(selectedRow)
                selectedRow.Frozen = False
                dgv.Rows.Insert(selectedRowIndex, selectedRow)

                dgv.ClearSelection()
                dgv.Rows(selectedRowIndex + 1).Selected = True

                IsModified = True
            End If
        End If
    End Sub

    Private Sub btnEditHeader_Click(sender As Object, e As EventArgs) Handles cmdEditHeader.Click
        ' The same button starts an edit and confirms it. A confirmed header is saved only if its
        ' text changed, and blank text is replaced by DEFAULT_HEADER.
        If txtHeader.ReadOnly Then
            EnableEditHeader()
        Else
            If txtHeader.Text <> _headerText Then
                _headerText = txtHeader.Text
                If String.IsNullOrWhiteSpace(_headerText) Then _headerText = DEFAULT_HEADER
                PersistHeader()
            End If

            DisableEditHeader()
        End If
    End Sub

    Private Sub cmdCancelEdit_Click(sender As Object, e As EventArgs) Handles cmdCancelEditHeader.Click
        DisableEditHeader()
    End Sub

    Private Sub EnableEditHeader()
        txtHeader.ReadOnly = False
        ' In edit mode the button has the cancel button's size and shows the OK image.
        cmdEditHeader.Size = cmdCancelEditHeader.Size
        cmdEditHeader.Image = My.Resources.Resources.Ok
        txtHeader.Focus()
    End Sub

    Private Sub DisableEditHeader()
        ' In view mode the edit button is twice the cancel button's width. The text box is reset
        ' from _headerText, so cancelling drops any typed changes.
        cmdEditHeader.Size = New Size(2 * cmdCancelEditHeader.Size.Width, cmdCancelEditHeader.Size.Height)
        cmdEditHeader.Image = My.Resources.Resources.Edit
        txtHeader.Text = _headerText
        txtHeader.ReadOnly = True
    End Sub
    Private Sub tvAsks_BeforeSelect(sender As Object, e As TreeViewCancelEventArgs) Handles tvAsks.BeforeSelect
        ' _DisableSelectEvent skips the check. Otherwise selection is blocked when
        ' CanChangeCurrentItem returns False.
        If Not _DisableSelectEvent Then
            If CanChangeCurrentItem() = False Then
                e.Cancel = True
            End If
        End If
    End Sub
    Private Sub dgParameters_UserDeletingRow(sender As Object, e As DataGridViewRowCancelEventArgs) Handles dgParameters.UserDeletingRow
        Dim promptParam As LeapAskPromptParameter = e.Row.Tag
        ' Uses the same check as tsDelete_Click, but the grid removes the row itself unless the
        ' deletion is cancelled.
        If CanDeletePromptParameter(promptParam) Then
            txtPrompt.Text = txtPrompt.Text.Replace(promptParam.ParameterNameDisplay, "")
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub dgParameters_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        IsModified = True
    End Sub

    Private Sub rbSingle_CheckedChanged(sender As Object, e As EventArgs) Handles rbSingle.CheckedChanged
        ' Switching between single and list answers refills the UI type list and restores the last
        ' UI type used for that answer type.
        Dim answerType = If(rbSingle.Checked, LeapAskAnswerType.Single, LeapAskAnswerType.List)
        PopulateUiControlTypeDropDownList(answerType)
        Dim uiType As LeapAskUIType = If(answerType = LeapAskAnswerType.Single, _SingleUIType, _ListUIType)
        SetUiControlType(uiType)
    End Sub

    Private Sub rbStaticDefaultText_CheckedChanged(sender As Object, e As EventArgs) Handles rbStaticDefaultText.CheckedChanged
        ' Each static/from-field radio pair shows the matching tab page. rbStaticList and
        ' rbStaticDefaultState follow the same pattern.
        If rbStaticDefaultText.Checked Then
            tabDefaultText.SelectedTab = tpStaticText
        Else
            tabDefaultText.SelectedTab = tpTextFromField
        End If
    End Sub

    Private Sub rbStaticList_CheckedChanged(sender As Object, e As EventArgs) Handles rbStaticList.CheckedChanged
        If rbStaticList.Checked Then
            tabSourceList.SelectedTab = tpStaticList
        Else
            tabSourceList.SelectedTab = tpListFromField
        End If
    End Sub

    Private Sub rbStaticDefaultState_CheckedChanged(sender As Object, e As EventArgs) Handles rbStaticDefaultState.CheckedChanged
        If rbStaticDefaultState.Checked Then
            tabDefaultCheckboxState.SelectedTab = tpStaticDefaultState
        Else
            tabDefaultCheckboxState.SelectedTab = tpFromFieldDefaultState
        End If
    End Sub

    Private Sub cboUIControlType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboUIControlType.SelectedIndexChanged
        Dim uiTypeItem = DirectCast(cboUIControlType.SelectedItem, UIControlTypeItem)

        ' Text-like types show the text tab and list-like types show the list tab. Any other value
        ' shows the checkbox tab, and the choice is then remembered for its answer type.
        Select Case uiTypeItem.Value
            Case LeapAskUIType.Text, LeapAskUIType.NumbericOnly, LeapAskUIType.TextArea
                tabAnswerType.SelectedTab = tpText
            Case LeapAskUIType.CheckboxList, LeapAskUIType.RadioList, LeapAskUIType.Dropdown, LeapAskUIType.ListView
                tabAnswerType.SelectedTab = tpList
            Case Else
                tabAnswerType.SelectedTab = tpCheckbox
        End Select

        RememberLastUIType(uiTypeItem.Value)
    End Sub
#End Region

#Region "Link Ask context menu"
    Private Sub menuInsertAsCheckbox_Click(sender As Object, e As EventArgs) Handles menuInsertAsCheckbox.Click
        ' Any exception, such as no selected node or a node whose item is not a LeapAsk, is logged
        ' and shown to the user and does not propagate.
        Try
            Dim selectedAsk As LeapAsk = DirectCast(DirectCast(tvAsks.SelectedNode.Tag, NodeTag).Item, LeapAsk)
            CreateAlbeRelFromAsk(selectedAsk, True, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
#End Region
End Class
