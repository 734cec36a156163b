''' <summary>
''' A document's full name before Word saved it, handed to the thread that waits for the save to end and then
''' renames the tracking entry when the name has changed.
''' </summary>
Public Class DocumentNameChangeInfo

    Public Sub New(oldName As String, document As Microsoft.Office.Interop.Word.Document)
        Me.OldName = oldName
        Me.Document = document
    End Sub

    Public ReadOnly Property OldName As String

    Public ReadOnly Property Document As Microsoft.Office.Interop.Word.Document

End Class
