' Edits questions and question groups for a Word document, where the items are listed in a tree
' and their details appear in an input panel below it. The Extract functions read the input panel
' back into the model object of the selected node and throw ApplicationException when the chosen
' answer source is incomplete. Creating an item, switching away from one, and deleting one all
' update shared state: the ask and group lists, the tree, _CurrentItemId (empty while an item has
' never been saved) and the modified flag. Before anything is removed, a delete checks for
' dependents. After a delete it notifies the document events service and raises the
' pending-changes flag.
Imports ElriZa.Content.Models
Imports System.Text.RegularExpressions
Imports ElriZa.Content.Contracts.Models
Imports Microsoft.Office.Core
Imports ElriZa.Utilities
Imports ElriZa.Services

Partial Friend Class ucInsertAskView
    Inherits System.Windows.Forms.UserControl

#Region "Refresh and validate inputs"

    ''' <summary>
    ''' Writes the input values into the model object of the current item and returns that same
    ''' item. The selected answer tab decides which answer source is kept, and each branch resets
    ''' the fields that belong to the other answer kinds.
    ''' </summary>
    Private Function ExtractLeapAskFromInputs() As ElriZa.Content.Models.LeapAsk
        Dim Ask = CType(GetCurrentItem.Item, ElriZa.Content.Models.LeapAsk)
        Ask.Name = txtName.Text
        Ask.Prompt = txtPrompt.Text
        ' Any state other than rbSingle checked is stored as multiple choice.
        Ask.AnswerType = If(rbSingle.Checked, LeapAskAnswerType.SingleChoice, LeapAskAnswerType.MultipleChoice)
        Ask.UIType = CInt(cboUIControlType.SelectedItem.Value)

        If tabAnswerType.SelectedTab Is tpList Then
            If rbStaticList.Checked Then
                Dim itemList As New ComponentModel.BindingList(Of OptionItem)
                Dim defaultCount = 0
                ' The grid's last row is the blank new-row placeholder, so it is skipped. With two
                ' filled rows plus the placeholder, Count is 3 and i runs from 0 to 1.
                For i = 0 To dgvChoices.Rows.Count - 2 'excluding the last empty row
                    Dim row = dgvChoices.Rows(i)
                    Dim newItem = New OptionItem
                    ' A row with blank text is rejected rather than skipped, so one half-filled
                    ' row blocks the whole extraction.
                    If Not String.IsNullOrWhiteSpace(row.Cells(0).Value) Then
                        newItem.Text = row.Cells(0).Value
                        newItem.Value = row.Cells(1).Value
                        newItem.IsDefault = CBool(row.Cells(2).Value)
                        If newItem.IsDefault Then defaultCount += 1
                        ' The check runs as each default is counted. In single-choice mode it
                        ' throws on the second default it meets, before later rows are read.
                        If rbSingle.Checked AndAlso defaultCount > 1 Then Throw New ApplicationException("Only one default answer is allowed for answer type of 'Single'")
                    Else
                        Throw New ApplicationException("Choice Text is required")
                    End If
                    itemList.Add(newItem)
                Next
                ' A single filled row (or none) fails here. Options are replaced only when at
                ' least two choices were read.
                If itemList.Count < 2 Then
                    Throw New ApplicationException("Please input at least 2 choices")
                Else
                    Ask.Options = itemList
                    ' A static list clears any earlier mapping, so the stored Options stay the
                    ' only source of choices.
                    Ask.OptionsMapping = Nothing
                End If
            Else
                ' A mapped list needs a mapping that is not Static. Options are then emptied and
                ' the mapping supplies the answers.
                If mapOptionsMapping.Value Is Nothing OrElse mapOptionsMapping.Value.MappingType = ElriZa.Content.Contracts.Models.MappingType.Static Then
                    Throw New ApplicationException("Please select a data source for the list of answers")
                Else
                    Ask.Options = New ComponentModel.BindingList(Of OptionItem)
                    Ask.OptionsMapping = mapOptionsMapping.Value
                End If
            End If
        ElseIf tabAnswerType.SelectedTab Is tpCheckbox Then
            Ask.Options = New ComponentModel.BindingList(Of OptionItem)
            Ask.OptionsMapping = Nothing
            If rbStaticDefaultState.Checked Then

                ' The checkbox default is stored as the text "true" or "false". The Static-typed
                ' LeapValue marks it as a fixed value and not a data source.
                Ask.DefaultValue = If(rbChecked.Checked, "true", "false")
                Ask.DefaultTextAnswer = New LeapValue With {.MappingType = ElriZa.Content.Contracts.Models.MappingType.Static}

            Else
                If mapDefaultStateMapping.Value Is Nothing OrElse mapDefaultStateMapping.Value.MappingType = ElriZa.Content.Contracts.Models.MappingType.Static Then
                    Throw New ApplicationException("Please select a data source for check box default state")
                Else
                    ' With a mapped default, DefaultValue is emptied and the mapping carries the
                    ' source.
                    Ask.DefaultValue = String.Empty
                    Ask.DefaultTextAnswer = mapDefaultStateMapping.Value
                End If
            End If
        Else 'Text 
            Ask.Options = New ComponentModel.BindingList(Of OptionItem)
            Ask.OptionsMapping = Nothing
            If rbStaticDefaultText.Checked Then
                Ask.DefaultValue = txtAnswer.Text
                Ask.DefaultTextAnswer = New LeapValue With {.MappingType = ElriZa.Content.Contracts.Models.MappingType.Static}
            Else
                If mapDefaultTextMapping.Value Is Nothing OrElse mapDefaultTextMapping.Value.MappingType = ElriZa.Content.Contracts.Models.MappingType.Static Then
                    Throw New ApplicationException("Please select data source for default text")
                Else
                    Ask.DefaultValue = String.Empty
                    Ask.DefaultTextAnswer = mapDefaultTextMapping.Value
                End If
            End If
        End If

        Ask.PromptWithParameters = txtPrompt.Text
        ' Parameters are rebuilt from the row Tags, again skipping the placeholder row. When the
        ' grid has no rows, the existing PromptParameters are left as they were.
        If dgParameters.Rows.Count > 0 Then
            Ask.PromptParameters = Nothing
            Ask.PromptParameters = New List(Of LeapAskPromptParameter)
            For i = 0 To dgParameters.Rows.Count - 2
                Dim row = dgParameters.Rows(i)
                Ask.PromptParameters.Add(CType(row.Tag, LeapAskPromptParameter))
            Next
        End If

        Ask.Condition = mapCondition.Value
        ' The test value and the unmet display are written only for a non-Static condition. With a
        ' Static condition, the earlier values stay on the item.
        If Ask.Condition.MappingType <> ElriZa.Content.Contracts.Models.MappingType.Static Then
            ' "[NOTEMPTY]" is stored as a marker for a test that any non-empty value passes, in
            ' place of literal text to compare against.
            Ask.ConditionTestValue = IIf(chkConditionValueNotEmpty.Checked, "[NOTEMPTY]", txtConditionTestValue.Text)
            Dim cdm As AskDisplayMode = IIf(rbHidden.Checked, AskDisplayMode.Hidden, AskDisplayMode.Disabled)
            Ask.ConditionUnmetDisplay = cdm
        End If
        ' Display fields are reset to visible and enabled on every extraction, whatever the
        ' condition.
        Ask.Display = True
        Ask.DisplayType = AskDisplayMode.Enabled
        Return Ask
    End Function

    ''' <summary>
    ''' Same approach as for questions, applied to a group's name, parameters and condition.
    ''' TextWithParameters is kept only when the parameter grid has rows; otherwise it is set to an
    ''' empty string.
    ''' </summary>
    Private Function ExtractLeapAskGroupFromInputs() As ElriZa.Content.Models.LeapAskGroup
        Dim grp = CType(GetCurrentItem.Item, ElriZa.Content.Models.LeapAskGroup)
        grp.Name = txtName.Text
        If dgParameters.Rows.Count > 0 Then
            grp.PromptParameters = Nothing
            grp.PromptParameters = New List(Of LeapAskPromptParameter)
            For i = 0 To dgParameters.Rows.Count - 2
                Dim row = dgParameters.Rows(i)
                grp.PromptParameters.Add(CType(row.Tag, LeapAskPromptParameter))
            Next
            grp.TextWithParameters = txtPrompt.Text
        Else
            grp.TextWithParameters = ""
        End If

        grp.Condition = mapCondition.Value
        If grp.Condition.MappingType <> ElriZa.Content.Contracts.Models.MappingType.Static Then
            grp.ConditionTestValue = IIf(chkConditionValueNotEmpty.Checked, "[NOTEMPTY]", txtConditionTestValue.Text)
            Dim cdm As AskDisplayMode = IIf(rbHidden.Checked, AskDisplayMode.Hidden, AskDisplayMode.Disabled)
            grp.ConditionUnmetDisplay = cdm
        Else
            ' A Static condition is stored as Nothing on a group, whereas a question keeps the
            ' mapping object.
            grp.Condition = Nothing
        End If
        grp.DisplayType = AskDisplayMode.Enabled
        Return grp
    End Function

    ''' <summary>
    ''' Name comparison ignores case, so "Client" and "client" count as the same name.
    ''' </summary>
    Private Function IsLeapAskAlreadyExists(ask As ElriZa.Content.Models.LeapAsk) As Boolean
        Dim lowerName = ask.Name.ToLower
        Return _LeapAskList.Any(Function(existing) existing.Name.ToLower = lowerName)
    End Function

    Private Function IsGroupAlreadyExists(grp As ElriZa.Content.Models.LeapAskGroup) As Boolean
        Dim lowerName = grp.Name.ToLower
        Return _LeapAskGroupList.Any(Function(existing) existing.Name.ToLower = lowerName)
    End Function

#End Region

    ''' <summary>
    ''' Shared by the button and the toolbar item. It stops early if the content-control
    ''' compatibility check fails or the user cancels leaving the current item.
    ''' </summary>
    Private Sub sbNew_Click(sender As Object, e As EventArgs) Handles sbNew.Click, tsNewQuestion.Click

        Try
            If Not WordContentControls.WordContentControls.CheckContentControlsCompatibility(_TalveRex) Then
                Return
            End If

            If CanChangeCurrentItem() Then
                ' Builds a unique name from "NewQuestion" by comparing it against every existing
                ' question name.
                Dim nn = UniqueNaming.MakeNameUnique("NewQuestion", _LeapAskList.Select(Function(a) a.Name).ToList)
                ' The new question has no Id, and DiscardNewQuestionOrGroup depends on that to
                ' find it again.
                Dim ask = New LeapAsk With {
                    .Name = nn
                    }
                AddNewAskNode(ask)
                HighlightCurrentNode()
                LoadItem(ask)
                SetToEditMode()
                ' Marked modified straight away, so leaving the item without typing still shows
                ' the save prompt.
                IsModified = True
                txtName.SelectAll()
                txtName.Focus()
            End If
        Catch ex As Exception
            ' Errors are logged and shown. Steps that already ran are not undone.
            _logger.Error(ex, Nothing)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the caller may move to another item. Yes returns whatever Save returns, No
    ''' drops the unsaved changes, and Cancel returns False. Any other dialog result falls through
    ''' to True.
    ''' </summary>
    Private Function CanChangeCurrentItem() As Boolean
        If _IsModified Then
            Dim objName = If(_CurrentItemType = "Question", "the new question", "the new group")
            ' A blank name box makes the prompt say "the new question" or "the new group" instead.
            Dim itemName = If(String.IsNullOrWhiteSpace(txtName.Text), objName, txtName.Text.Trim)
            Dim fsave = New fSaveChanges(itemName)

            Dim result = fsave.ShowDialog

            If result = Windows.Forms.DialogResult.Yes Then
                Return Save()
            ElseIf result = Windows.Forms.DialogResult.No Then
                ' An empty _CurrentItemId means the item was never saved, so its node and list
                ' entry are removed as well.
                If String.IsNullOrEmpty(_CurrentItemId) Then DiscardNewQuestionOrGroup()
                IsModified = False
                Return True
            ElseIf result = Windows.Forms.DialogResult.Cancel Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Assumes the selected tree node is the unsaved item. It removes that node and the first
    ''' question or group whose Id is empty.
    ''' </summary>
    Public Sub DiscardNewQuestionOrGroup()
        If String.IsNullOrEmpty(_CurrentItemId) Then 'No question (or group) name yet
            Try
                ' The flag is raised so the selection change caused by Remove does not run the
                ' select logic. Finally clears it even if Remove throws.
                _DisableSelectEvent = True
                tvAsks.SelectedNode.Remove()
            Finally
                _DisableSelectEvent = False
            End Try

            ' Any item type other than "Question" is handled as a group.
            If _CurrentItemType = "Question" Then
                Dim ask = _LeapAskList.FirstOrDefault(Function(a) String.IsNullOrEmpty(a.Id))
                If ask IsNot Nothing Then
                    _LeapAskList.Remove(ask)
                End If
            Else
                Dim grp = _LeapAskGroupList.FirstOrDefault(Function(a) String.IsNullOrEmpty(a.Id))
                If grp IsNot Nothing Then
                    _LeapAskGroupList.Remove(grp)
                End If
            End If
        End If
    End Sub

    Private Function ConvertToTreeNode(ask As ElriZa.Content.Models.LeapAsk) As TreeNode
        ' The NodeTag wraps the model object, and the delete and selection code cast it back.
        ' Image index 0 marks a question; index 1 marks a group.
        Dim trn = New TreeNode With {
            .Text = ask.Name,
            .Tag = New NodeTag(ask),
            .ForeColor = Color.Black,
            .ImageIndex = 0,
            .SelectedImageIndex = 0
            }
        Return trn
    End Function

    Private Function ConvertToTreeNode(grp As ElriZa.Content.Models.LeapAskGroup) As TreeNode
        Dim trn = New TreeNode With {
            .Text = grp.Name,
            .Tag = New NodeTag(grp),
            .ForeColor = Color.Black,
            .ImageIndex = 1,
            .SelectedImageIndex = 1
            }
        Return trn
    End Function

    Private Sub SetToEditMode()
        _mode = InputMode.Edit
        ' Puts the splitter at the height minus Panel2MinSize, which gives the input panel its
        ' minimum height. For example, a height of 600 with a minimum of 200 gives a distance of
        ' 400.
        SplitContainer1.SplitterDistance = SplitContainer1.Height - SplitContainer1.Panel2MinSize
        SplitContainer1.Panel2Collapsed = False
        AddHandler dgParameters.CellValueChanged, AddressOf dgParameters_CellValueChanged
        Me.Refresh()
        AddHandler dgvChoices.CellValueChanged, AddressOf dgvChoices_CellValueChanged
        AddHandler dgParameters.CellValueChanged, AddressOf dgParameters_CellValueChanged
        ' Attaches change handlers to the controls in the input panel so that edits mark the item
        ' modified.
        AddOnChangeHandlerToInputControls(SplitContainer1.Panel2)
    End Sub

    ''' <summary>
    ''' Collapses the input panel, resets the node font to regular, clears the modified flag and the
    ''' current id, and deselects the tree.
    ''' </summary>
    Private Sub SetToViewMode()
        _mode = InputMode.View
        If _currentNode IsNot Nothing Then _currentNode.NodeFont = New Font(tvAsks.Font, FontStyle.Regular)
        SplitContainer1.Panel2Collapsed = True
        IsModified = False
        _CurrentItemId = String.Empty
        tvAsks.SelectedNode = Nothing
        RemoveHandler dgParameters.CellValueChanged, AddressOf dgParameters_CellValueChanged
    End Sub

    ''' <summary>
    ''' Checks the name first, then the prompt text. The first blank or whitespace-only field is
    ''' thrown as a ValidationException.
    ''' </summary>
    Private Sub ValidateInputs()
        If String.IsNullOrWhiteSpace(txtName.Text) Then
            Throw New ComponentModel.DataAnnotations.ValidationException("Name is required")
        ElseIf String.IsNullOrWhiteSpace(txtPrompt.Text) Then
            Throw New ComponentModel.DataAnnotations.ValidationException("Text is required")
        End If
    End Sub

    Private Sub tvAsks_KeyUp(sender As Object, e As KeyEventArgs) Handles tvAsks.KeyUp
        If e.KeyCode = Keys.Delete Then
            DeleteAskOrGroup()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no node is selected or the node has no NodeTag. Otherwise the tag type
    ''' picks question deletion or group deletion.
    ''' </summary>
    Private Sub DeleteAskOrGroup()
        If tvAsks.SelectedNode IsNot Nothing Then
            Dim nt = CType(tvAsks.SelectedNode.Tag, NodeTag)
            If nt IsNot Nothing Then
                If nt.Type = QuestionNodeTypes.Question Then
                    DeleteAsk(tvAsks.SelectedNode)
                Else
                    DeleteGroup(tvAsks.SelectedNode)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then runs the dependency check before removing anything, so a blocked
    ''' delete leaves the tree, the list and the service unchanged. Only the first dependent is
    ''' named in the message.
    ''' </summary>
    Private Sub DeleteAsk(askNode As TreeNode)
        Dim ask = CType(CType(askNode.Tag, NodeTag).Item, LeapAsk)
        If ask IsNot Nothing AndAlso MessageBox.Show("Are you sure you want to delete this question?",
                                                    "Delete Question",
                                                     MessageBoxButtons.YesNo,
                                                     MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.Yes Then
            Try
                Dim vs = CheckDependents(ask)
                If vs IsNot Nothing AndAlso vs.Count > 0 Then
                    Dim v = vs.First
                    Throw New BrilaTroException($"Cannot delete this question because the {v.TypeName} '{v.Name}' depends on it.")

                End If
                askNode.Remove()
                _LeapAskList.Remove(ask)
                _LeapAskService.Remove(ask.Id)
                _IsModified = False
                _CurrentItemId = String.Empty
                ' After removal it updates the group order, notifies the document, and raises the
                ' pending-changes flag for the Robin skill.
                UpdateGroupsOrder(ask)
                _TalveRex.LeapEventsService.SendUpdateDocumentEvent(_TalveRex.WordDocument)
                _TalveRex.RobinHavePendingChanges = True 'So that Robin skill updates its own item
                ' Returns to view mode once the tree is empty.
                If tvAsks.Nodes.Count = 0 Then SetToViewMode()
            Catch ex As BrilaTroException
                _logger.Error(ex)
                Utils.ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)
            Catch ex As Exception
                _logger.Error(ex)
                Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to delete this question")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks every question whose GroupId matches the group. A question that depends on another
    ''' question is allowed when it is in the same group, but any dependent function blocks the
    ''' delete.
    ''' </summary>
    Private Sub DeleteGroup(groupNode As TreeNode)
        Dim ngroup = CType(CType(groupNode.Tag, NodeTag).Item, LeapAskGroup)
        If ngroup IsNot Nothing AndAlso MessageBox.Show("Are you sure you want to delete this group and the questions that belong to it?",
                                                    "Delete Group",
                                                     MessageBoxButtons.YesNo,
                                                     MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.Yes Then
            Try
                ' Example: group G holds Q1 and Q2, and Q2 depends on Q1. Except drops Q2, so the
                ' delete goes ahead. If Q3 outside G depends on Q1, Q3 remains after Except and
                ' the delete stops with Q3 named.
                Dim matchingAsks = _LeapAskList.Where(Function(a) a.GroupId = ngroup.Id).ToList
                For Each ask In matchingAsks
                    Dim vs = CheckDependents(ask)
                    ' CheckDependents returns the result of ToList, so vs is never Nothing here.
                    If vs.Count > 0 Then
                        Dim es = vs.Where(Function(v) v.TypeName = "Question").Select(Function(e) CType(e, LeapAsk)).ToList
                        If es.Count > 0 Then
                            Dim exc = es.Except(matchingAsks).ToList
                            If exc.Count > 0 Then
                                Dim v = exc.First
                                Throw New BrilaTroException($"Cannot delete question '{ask.Name}' because the {v.TypeName} '{v.Name}' depends on it.")

                            End If
                        End If

                        Dim vs2 = vs.Where(Function(v) v.TypeName = "Function").ToList
                        If vs2.Count > 0 Then
                            Dim v = vs2.First
                            Throw New BrilaTroException($"Cannot delete question '{ask.Name}' because the {v.TypeName} '{v.Name}' depends on it.")
                        End If
                    End If
                Next

                ' Removal starts only after every question has passed, so a blocked delete changes
                ' nothing.
                For Each a In matchingAsks
                    _LeapAskList.Remove(a)
                    _LeapAskService.Remove(a.Id)
                Next

                groupNode.Remove()
                _LeapAskGroupList.Remove(ngroup)
                UpdateOrders()
                _IsModified = False
                _CurrentItemId = String.Empty
                _TalveRex.LeapEventsService.SendUpdateDocumentEvent(_TalveRex.WordDocument)
                _TalveRex.RobinHavePendingChanges = True 'So that Robin skill updates its own items
                If tvAsks.Nodes.Count = 0 Then SetToViewMode()
            Catch ex As BrilaTroException
                _logger.Error(ex)
                Utils.ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)
            Catch ex As Exception
                _logger.Error(ex)
                Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to delete this question group")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Registers every function and every question as a candidate source, then asks the
    ''' change-fields service which of them are affected by the key "LEAPAsk/" followed by the ask's
    ''' Id. The extra filter keeps only sources whose own Dependencies list contains that Id.
    ''' </summary>
    Private Function CheckDependents(ask As ElriZa.Content.Models.LeapAsk) As List(Of IValueSource)
        Dim cs As New ElriZa.Content.Evaluator.ChangeFieldsService
        Dim objKeys = New List(Of String) From {$"LEAPAsk/{ask.Id}"}
        Dim functions = GetFunctionList()
        Dim isogs As New List(Of IValueSource)
        isogs.AddRange(functions)
        isogs.AddRange(_LeapAskList)
        Dim deps = cs.GetAffectedValueSourcesOnly(isogs, objKeys).Where(Function(vs) vs.Dependencies IsNot Nothing AndAlso vs.Dependencies.Contains(ask.Id)).ToList
        Return deps
    End Function

    Private Sub rbText_CheckedChanged(sender As Object, e As EventArgs)
        ' Selects the text tab in single mode and the list tab otherwise.
        tabAnswerType.SelectedTab = If(rbSingle.Checked, tpText, tpList)
    End Sub

    ''' <summary>
    ''' When the text cell changes and the value cell to its right is empty, the text is copied into
    ''' it. Typing "Yes" in a new row gives the value "Yes", and later text edits leave a value that
    ''' is already set. Any cell edit marks the item modified.
    ''' </summary>
    Private Sub dgvChoices_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        If dgvChoices.Columns(e.ColumnIndex).Name = "colText" Then
            Dim tcell = dgvChoices.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim vcell = dgvChoices.Rows(e.RowIndex).Cells(e.ColumnIndex + 1)
            If String.IsNullOrEmpty(vcell.Value) Then
                vcell.Value = tcell.Value
            End If
        End If
        IsModified = True
    End Sub

End Class
