Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' A Word stand-in document as the add-in meets it: some text with the three Wordbill bookmarks, the LEAP
''' custom XML part naming the document's GUID, and (optionally) its bill XML in a fresh data directory.
''' </summary>
Friend Class BillDocument
    Public Const DocumentGuid As String = "3f2504e0-4f89-11d3-9a0c-0305e82c3301"

    Public ReadOnly Application As Word.Application = New Word.Application()
    Public ReadOnly Document As Word.Document
    Public ReadOnly DataDirectory As New IO.DirectoryInfo(IO.Path.Combine(IO.Path.GetTempPath(), "lwb-" & Guid.NewGuid.ToString("N")))

    Public Sub New(Optional ByVal bWithBillXml As Boolean = True)
        ' As on Windows: %ProgramData% is set and holds the desktop program's Cloud folder (no .UK/.US marker: AU).
        If String.IsNullOrEmpty(Environ("ProgramData")) Then Environment.SetEnvironmentVariable("ProgramData", IO.Path.Combine(IO.Path.GetTempPath(), "lwb-programdata"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Environ("ProgramData"), "RenmeNia\Cloud"))
        Document = Application.Documents.Add()
        Document.Content.Text = "Tax invoice" & vbCr & vbCr & vbCr & vbCr & "Thank you" & vbCr
        Document.Bookmarks.Add("LEAPWordbillData", Document.Range(12, 12))
        Document.Bookmarks.Add("LEAPWordbillFeeSummary", Document.Range(13, 13))
        Document.Bookmarks.Add("LEAPWordbillSectionSummary", Document.Range(14, 14))
        Document.CustomXMLParts.Add("<ns0:LEAPWordCustomPart xmlns:ns0=""http://LEAPWordCustomPart.com""><LEAPUniqueCode>" & DocumentGuid & "</LEAPUniqueCode></ns0:LEAPWordCustomPart>")
        DataDirectory.Create()
        If bWithBillXml Then IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Wordbill.xml"), DataFile)
    End Sub

    Public ReadOnly Property DataFile As String
        Get
            Return IO.Path.Combine(DataDirectory.FullName, "Wordbill_" & DocumentGuid & ".xml")
        End Get
    End Property

    ''' <summary>The cell texts of a table, row by row, cells joined with "|".</summary>
    Public Shared Function Rows(ByVal oTable As Word.Table) As List(Of String)
        Dim oRows As New List(Of String)
        For Each oRow As Word.Row In oTable.Rows
            Dim oCells As New List(Of String)
            For Each oCell As Word.Cell In oRow.Cells
                oCells.Add(oCell.Range.Text.TrimEnd(ChrW(13), ChrW(7)))
            Next
            oRows.Add(String.Join("|", oCells))
        Next
        Return oRows
    End Function

    Public Function Variable(ByVal sName As String) As String
        For Each oVariable As Word.Variable In Document.Variables
            If oVariable.Name = sName Then Return oVariable.Value
        Next
        Return Nothing
    End Function
End Class
