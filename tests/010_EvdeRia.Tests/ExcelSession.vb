Imports System.IO
Imports Xunit

''' <summary>One Excel with the add-in started in it, on a desktop install made for the run (the add-in is started once
''' per process, as Office starts it).</summary>
Public Class ExcelSession
    ' Office registers where its program is; the Excel stand-in's assembly takes the place of Excel.exe.
    Public ReadOnly Instance As New LeapInstance("Excel.exe", GetType(Microsoft.Office.Interop.Excel.Application).Assembly.Location)
    Public ReadOnly Host As New EvdeRiaHost.ExcelHost()

    ''' <summary>A plain workbook file (comma-separated cells) that no matter knows.</summary>
    Public Function MakeWorkbookFile(name As String, ParamArray lines As String()) As String
        Dim file = Path.Combine(Instance.Root, "files", name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function
End Class

<CollectionDefinition("Excel")>
Public Class ExcelCollection
    Implements ICollectionFixture(Of ExcelSession)
End Class
