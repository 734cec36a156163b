Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Buttons on a workbook that no matter knows: the matter's buttons refuse it, the billable toggle stays off.
<Collection("Excel")>
Public Class NonMatterWorkbookTests

    Private ReadOnly _session As ExcelSession

    Public Sub New(session As ExcelSession)
        _session = session
    End Sub

    ''' <summary>Clicks the button and answers the message box it shows with OK, as the user would; returns the box's
    ''' buttons and caption (Nothing when no box came).</summary>
    Private Function ClickAndAnswer(name As String) As String
        Dim text As String = Nothing
        Dim answer As New Threading.Thread(
            Sub()
                Dim until = DateTime.Now.AddSeconds(20)
                While DateTime.Now < until
                    Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault()
                    If box IsNot Nothing Then
                        box.Invoke(Sub()
                                       text = String.Join(" ", box.Controls.Cast(Of Control)().Select(Function(c) c.Text)) & " " & box.Text
                                       box.Close()
                                   End Sub)
                        Exit While
                    End If
                    Threading.Thread.Sleep(100)
                End While
            End Sub)
        answer.Start()
        _session.Host.Click(name)
        answer.Join()
        Return text
    End Function

    <Fact>
    Public Sub TheMattersButtonsRefuseAWorkbookNoMatterKnows()
        Dim host = _session.Host
        Dim workbook = host.Open(_session.MakeWorkbookFile("Notes.csv", "Note,Date", "Call back,Monday"))
        Dim sent = Directory.GetFiles(_session.Instance.RequestsToDesktop).Length

        Dim message = ClickAndAnswer("TabHomeTalveRexumentControl_btnUpdate")

        Assert.Equal("OK " & BrilaTro.Public.PublicInformation.ApplicationName, message)
        Assert.Equal(sent, Directory.GetFiles(_session.Instance.RequestsToDesktop).Length)
        host.Click("TabHomeActivity_btnIsBillable")
        Assert.Equal("Not Billable", host.RibbonItem("TabHomeActivity_btnIsBillable").Label)
        Assert.Same(workbook, host.Application.ActiveWorkbook)
    End Sub

    ''' <summary>Save to Matter while the desktop program runs: when the matter dialog fails (WPF does not run here), the
    ''' "Loading Matters..." window it was shown for goes away.</summary>
    <Fact>
    Public Sub SaveToMatter_HidesTheLoadingWindowWhenTheDialogFails()
        _session.Host.Open(_session.MakeWorkbookFile("Fees.csv", "Item,Amount", "Search fee,120"))
        Dim desktop = Path.Combine(_session.Instance.Root, "brilalio")
        If Not File.Exists(desktop) Then File.Copy("/bin/sleep", desktop)
        Using running = Process.Start(desktop, "60")
            _session.Host.Click("TabHomeRenmeNia_btnSaveToLEAP")
            running.Kill()
        End Using
        Assert.Equal("", BrilaTro.Tools.StatusForm.StatusFormMessage)
    End Sub

End Class
