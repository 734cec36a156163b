Imports System.IO
Imports System.Xml.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' What the desktop program hands Excel for a matter: a workbook file (.xlsx) whose fields are defined names over
''' cells, and the request to open it for a matter, dropped where the automation watches for requests.
''' </summary>
Public Class MatterWorkbook

    Public ReadOnly MatterId As Guid = Guid.NewGuid()
    Public ReadOnly WorkbookId As Guid = Guid.NewGuid()
    Public ReadOnly File As String

    ''' <summary>A sheet "Costs" with the client's name in B1 (field ClientName) and the matter number in B2 (MatterNumber).</summary>
    Public Sub New(folder As String, name As String)
        File = Path.Combine(folder, name)
        Directory.CreateDirectory(folder)
        Using document = SpreadsheetDocument.Create(File, SpreadsheetDocumentType.Workbook)
            Dim workbookPart = document.AddWorkbookPart()
            Dim sheetPart = workbookPart.AddNewPart(Of WorksheetPart)()
            Dim data As New SheetData(
                New Row(New Cell With {.CellReference = "A1", .DataType = CellValues.InlineString, .InlineString = New InlineString(New Text("Client"))},
                        New Cell With {.CellReference = "B1", .DataType = CellValues.InlineString, .InlineString = New InlineString(New Text("Ann Lee"))}) With {.RowIndex = 1},
                New Row(New Cell With {.CellReference = "A2", .DataType = CellValues.InlineString, .InlineString = New InlineString(New Text("Matter"))},
                        New Cell With {.CellReference = "B2", .DataType = CellValues.InlineString, .InlineString = New InlineString(New Text("M-1042"))}) With {.RowIndex = 2})
            sheetPart.Worksheet = New Worksheet(data)
            workbookPart.Workbook = New Workbook(
                New Sheets(New Sheet With {.Id = workbookPart.GetIdOfPart(sheetPart), .SheetId = 1, .Name = "Costs"}),
                New DefinedNames(New DefinedName("Costs!$B$1") With {.Name = "ClientName"},
                                 New DefinedName("Costs!$B$2") With {.Name = "MatterNumber"}))
        End Using
    End Sub

    ''' <summary>The desktop program's request to open the workbook for the matter, named for the Excel process it is for.</summary>
    Public Function OpenRequest(requestFolder As String) As String
        Dim request = Path.Combine(requestFolder, $"{Process.GetCurrentProcess().Id}_{Guid.NewGuid():N}.xml")
        LeapInstance.Save(request, New XElement("LEAP_Data",
            New XElement("Action", "OPEN_DOCUMENT"),
            New XElement("Document_Path", File),
            New XElement("Name", Path.GetFileNameWithoutExtension(File)),
            New XElement("MatterId", MatterId),
            New XElement("Code_Document", WorkbookId),
            New XElement("DocumentId", Guid.NewGuid()),
            New XElement("Origin", "Existing"),
            New XElement("Billable", "true"),
            New XElement("TimeRecordedMatter", "true")))
        Return request
    End Function

End Class
