Imports Microsoft.Office.Tools

''' <summary>
''' The workbooks of this Excel session and the lookup of the add-in's task panes by the workbook GUID their
''' control carries in its Tag.
''' </summary>
Public Module Excel2013Miscellaneous

    Public g_workbooks As New List(Of Excel2013Workbook)

    ''' <summary>The workbook's task pane, or Nothing.</summary>
    Public Function ReturnCustomTaskPane(workbookGUID As Guid) As CustomTaskPane
        If ThisAddIn.LEAPCustomTaskPanes Is Nothing Then Return Nothing
        For Each pane As CustomTaskPane In ThisAddIn.LEAPCustomTaskPanes
            If pane.Control IsNot Nothing AndAlso workbookGUID.ToString().Equals(CStr(pane.Control.Tag), StringComparison.OrdinalIgnoreCase) Then
                Return pane
            End If
        Next
        Return Nothing
    End Function

End Module
