' Handles the choices grid's right-click menu for deleting and reordering rows, the menu items
' that insert is-empty and is-not-empty conditions for the selected ask, and creation of a new ask
' group. Nested types tag tree nodes and name view modes. The right-click handler stores the
' clicked row in rowIndex, which the delete item reads later, and edits set IsModified.
' UIControlTypeItem pairs display text with a LeapAskUIType.
Imports System.Text.RegularExpressions
Imports ElriZa.Content.Contracts.Enumerations
Imports ElriZa.Content.Contracts.Interfaces
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Content.Models
Imports ElriZa.Content.Models.FunctionParameters
Imports ElriZa.Content.Models.Metadata
Imports ElriZa.Services.Logging

Partial Friend Class ucInsertAskView
    Inherits System.Windows.Forms.UserControl

    Private Sub dgvChoices_CellMouseUp(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvChoices.CellMouseUp
        ' Acts only on a right-click over an existing row; header clicks give RowIndex -1, and the
        ' uncommitted new row is left alone.
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso Not dgvChoices.Rows(e.RowIndex).IsNewRow Then
            dgvChoices.Rows(e.RowIndex).Selected = True
            ' Saved for tsDeleteOption_Click, which runs after the menu item is clicked and has no
            ' mouse event to read the row from.
            rowIndex = e.RowIndex
            dgvChoices.CurrentCell = dgvChoices.Rows(e.RowIndex).Cells(1)
            menuChoices.Show(dgvChoices, e.Location)
            menuChoices.Show(Cursor.Position)
        End If
    End Sub

    Private Sub tsDeleteOption_Click(sender As Object, e As EventArgs) Handles tsDeleteOption.Click
        ' Re-checks the stored row because removing the uncommitted new row from a DataGridView
        ' throws.
        If Not dgvChoices.Rows(rowIndex).IsNewRow Then
            dgvChoices.Rows.RemoveAt(rowIndex)
            IsModified = True
        End If
    End Sub

    Private Sub tsMoveChoiceUp_Click(sender As Object, e As EventArgs) Handles tsMoveChoiceUp.Click
        MoveUp(dgvChoices)
    End Sub

    Private Sub tsMoveChoiceDown_Click(sender As Object, e As EventArgs) Handles tsMoveChoiceDown.Click
        MoveDown(dgvChoices)
    End Sub

    Private Sub chkConditionValueNotEmpty_CheckedChanged(sender As Object, e As EventArgs) Handles chkConditionValueNotEmpty.CheckedChanged
        ' A not-empty test needs no comparison value, so the text box is disabled while the box is
        ' checked.
        txtConditionTestValue.Enabled = Not chkConditionValueNotEmpty.Checked
    End Sub

    Private Sub menuInsertAsIsEmpty_Click(sender As Object, e As EventArgs) Handles menuInsertAsIsEmpty.Click
        Try
            ' Create Field in new second paragraph of condition
            Dim leapAsk = CType(CType(tvAsks.SelectedNode.Tag, NodeTag).Item, LeapAsk)
            CreateAlbeRelFromAsk(leapAsk, False, LeapValueOps.NullValue)
        Catch err As Exception
            _logger.[Error](err)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(err, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Sub menuInsertAsIsNotEmpty_Click(sender As Object, e As EventArgs) Handles menuInsertAsIsNotEmpty.Click
        Try
            ' Create Field in new second paragraph of condition
            Dim leapAsk = CType(CType(tvAsks.SelectedNode.Tag, NodeTag).Item, LeapAsk)
            CreateAlbeRelFromAsk(leapAsk, False, LeapValueOps.NotNullValue)
        Catch err As Exception
            _logger.[Error](err)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(err, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Sub tsNewGroup_Click(sender As Object, e As EventArgs) Handles tsNewGroup.Click
        Try
            ' Stops quietly when the compatibility check on _TalveRex fails, before any group is
            ' created.
            If Not WordContentControls.CheckContentControlsCompatibility(_TalveRex) Then
                Return
            End If

            If CanChangeCurrentItem() Then
                Dim group As LeapAskGroup = Nothing

                ' Existing group names are collected so MakeNameUnique can adjust the base name
                ' "NewGroup" to differ from all of them.
                Dim all = _LeapAskGroupList.Select(Function(a) a.Name).ToList()
                Dim groupName = UniqueNaming.MakeNameUnique("NewGroup", all)
                group = New LeapAskGroup With {
                .Name = groupName
            }

                AddNewAskGroupNode(group)
                HighlightCurrentNode()
                LoadItem(group)

                ' Edit mode plus a selected, focused name box let the user type over the generated
                ' name straight away.
                SetToEditMode()
                IsModified = True
                txtName.SelectAll()
                txtName.Focus()
            End If
        Catch err As Exception
            _logger.[Error](err)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(err, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Class NodeTag
        Public Property Type As QuestionNodeTypes
        Public Property Item As Object
        Public Sub New(item As Object)
            Me.Item = item
            ' Compares the exact runtime type, so only a LeapAsk itself counts as a question; any
            ' other object, a LeapAsk subclass included, is tagged as a group, and a Nothing item
            ' throws here.
            If item.[GetType]() Is GetType(LeapAsk) Then
                Me.Type = QuestionNodeTypes.Question
            Else
                Me.Type = QuestionNodeTypes.Group
            End If
        End Sub
    End Class

    Private Enum DragDropLocationMode
        MoveBeforeQuestion
        MoveAfterQuestion
        MoveBeforeGroup
        MoveAfterGroup
        MoveInsideGroup
    End Enum

    Private Enum InputMode
        View
        Edit
    End Enum

    Private Enum QuestionNodeTypes
        Question
        Group
    End Enum


End Class

Public Class UIControlTypeItem

    Public Property Text As String
    Public Property Value As LeapAskUIType
    Public Sub New(text As String, value As LeapAskUIType)
        Me.Text = text
        Me.Value = value
    End Sub
End Class
