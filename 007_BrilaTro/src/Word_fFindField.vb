Imports ElriZa.Services
Imports ElriZa.Services.Logging

''' <summary>
''' Lists the tables of the matter and their fields; OK hands back the chosen one as
''' SelectedFieldInfo (&lt;Field&gt; with TableName, FieldName and the merge name DocName).
''' </summary>
Friend Class Word_fFindField
    Inherits Form

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(Word_fFindField))
    Private ReadOnly tvFields As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
    Private ReadOnly cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Enabled = False, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
    Private ReadOnly cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}

    Public Property MatterGUID As Guid
    Public Property AuthToken As String
    Public Property SelectedFieldInfo As XElement

    Public Sub New()
        Text = "Find Field"
        Size = New Size(420, 520)
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ' As wide as the form from the start, so the buttons anchored to its right edge stay inside it.
        Dim pnlButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 40, .Width = ClientSize.Width}
        cmdOK.SetBounds(230, 8, 80, 26)
        cmdCancel.SetBounds(318, 8, 80, 26)
        pnlButtons.Controls.AddRange({cmdOK, cmdCancel})
        Controls.Add(tvFields)
        Controls.Add(pnlButtons)
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        AddHandler tvFields.AfterSelect, Sub(s, e) cmdOK.Enabled = e.Node.Parent IsNot Nothing
        AddHandler tvFields.NodeMouseDoubleClick, Sub(s, e) If e.Node.Parent IsNot Nothing Then DialogResult = DialogResult.OK
        AddHandler cmdOK.Click, Sub(s, e) SetSelection()
        AddHandler FormClosing, Sub(s, e) If DialogResult = DialogResult.OK Then SetSelection()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Try
            Dim cardRelations As New List(Of CardRelation)
            For Each oTable In My.Matters.LocalZendaLio.GetLocalZendaLio(MatterGUID, False, Nothing, False, cardRelations).OfType(Of LocalLeapTable)()
                Dim oTableNode = tvFields.Nodes.Add(oTable.tableName)
                For Each oField In oTable.AlbeRels(False, AuthToken)
                    oTableNode.Nodes.Add(oField.name).Tag = oField.docName
                Next
            Next
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    Private Sub SetSelection()
        Dim oNode = tvFields.SelectedNode
        If oNode Is Nothing OrElse oNode.Parent Is Nothing Then Return
        SelectedFieldInfo = <Field><TableName><%= oNode.Parent.Text %></TableName><FieldName><%= oNode.Text %></FieldName><DocName><%= oNode.Tag %></DocName></Field>
    End Sub

End Class
