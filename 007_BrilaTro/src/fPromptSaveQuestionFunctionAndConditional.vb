''' <summary>
''' Lists the questions, functions and conditional fields of the insert pane that have unsaved edits
''' ("Question/Name") and asks whether they are all saved (Yes), all dropped (No) or the pane stays open (Cancel).
''' </summary>
Public Class fPromptSaveQuestionFunctionAndConditional
    Inherits Form

    Public Sub New(ByVal itemList As List(Of String))
        Text = My.AutomationSettings.ApplicationName
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(400, 250)
        Controls.Add(New Label With {.Text = "These items have changes that are not saved:", .Location = New Point(12, 12), .AutoSize = True})
        Dim lstItems As New ListBox With {.Location = New Point(12, 36), .Size = New Size(376, 160)}
        lstItems.Items.AddRange(itemList.Cast(Of Object)().ToArray())
        Controls.Add(lstItems)
        Dim iLeft As Integer = 150
        For Each oResult In {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
            Dim oButton As New Button With {.Text = If(oResult = DialogResult.Yes, "Save all", If(oResult = DialogResult.No, "Discard", "Cancel")), .DialogResult = oResult, .Location = New Point(iLeft, 212), .Size = New Size(76, 26)}
            Controls.Add(oButton)
            If oResult = DialogResult.Cancel Then CancelButton = oButton
            iLeft += 82
        Next
    End Sub

End Class
