Imports ElriZa.Content.Models

''' <summary>
''' Edits one parameter of a question's prompt: its name (shown in the prompt as {name}) and the
''' value it takes (a mapping chosen in fMapping). OK hands back the edited copy in Value.
''' </summary>
Public Class fPromptParameter
    Inherits Form

    Private ReadOnly txtName As New TextBox With {.Location = New Point(110, 12), .Size = New Size(260, 24)}
    Private WithEvents mapValue As New ucMappingValue With {.Location = New Point(110, 44), .Size = New Size(260, 28)}
    Private ReadOnly _InsertPaneData As InsertPaneSettings

    Public Property AskId As String
    Public Property Value As LeapAskPromptParameter

    Public Sub New(ByVal insertPaneData As InsertPaneSettings, ByVal parameter As LeapAskPromptParameter)
        _InsertPaneData = insertPaneData
        Value = CType(parameter.Clone(), LeapAskPromptParameter)
        Text = "Prompt Parameter"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(384, 124)
        Controls.Add(New Label With {.Text = "Name", .Location = New Point(12, 15), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Value", .Location = New Point(12, 50), .AutoSize = True})
        Controls.AddRange({txtName, mapValue})
        txtName.Text = Value.ParameterName
        mapValue.Value = Value.MappingValue
        Dim cmdOK As New Button With {.Text = "OK", .Location = New Point(214, 88), .Size = New Size(76, 26)}
        Dim cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(296, 88), .Size = New Size(76, 26)}
        Controls.AddRange({cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        AddHandler cmdOK.Click, AddressOf cmdOK_Click
    End Sub

    Private Sub mapValue_EditMapping(sender As Object, e As EventArgs) Handles mapValue.EditMapping
        Dim frm As New fMapping(_InsertPaneData, mapValue.Value)
        frm.AllowedMappingTypes = ucMapping.ALLMAPPING
        frm.RestrictDatatype = False
        ' A question's parameter cannot take its value from the question itself.
        If Not String.IsNullOrEmpty(AskId) Then
            frm.ExcludedMapping = New LeapValue With {.MappingType = ElriZa.Content.Contracts.Models.MappingType.Ask, .Mapping = AskId}
        End If
        If frm.ShowDialog() = DialogResult.OK Then mapValue.Value = frm.Mapping
    End Sub

    ''' <summary>A name is needed, and it may hold no brace, as it is written into the prompt as {name}.</summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs)
        Dim sName As String = txtName.Text.Trim()
        If sName = String.Empty OrElse sName.IndexOfAny({"{"c, "}"c}) >= 0 Then
            MsgBox("Enter a parameter name without braces.", MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
            Return
        End If
        Value.ParameterName = sName
        Value.MappingValue = mapValue.Value
        DialogResult = DialogResult.OK
    End Sub

End Class
