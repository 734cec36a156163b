' Builds a tree of questions and question groups, fills the editor controls from the selected
' node, and writes edits back through the ask service and into the Word document. PopulateList
' fills the tree from the service's two lists, and selecting a node runs EditSelectedNode, which
' passes the node's item to one of the two LoadItem overloads. LoadItem sets _CurrentItemId,
' _CurrentItemType, _originalName and IsModified, and Save later reads these to choose between
' SaveLeapAsk and SaveGroup. Both save paths validate, extract the item from the inputs, reject
' duplicate names and assign a new GUID when the item has no Id. They then persist it, merge its
' content controls and raise a document update event.
Imports System.ComponentModel.DataAnnotations
Imports ElriZa.Content
Imports ElriZa.Content.Interop
Imports ElriZa.Content.Models
Imports ElriZa.Services
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.OfficeApplications.Word

Friend Partial Class ucInsertAskView
    Inherits System.Windows.Forms.UserControl


#Region "Private Variables"

#End Region

    ''' <summary>
    ''' Group nodes are created only when the first question naming that group is met, so a group's
    ''' place in the list follows its first question. A question whose GroupId matches no group goes
    ''' to the top level. Nodes are appended to tvAsks without clearing it first.
    ''' </summary>
    Private Sub PopulateList()
        _LeapAskList = _LeapAskService.GetAsks()
        _LeapAskGroupList = _LeapAskService.GetLeapAskGroups
        Dim list As IList(Of TreeNode) = New List(Of TreeNode)()
        Dim nodeDict = New Dictionary(Of String, TreeNode)()
        Dim dummyGroups = New List(Of LeapAskGroup)()
        ' A copy, so that removing groups that have questions leaves _LeapAskGroupList intact;
        ' whatever remains afterwards are the groups with no questions.
        dummyGroups.AddRange(_LeapAskGroupList)
        For Each ask In _LeapAskList
            If Not String.IsNullOrEmpty(ask.GroupId) Then
                Dim groupNode As TreeNode = Nothing
                If nodeDict.ContainsKey(ask.GroupId) Then
                    groupNode = nodeDict(ask.GroupId)
                Else
                    ' When no group has this Id, groupNode stays Nothing and the question falls
                    ' through to the top level below.
                    Dim groupInfo = _LeapAskGroupList.FirstOrDefault(Function(a) a.Id = ask.GroupId)
                    If groupInfo IsNot Nothing Then
                        groupNode = ConvertToTreeNode(groupInfo)
                        nodeDict.Add(ask.GroupId, groupNode)
                        list.Add(groupNode)
                        dummyGroups.Remove(groupInfo)
                    End If
                End If

                Dim node = ConvertToTreeNode(ask)
                If groupNode IsNot Nothing Then
                    groupNode.Nodes.Add(node)
                Else
                    list.Add(node)
                End If
            Else
                Dim node = ConvertToTreeNode(ask)
                list.Add(node)
            End If
        Next

        For Each group In dummyGroups
            Dim node = ConvertToTreeNode(group)
            ' Empty groups are placed by their stored Index. For example, with three nodes already
            ' in the list, Index 1 puts the group second and shifts the rest down. List.Insert
            ' throws ArgumentOutOfRangeException if Index is larger than the current count.
            list.Insert(group.Index, node)
        Next
        tvAsks.Nodes.AddRange(list.ToArray())
    End Sub


    ''' <summary>
    ''' Returns the cached node for groupId, or else builds a new node from _LeapAskGroupList
    ''' without caching it. Returns Nothing when the id is unknown.
    ''' </summary>
    Private Function GetGroupNode(groupNodeDict As Dictionary(Of String, TreeNode), groupId As String) As TreeNode
        Dim groupNode As TreeNode = Nothing
        If groupNodeDict.ContainsKey(groupId) Then
            groupNode = groupNodeDict(groupId)
        Else
            Dim groupInfo = _LeapAskGroupList.FirstOrDefault(Function(a) a.Id = groupId)
            If groupInfo IsNot Nothing Then
                groupNode = ConvertToTreeNode(groupInfo)
            End If
        End If

        Return groupNode
    End Function

    Private Sub tvAsks_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvAsks.AfterSelect
        ' While _DisableSelectEvent is set, a selection change does not load anything into the
        ' editor.
        If Not _DisableSelectEvent Then
            EditSelectedNode()
        End If
    End Sub
    ''' <summary>
    ''' Reselecting the item that is already loaded returns early, so the editor fields are not
    ''' reset from the stored item.
    ''' </summary>
    Private Sub EditSelectedNode()
        Dim tag = GetCurrentItem()
        If tag.Type = QuestionNodeTypes.Question Then
            Dim ask = CType(tag.Item, LeapAsk)
            If _CurrentItemId = ask.Id Then
                Return
            End If
            LoadItem(ask)
            SetToEditMode()
            HighlightCurrentNode()
        Else
            Dim group = CType(tag.Item, LeapAskGroup)
            If _CurrentItemId = group.Id Then
                Return
            End If
            LoadItem(group)
            SetToEditMode()
            HighlightCurrentNode()
        End If

    End Sub

    ''' <summary>
    ''' Single answers are offered six UI types and list answers two. DisplayMember and ValueMember
    ''' name the Text and Value properties of UIControlTypeItem.
    ''' </summary>
    Private Sub PopulateUiControlTypeDropDownList(ansType As LeapAskAnswerType)
        cboUIControlType.DisplayMember = "Text"
        cboUIControlType.ValueMember = "Value"
        cboUIControlType.Items.Clear()
        If ansType = LeapAskAnswerType.Single Then
            cboUIControlType.Items.Add(CreateComboboxItem(LeapAskUIType.Text))
            cboUIControlType.Items.Add(CreateComboboxItem(LeapAskUIType.Date))
            cboUIControlType.Items.Add(CreateComboboxItem(LeapAskUIType.Dropdown))
            cboUIControlType.Items.Add(CreateComboboxItem(LeapAskUIType.MultiSelect))
            cboUIControlType.Items.Add(CreateComboboxItem(LeapAskUIType.Checkbox))
            cboUIControlType.Items.Add(CreateComboboxItem(LeapAskUIType.TextArea))
        Else
            cboUIControlType.Items.Add(CreateComboboxItem(LeapAskUIType.Listview))
            cboUIControlType.Items.Add(CreateComboboxItem(LeapAskUIType.Radios))
        End If
    End Sub
    Private Function CreateComboboxItem(uiType As LeapAskUIType) As UIControlTypeItem
        Return New UIControlTypeItem(uiType.GetDescription(), uiType)
    End Function
    ''' <summary>
    ''' Starts at index 0, so a type not offered for the current answer mode falls back to the first
    ''' entry. For example, Listview with Single answers selects Text. The requested uiType is still
    ''' remembered unchanged.
    ''' </summary>
    Private Sub SetUiControlType(uiType As LeapAskUIType)
        cboUIControlType.SelectedIndex = 0
        For Each item As UIControlTypeItem In cboUIControlType.Items
            If item.Value = uiType Then
                cboUIControlType.SelectedItem = item
                Exit For
            End If
        Next
        RememberLastUIType(uiType)
    End Sub

    ''' <summary>
    ''' Keeps a separate last choice for single and list mode, chosen by whichever radio button is
    ''' checked at the time of the call.
    ''' </summary>
    Private Sub RememberLastUIType(uiType As LeapAskUIType)
        If rbSingle.Checked Then
            _SingleUIType = uiType
        Else
            _ListUIType = uiType
        End If
    End Sub

    Private Sub LoadItem(ask As LeapAsk)
        If ask Is Nothing Then
            Return
        End If
        Try
            ' Detaching these handlers stops the control changes made below from firing their
            ' change logic. The Finally block reattaches them even if loading throws.
            RemoveHandler cboUIControlType.SelectedIndexChanged, AddressOf cboUIControlType_SelectedIndexChanged
            RemoveHandler rbStaticDefaultText.CheckedChanged, AddressOf rbStaticDefaultText_CheckedChanged
            RemoveHandler rbStaticList.CheckedChanged, AddressOf rbStaticList_CheckedChanged
            ' Questions get the choices, condition and parameter tabs, rebuilt in that order.
            TabControl1.TabPages.Clear()
            TabControl1.TabPages.Add(tpChoices)
            TabControl1.TabPages.Add(tpCondition)
            TabControl1.TabPages.Add(tpPromptParameters)
            txtName.Text = ask.Name
            _originalName = ask.Name
            If ask.PromptWithParameters IsNot Nothing Then
                ' The literal strings "null" and "undefined" count as no value, so the plain
                ' Prompt is shown instead.
                If ask.PromptWithParameters = "null" OrElse ask.PromptWithParameters = "undefined" Then
                    ask.PromptWithParameters = Nothing
                End If
            End If
            _CurrentItemId = ask.Id
            _CurrentItemType = ask.TypeName

            If ask.PromptWithParameters Is Nothing Then
                txtPrompt.Text = ask.Prompt
            Else
                txtPrompt.Text = ask.PromptWithParameters
            End If
            If ask.AnswerType = LeapAskAnswerType.Single Then
                rbSingle.Checked = True
            Else
                rbList.Checked = True
            End If
            PopulateUiControlTypeDropDownList(ask.AnswerType)
            Dim uiType = ask.DetermineUITypeForOldAsks()
            SetUiControlType(uiType)
            ' Resets every answer input to its static, empty state, so values from the previously
            ' loaded item do not remain when the type-specific loader below fills in only part of
            ' them.
            dgvChoices.Rows.Clear()
            txtAnswer.Text = String.Empty
            rbUnchecked.Checked = True
            mapOptionsMapping.Value = Nothing
            mapDefaultTextMapping.Value = Nothing
            mapDefaultStateMapping.Value = Nothing
            rbStaticDefaultText.Checked = True
            rbStaticList.Checked = True
            rbStaticDefaultState.Checked = True

            ' Text, TextArea and Date use the text page, and Checkbox uses the checkbox page.
            ' Every other type, such as Dropdown, MultiSelect, Listview and Radios, uses the list
            ' page.
            Select Case uiType
                Case LeapAskUIType.Text, LeapAskUIType.TextArea
                    LoadTextTabPage(ask)
                Case LeapAskUIType.Date
                    LoadTextTabPage(ask)
                Case LeapAskUIType.Checkbox
                    LoadCheckboxTabPage(ask)
                Case Else
                    LoadListTabPage(ask)
            End Select

            LoadPropmtParameters(ask.PromptParameters)
            ' When ConditionUnmetDisplay has no value, the default display mode is loaded.
            LoadCondition(ask.Condition, ask.ConditionTestValue, ask.ConditionUnmetDisplay.GetValueOrDefault())
            ' Cleared last, after all the control changes above that might otherwise mark the item
            ' as modified.
            IsModified = False
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        Finally
            AddHandler cboUIControlType.SelectedIndexChanged, AddressOf cboUIControlType_SelectedIndexChanged
            AddHandler rbStaticDefaultText.CheckedChanged, AddressOf rbStaticDefaultText_CheckedChanged
            AddHandler rbStaticList.CheckedChanged, AddressOf rbStaticList_CheckedChanged
        End Try
    End Sub
    ''' <summary>
    ''' Groups have no answer settings, so only the condition and parameter tabs are shown.
    ''' </summary>
    Private Sub LoadItem(group As LeapAskGroup)
        If group Is Nothing Then
            Return
        End If

        Try
            RemoveHandler cboUIControlType.SelectedIndexChanged, AddressOf cboUIControlType_SelectedIndexChanged
            RemoveHandler rbStaticDefaultText.CheckedChanged, AddressOf rbStaticDefaultText_CheckedChanged
            RemoveHandler rbStaticList.CheckedChanged, AddressOf rbStaticList_CheckedChanged
            TabControl1.TabPages.Clear()
            TabControl1.TabPages.Add(tpCondition)
            TabControl1.TabPages.Add(tpPromptParameters)
            txtName.Text = group.Name
            _originalName = group.Name
            If group.TextWithParameters IsNot Nothing Then
                If group.TextWithParameters = "null" OrElse group.TextWithParameters = "undefined" Then
                    group.TextWithParameters = Nothing
                End If
            End If
            _CurrentItemId = group.Id
            _CurrentItemType = group.TypeName
            If group.TextWithParameters Is Nothing Then
                txtPrompt.Text = group.Text
            Else
                txtPrompt.Text = group.TextWithParameters
            End If
            LoadPropmtParameters(group.PromptParameters)
            LoadCondition(group.Condition, group.ConditionTestValue, group.ConditionUnmetDisplay.GetValueOrDefault())
            IsModified = False

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        Finally

        End Try
    End Sub
    Private Sub LoadCondition(condition As LeapValue, conditionTestValue As String, conditionUnmetDisplay As AskDisplayMode)
        ' A missing condition is shown as an empty Static mapping, so the mapping control always
        ' receives a value.
        mapCondition.Value = If(condition Is Nothing, New LeapValue() With {.MappingType = ElriZa.Content.Contracts.Models.MappingType.[Static]}, condition)
        txtConditionTestValue.Text = conditionTestValue
        ' "[NOTEMPTY]" is a sentinel, not a real test value. When it is present, the check box is
        ' ticked and the text box is emptied and disabled. Any other value is shown as typed, with
        ' the box left editable.
        chkConditionValueNotEmpty.Checked = conditionTestValue = "[NOTEMPTY]"
        txtConditionTestValue.Enabled = Not chkConditionValueNotEmpty.Checked
        txtConditionTestValue.Text = IIf(chkConditionValueNotEmpty.Checked, String.Empty, conditionTestValue)
        Dim mode As AskDisplayMode
        System.Enum.TryParse(conditionUnmetDisplay, mode)

        ' Only Hide selects rbHidden, and every other mode selects rbDisabled.
        If mode = AskDisplayMode.Hide Then
            rbHidden.Checked = True
        Else
            rbDisabled.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Clears the grid first, so a Nothing list leaves it empty instead of keeping the previous
    ''' item's parameters.
    ''' </summary>
    Private Sub LoadPropmtParameters(promptParams As List(Of LeapAskPromptParameter))
        dgParameters.Rows.Clear()

        If promptParams IsNot Nothing Then
            For Each p In promptParams
                AddParamstoGridview(p)
            Next
        End If
    End Sub

    Private Sub LoadTextTabPage(ask As LeapAsk)
        tabAnswerType.SelectedTab = tpText
        ' A default mapped to a non-Static source is shown on the from-field tab. Otherwise the
        ' static DefaultValue is shown as text.
        If ask.DefaultTextAnswer IsNot Nothing AndAlso ask.DefaultTextAnswer.MappingType <> ElriZa.Content.Contracts.Models.MappingType.[Static] Then
            rbDeafultTextFromField.Checked = True
            tabDefaultText.SelectedTab = tpTextFromField
            mapDefaultTextMapping.Value = ask.DefaultTextAnswer
        Else
            rbStaticDefaultText.Checked = True
            tabDefaultText.SelectedTab = tpStaticText
            txtAnswer.Text = ask.DefaultValue
            txtAnswer.Focus()
        End If
    End Sub

    Private Sub LoadListTabPage(ask As LeapAsk)
        tabAnswerType.SelectedTab = tpList
        ' A non-Static options mapping is shown on the from-field tab. Otherwise the stored
        ' options are listed in the grid.
        If ask.OptionsMapping IsNot Nothing AndAlso ask.OptionsMapping.MappingType <> ElriZa.Content.Contracts.Models.MappingType.[Static] Then
            rbListFromField.Checked = True
            tabSourceList.SelectedTab = tpListFromField
            mapOptionsMapping.Value = ask.OptionsMapping
        Else
            rbStaticList.Checked = True
            tabSourceList.SelectedTab = tpStaticList
            Dim cols = dgvChoices.Columns
            dgvChoices.Rows.Clear()
            For Each choice In ask.Options
                ' Each option row is cloned from the grid's row 0, so it has the grid's columns.
                ' This relies on a row still being at index 0 after Rows.Clear.
                Dim row = CType(dgvChoices.Rows(0).Clone(), DataGridViewRow)
                row.Cells(cols("colText").Index).Value = choice.Text
                row.Cells(cols("colValue").Index).Value = choice.Value
                row.Cells(cols("colIsDefault").Index).Value = choice.IsDefault
                dgvChoices.Rows.Add(row)
            Next
        End If
    End Sub

    Private Sub LoadCheckboxTabPage(ask As LeapAsk)
        tabAnswerType.SelectedTab = tpCheckbox
        If ask.DefaultTextAnswer IsNot Nothing AndAlso ask.DefaultTextAnswer.MappingType <> ElriZa.Content.Contracts.Models.MappingType.[Static] Then
            rbFromFieldDefaultState.Checked = True
            tabDefaultCheckboxState.SelectedTab = tpFromFieldDefaultState
            mapDefaultStateMapping.Value = ask.DefaultTextAnswer
        Else
            rbStaticDefaultState.Checked = True
            tabDefaultCheckboxState.SelectedTab = tpStaticDefaultState
            ' Only the exact string "true" ticks rbChecked. Any other value, such as "True",
            ' leaves the unchecked state that LoadItem set earlier.
            rbChecked.Checked = ask.DefaultValue = "true"
        End If
    End Sub

    ''' <summary>
    ''' Null or empty means Single. Otherwise Enum.Parse matches case-sensitively and throws
    ''' ArgumentException for an unknown name.
    ''' </summary>
    Private Function ParseAnswerType(answerType As String) As LeapAskAnswerType
        If String.IsNullOrEmpty(answerType) Then
            Return LeapAskAnswerType.Single
        Else
            Return [Enum].Parse(GetType(LeapAskAnswerType), answerType)
        End If
    End Function
    Private Sub cmdSave_Click(sender As System.Object, e As System.EventArgs) Handles cmdSave.Click
        Save()
    End Sub

    ''' <summary>
    ''' Dispatches on the type name that LoadItem stored, so any value other than "Question" is
    ''' saved as a group.
    ''' </summary>
    Function Save() As Boolean
        If _CurrentItemType = "Question" Then
            Return SaveLeapAsk()
        Else
            Return SaveGroup()
        End If
    End Function

    Private Function SaveLeapAsk() As Boolean
        ' Nothing is validated or written when the item is unchanged, and the call still counts as
        ' a success.
        If Not _IsModified Then Return True

        Dim result As Boolean

        Try
            ValidateInputs()

            Dim ask = ExtractLeapAskFromInputs()

            ' The name check runs before an Id is assigned, so a duplicate is rejected before
            ' anything is added to _LeapAskList.
            If IsLeapAskAlreadyExists(ask) Then
                Throw New ValidationException("Question with the same name already exists")
            End If

            ' An empty Id marks a question that has not been saved yet. It gets a GUID here, which
            ' also becomes the current item id.
            Dim isNewAsk = String.IsNullOrEmpty(ask.Id)

            If isNewAsk Then
                'Generate an ID and update node
                ask.Id = Guid.NewGuid().ToString()
                _CurrentItemId = ask.Id

                'Add new Ask to list
                _LeapAskList.Add(ask)
            End If

            'update name display with prefix
            tvAsks.SelectedNode.Text = ask.Name

            ask.IsModified = True
            ' The service receives the question's zero-based position among all questions in tree
            ' order, as computed by GetQuestionIndex.
            Dim index As Integer = GetQuestionIndex(tvAsks.SelectedNode)
            _LeapAskService.AddOrUpdate(ask, index)
            ' Must run before _originalName is updated on the next line, because it compares the
            ' old name with the new one to decide whether to retitle controls.
            UpdateContentControlsTitle(ask)
            _originalName = ask.Name

            If isNewAsk Then
                UpdateGroupsOrder(ask)
                WordInsertFieldCommon.AddTalveRexumentData(_TalveRex)
            End If

            ' Content controls are identified by type and Id. For example, Id "abc" gives
            ' "LEAPAsk/abc".
            Dim ctrlIdsToMerge = New List(Of String) From {String.Format("LEAPAsk/{0}", ask.Id)}
            Word.MergeDocumentContentControls(_TalveRex, ctrlIdsToMerge)

            _TalveRex.LeapEventsService.SendUpdateDocumentEvent(_TalveRex.WordDocument)

            ask.IsModified = False
            IsModified = False
            _TalveRex.RobinHavePendingChanges = True
            result = True
        Catch vex As ValidationException
            _logger.Error(vex, Nothing)
            ErrorHandlerUtils.ShowExpectedError(vex, My.AutomationSettings.ApplicationName, "")
            result = Nothing
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only a question at the top level can shift the ordering of groups, so questions inside a
    ''' group return early.
    ''' </summary>
    Private Sub UpdateGroupsOrder(ask As LeapAsk)
        If Not String.IsNullOrEmpty(ask.GroupId) Then Return
        Dim groupOrder = Me.GetGroupsOrder()

        If groupOrder.Count > 0 Then
            _LeapAskService.UpdateOrders(groupOrder, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Walks backwards from the node to count the questions before it in flattened tree order. A
    ''' top-level question counts 1, a top-level group counts its children, and a nested node counts
    ''' its Index + 1 and then jumps to its parent's previous sibling. With Q1, G(Q2, Q3), Q4,
    ''' selecting Q4 gives 1 + 2 + 1 = 4 and returns 3. Selecting Q3 gives 2 + 1 = 3 and returns 2.
    ''' </summary>
    Private Function GetQuestionIndex(node As TreeNode)
        Dim index = 0
        Do
            If node.Level = 0 Then
                Dim tag = CType(node.Tag, NodeTag)
                If tag.Type = QuestionNodeTypes.Question Then
                    index += 1
                Else
                    index += node.Nodes.Count
                End If
                node = node.PrevNode
            Else
                index += (node.Index + 1)
                node = node.Parent.PrevNode
            End If
        Loop While node IsNot Nothing
        Return index - 1
    End Function

    Private Function SaveGroup() As Boolean
        ' Follows the same steps as SaveLeapAsk, but the group is persisted through PersistGroups
        ' and takes no position index.
        If Not _IsModified Then Return True
        Dim result As Boolean

        Try
            ValidateInputs()

            Dim group = ExtractLeapAskGroupFromInputs()
            If IsGroupAlreadyExists(group) Then
                Throw New ValidationException("Group with the same name already exists")
            End If

            Dim isNewAskGroup = String.IsNullOrEmpty(group.Id)

            If isNewAskGroup Then
                'Generate an ID and update node
                group.Id = Guid.NewGuid().ToString()
                _CurrentItemId = group.Id

                'Add new group to list
                _LeapAskGroupList.Add(group)
            End If

            'update name display with prefix
            tvAsks.SelectedNode.Text = group.Name

            PersistGroups(group)
            _originalName = group.Name

            If isNewAskGroup Then
                WordInsertFieldCommon.AddTalveRexumentData(_TalveRex)
            End If

            ' For example, group Id "abc" gives the control id "LEAPAskGroup/abc".
            Dim ctrlIdsToMerge = New List(Of String) From {String.Format("LEAPAskGroup/{0}", group.Id)}
            Word.MergeDocumentContentControls(_TalveRex, ctrlIdsToMerge)

            _TalveRex.LeapEventsService.SendUpdateDocumentEvent(_TalveRex.WordDocument)

            IsModified = False
            _TalveRex.RobinHavePendingChanges = True
            result = True
        Catch vex As ValidationException
            _logger.Error(vex, Nothing)
            ErrorHandlerUtils.ShowExpectedError(vex, My.AutomationSettings.ApplicationName, "")
            result = Nothing
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs only when the name differs from _originalName. It finds the document fields mapped to
    ''' this question's Id and renames every content control whose tag parses to one of those field
    ''' ids. Errors are logged and do not fail the save.
    ''' </summary>
    Private Sub UpdateContentControlsTitle(ask As LeapAsk)
        Try
            If _originalName <> ask.Name Then
                Dim docInfo = _TalveRex.GetTalveRexumentInfo()
                Dim fieldIds = _customXmlService.GetFields(Of ElriZa.Content.Models.AlbeRel)(docInfo, Function(a) a.MappingType = ElriZa.Content.Contracts.Models.MappingType.Ask AndAlso a.Mapping = ask.Id) _
                                      .Select(Function(a) a.Id).ToList()

                If fieldIds.Count > 0 Then
                    Dim contentCtrls = ContentControlUtils.GetAllContentControls(docInfo.WordDocument)

                    For Each ctrl In contentCtrls
                        Dim itemId = ContentControlUtils.ParseIdOnTag(ctrl.Tag)
                        If Not fieldIds.Contains(itemId) Then Continue For
                        ctrl.Title = ask.Name
                    Next
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no node is selected.
    ''' </summary>
    Private Function GetCurrentItem() As NodeTag
        If tvAsks.SelectedNode IsNot Nothing Then
            Return CType(tvAsks.SelectedNode.Tag, NodeTag)
        Else
            Return Nothing
        End If
    End Function

End Class
