Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

<Collection("word")>
Public Class WordbillTests

    Private ReadOnly _word As WordAddInFixture

    Public Sub New(word As WordAddInFixture)
        _word = word
    End Sub

    ''' <summary>The Wordbill button opens the insert pane on the bill's data; inserting its fee table from the pane
    ''' fills the table from the bill file.</summary>
    <Fact>
    Public Sub WordbillPane_InsertsTheFeeTableFromTheBillData()
        Const billGuid As String = "3f2504e0-4f89-11d3-9a0c-0305e82c3301"
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Wordbill.xml"),
                  Path.Combine(_word.Root, "local", "NordeDor", "CDE", WordAddInFixture.UserGuid, "Wordbill_" & billGuid & ".xml"), True)
        Dim bill = _word.Host.Application.Documents.Add()
        bill.Content.Text = "Tax invoice" & vbCr & vbCr & "Thank you" & vbCr
        bill.CustomXMLParts.Add("<ns0:LEAPWordCustomPart xmlns:ns0=""http://LEAPWordCustomPart.com""><LEAPUniqueCode>" & billGuid & "</LEAPUniqueCode></ns0:LEAPWordCustomPart>")
        _word.Host.Click("RenmeNiaExpressWordbill_btnInsert")

        Dim pane = BrilaTro.OfficeApplications.Word.Word.LeapCustomTaskPanes.Cast(Of Microsoft.Office.Tools.CustomTaskPane)().Single(Function(p) p.Title = "Wordbill")
        Dim fields = Friendly(Friendly(pane.Control, "oInsertField"), "lvFields")
        Dim shown = DirectCast(fields, ListView).Handle ' the pane is on screen
        _word.Host.Application.Selection.Start = 12 : _word.Host.Application.Selection.End = 12
        DirectCast(fields, ListView).Items.Cast(Of ListViewItem)().Single(Function(i) CStr(i.Tag) = "LEAPWordbillData").Selected = True
        DirectCast(Friendly(Friendly(pane.Control, "oInsertField"), "cmdInsert"), Button).PerformClick()

        Assert.Contains("Initial conference", bill.Content.Text)
        Assert.Contains("1150.00", bill.Content.Text)
    End Sub

    ''' <summary>Insert RapidPay disables the Wordbill buttons while it inserts and gives them back shortly after.</summary>
    <Fact>
    Public Sub InsertRapidPay_EnablesTheWordbillButtonsAgain()
        _word.Host.Open(_word.MakeDocument("rapidpay.xml"))
        _word.Host.Click("RenmeNiaExpressWordbill_btnInsertRapidPayFooter")
        Threading.Thread.Sleep(4000)
        Assert.True(_word.Host.Ribbon.RenmeNiaExpressWordbill_btnInsertRapidPayFooter.Enabled)
    End Sub

    ''' <summary>A control's Friend member (the user's view of the pane).</summary>
    Private Shared Function Friendly(control As Object, name As String) As Object
        Return control.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(control)
    End Function

End Class
