Imports Microsoft.Office.Tools

''' <summary>
''' The documents of this Word session and the lookup of the add-in's task panes by the document GUID their
''' control carries in its Tag.
''' </summary>
Public Module mWord2013Miscellaneous

    Public g_oDocuments As New List(Of Word2013Document)

    ''' <summary>The first of the document's panes, or Nothing (also for an empty GUID).</summary>
    Public Function ReturnCustomTaskPane(sDocumentGUID As String) As CustomTaskPane
        Return ReturnCustomTaskPanes(sDocumentGUID).FirstOrDefault()
    End Function

    ''' <summary>Every task pane whose control's Tag is the document GUID; none for an empty GUID.</summary>
    Public Function ReturnCustomTaskPanes(sDocumentGUID As String) As List(Of CustomTaskPane)
        Dim panes As New List(Of CustomTaskPane)
        If String.IsNullOrEmpty(sDocumentGUID) OrElse ThisAddIn.LEAPCustomTaskPanes Is Nothing Then Return panes

        For Each pane As CustomTaskPane In ThisAddIn.LEAPCustomTaskPanes
            If pane.Control IsNot Nothing AndAlso sDocumentGUID.Equals(CStr(pane.Control.Tag), StringComparison.OrdinalIgnoreCase) Then
                panes.Add(pane)
            End If
        Next
        Return panes
    End Function

End Module
