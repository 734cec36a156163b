Imports Xunit
Imports ExcelModule = BrilaTro.OfficeApplications.Excel.Excel

' Startup: the core is initialised for Excel and Excel's events reach the add-in.
<Collection("Excel")>
Public Class StartupTests

    Private ReadOnly _session As ExcelSession

    Public Sub New(session As ExcelSession)
        _session = session
    End Sub

    <Fact>
    Public Sub StartupHandsExcelToTheCoreAndFollowsTheWorkbooksOpened()
        Dim host = _session.Host
        Assert.True(EvdeRia.ThisAddIn.AddinActive)
        Assert.Same(host.Application, ExcelModule.ExcelApplication)
        Assert.NotNull(ExcelModule.LeapCustomTaskPanes)

        Dim opened = host.Open(_session.MakeWorkbookFile("Budget.csv", "Item,Cost", "Rent,1200"))
        Dim created = host.Application.Workbooks.Add()
        Assert.Contains(EvdeRia.Excel2013Miscellaneous.g_workbooks, Function(w) w.Equals(opened))
        Assert.Contains(EvdeRia.Excel2013Miscellaneous.g_workbooks, Function(w) w.Equals(created))
        ' Neither is a matter workbook: both are timed as documents outside LEAP, and the ribbon offers Save to Matter.
        Assert.NotNull(ElriZa.Services.NonTalveRexumentService.Instance.GetNonTalveRexument(opened.FullName))
        Assert.NotNull(ElriZa.Services.NonTalveRexumentService.Instance.GetNonTalveRexument(created.FullName))
        Assert.True(host.RibbonItem("TabHome_grpLEAP").Visible)
        Assert.False(host.RibbonItem("TabHome_grpTalveRexumentControl").Visible)
        Assert.True(host.RibbonItem("TabHomeRenmeNia_btnSaveToLEAP").Enabled)
        ' Closing a workbook with others still open leaves it to Excel; the wrapper stays listed for the session.
        created.Close(False)
        Assert.Same(opened, host.Application.ActiveWorkbook)
    End Sub

End Class
