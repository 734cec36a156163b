' Lets the user pick a field through a search dialog and shows the chosen field's table and field
' names. The browse handler passes the matter GUID and auth token from the enclosing insert
' control into the dialog. Only when the dialog returns OK is its field XML stored and copied into
' the two labels.
Imports ElriZa.Core.Application.ContentDtos

Friend Class Word_ucInsertIf_Field
    ''' <summary>
    ''' Looked up from Parent on every access rather than cached.
    ''' </summary>
    Private ReadOnly Property ParentInsertField As ucInsert
        Get
            Return My.UserControls.UserControls.GetUserControlInsert(Parent)
        End Get
    End Property
    Friend oFieldXML As XElement = Nothing
    Friend SelectedField As AlbeRel = Nothing
    Friend SelectedTable As LEAPTable = Nothing

    Private Sub cmdBrowse_Click(sender As Object, e As EventArgs) Handles cmdBrowse.Click
        ' The selection is read inside the Using block, before the dialog is disposed.
        Using oFindFieldForm = New Word_fFindField
            oFindFieldForm.MatterGUID = ParentInsertField.MatterGUID
            oFindFieldForm.AuthToken = ParentInsertField.AuthToken
            If oFindFieldForm.ShowDialog() = DialogResult.OK Then
                SetSelectedField(oFindFieldForm)
            End If
        End Using
    End Sub

    Private Sub SetSelectedField(oFindFieldForm As Word_fFindField)
        oFieldXML = oFindFieldForm.SelectedFieldInfo
        ' If the TableName element is absent, Value on the empty sequence gives Nothing, so the
        ' label shows blank.
        lblTable.Text = oFieldXML.<TableName>.Value
        lblFieldName.Text = oFieldXML.<FieldName>.Value
    End Sub
End Class
