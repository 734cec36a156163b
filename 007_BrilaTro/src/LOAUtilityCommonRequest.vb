' Routes a field-to-text conversion request to the Excel or Word converter by the extension of the
' request's Document_Path.
Imports System.Xml.Linq
Imports ElriZa.Services.Logging
Imports ElriZa.Core
Imports ElriZa.Services

Public Module LOAUtilityCommonRequest

    Public Sub PerformConvertFieldsToText(m_oRequestXML As XElement, m_oRequestFileInfo As IO.FileInfo)
        Dim sDocumentPath As String = m_oRequestXML.Elements("Document_Path").Value
        Dim fi As New IO.FileInfo(sDocumentPath)
        ' Extension includes the dot; "Report.XLSX" gives ".xlsx", which contains "xls", so it
        ' goes to Excel, while anything else goes to Word.
        If fi.Extension.ToLower().Contains("xls") Then
            OfficeApplications.Excel.ExcelFieldConversion.PerformConvertFieldsToText(m_oRequestXML, m_oRequestFileInfo)
        Else 'word
            OfficeApplications.Word.WordFieldConversion.PerformConvertFieldsToText(m_oRequestXML, m_oRequestFileInfo)
        End If
    End Sub

End Module
