Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Wd = DocumentFormat.OpenXml.Wordprocessing
Imports Word = Microsoft.Office.Interop.Word

Module mOpenXMLHelper

    ''' <summary>
    ''' A Word package in memory whose body holds the range's paragraphs, ready to be opened, changed and
    ''' put back over the range with Range.InsertXML.
    ''' </summary>
    Public Function GetPackageStreamFromRange(ByVal oRange As Word.Range) As Stream
        Dim oStream As New MemoryStream()
        Using oDocument As WordprocessingDocument = WordprocessingDocument.Create(oStream, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Dim oBody As New Wd.Body()
            For Each sParagraph As String In oRange.Text.TrimEnd(vbCr).Split(vbCr)
                oBody.Append(New Wd.Paragraph(New Wd.Run(New Wd.Text(sParagraph))))
            Next
            oDocument.AddMainDocumentPart().Document = New Wd.Document(oBody)
        End Using
        oStream.Position = 0
        Return oStream
    End Function

    ''' <summary>
    ''' The package as one flat XML document (pkg:package), the form Range.InsertXML takes.
    ''' </summary>
    Public Function ConvertPackageToXML(ByVal oPackage As OpenXmlPackage) As XElement
        Return oPackage.ToFlatOpcDocument().Root
    End Function

    ''' <summary>
    ''' Section headings above the bill tables are shown in Word's Heading 2 style.
    ''' </summary>
    Public Sub ApplySectionHeadingStyle(ByVal oRange As Word.Range)
        oRange.Style = "Heading 2"
    End Sub

End Module
