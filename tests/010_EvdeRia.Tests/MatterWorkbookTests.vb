Imports System.IO
Imports System.Xml.Linq
Imports Xunit

' The matter workbook: the desktop program asks Excel to open one for a matter. Every matter workbook is made behind the
' spreadsheet library's licence check, which no licence passes here: the request is answered with a failure and
' Excel stays as it was.
<Collection("Excel")>
Public Class MatterWorkbookTests

    Private ReadOnly _session As ExcelSession

    Public Sub New(session As ExcelSession)
        _session = session
    End Sub

    ''' <summary>Waits for the file the automation answers a request with.</summary>
    Private Shared Function WaitForFile(file As String, Optional seconds As Integer = 30) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        While Not IO.File.Exists(file) AndAlso DateTime.Now < until
            Threading.Thread.Sleep(200)
        End While
        Return IO.File.Exists(file)
    End Function

    <Fact>
    Public Sub TheDesktopsRequestToOpenAMatterWorkbookStopsAtTheLicenceCheck()
        Dim host = _session.Host
        Dim workbooks = host.Application.Workbooks.Count
        Dim matter As New MatterWorkbook(Path.Combine(_session.Instance.Root, "matter"), "Costs.xlsx")
        Dim request = matter.OpenRequest(_session.Instance.RequestsToOffice)

        Dim response = Path.Combine(Path.GetDirectoryName(_session.Instance.RequestsToOffice), "Response", Path.GetFileName(request))
        Assert.True(WaitForFile(response))
        Assert.Equal("-1", XElement.Load(response).Element("Result").Value)
        Assert.False(File.Exists(request))
        Assert.Equal(workbooks, host.Application.Workbooks.Count)
        Assert.Empty(BrilaTro.OfficeApplications.Excel.Excel.WorkbookCollection)
        Assert.False(host.RibbonItem("TabHome_grpTalveRexumentControl").Visible)
    End Sub

    ''' <summary>The desktop program opens an email's attachment in Excel: the workbook opens and the answer is success.</summary>
    <Fact>
    Public Sub TheDesktopsRequestToOpenAnAttachmentOpensItAndAnswersSuccess()
        Dim file = _session.MakeWorkbookFile("Invoice.csv", "Item,Amount", "Search fee,120")
        Dim request = Path.Combine(_session.Instance.RequestsToOffice, $"{Process.GetCurrentProcess().Id}_{Guid.NewGuid():N}.xml")
        LeapInstance.Save(request, <LEAP_Data><Action>Open_Attachment</Action><Current_Path><%= file %></Current_Path><Name>Invoice</Name></LEAP_Data>)

        Dim response = Path.Combine(Path.GetDirectoryName(_session.Instance.RequestsToOffice), "Response", Path.GetFileName(request))
        Assert.True(WaitForFile(response))
        Assert.Equal("0", XElement.Load(response).Element("Result").Value)
        Assert.Contains(file, _session.Host.Application.Workbooks.Cast(Of Microsoft.Office.Interop.Excel.Workbook)().Select(Function(w) w.FullName))
    End Sub

End Class
