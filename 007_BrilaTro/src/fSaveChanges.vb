''' <summary>
''' Asks whether the edits to one item are saved (Yes), dropped (No) or kept open (Cancel).
''' </summary>
Public Class fSaveChanges
    Inherits Form

    Public Sub New(ByVal itemName As String)
        Text = My.AutomationSettings.ApplicationName
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(380, 110)
        Controls.Add(New Label With {.Text = $"Do you want to save the changes to {itemName}?", .Location = New Point(12, 14), .Size = New Size(356, 44)})
        Dim iLeft As Integer = 130
        For Each oResult In {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
            Dim oButton As New Button With {.Text = If(oResult = DialogResult.Yes, "Save", If(oResult = DialogResult.No, "Don't save", "Cancel")), .DialogResult = oResult, .Location = New Point(iLeft, 70), .Size = New Size(76, 26)}
            Controls.Add(oButton)
            If oResult = DialogResult.Yes Then AcceptButton = oButton
            If oResult = DialogResult.Cancel Then CancelButton = oButton
            iLeft += 82
        Next
    End Sub

End Class
