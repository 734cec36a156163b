' Builds Open XML table cells, each holding one paragraph that carries a single text run only when
' text is supplied.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Wd = DocumentFormat.OpenXml.Wordprocessing

Module mOpenXMLTable
    ''' <summary>
    ''' Returns a new cell, empty unless text is given
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReturnNewCell(ByVal sText As String) As TableCell
        Dim oTableCell As New TableCell()
        Dim oParagraph As New Paragraph()
        Dim oRun As New Run()
        Dim oText As New Text()
        ' A null or empty string leaves the paragraph without a run, but the cell still gets the
        ' paragraph that a table cell must contain.
        If Not String.IsNullOrEmpty(sText) Then
            oText.Text = sText
            oRun.Append(oText)
            oParagraph.Append(oRun)
        End If
        oTableCell.Append(oParagraph)
        Return oTableCell
    End Function
End Module
