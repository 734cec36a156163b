Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' The classes run one after another: Mono, loading the add-in's assemblies for several test classes started side by side,
' crashed the test process (SIGSEGV) or failed every test with "Method has zero rva".
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The status window (on a thread of its own) as the actions show it: a message shown right after the window was hidden
''' comes up in a new window.
''' </summary>
Public Class StatusFormTests

    <Fact>
    Public Sub ShowHideShowInARowShowsTheSecondMessageInANewWindow()
        Tools.StatusForm.StatusFormShow("Loading Matters...")
        Assert.True(SpinWait.SpinUntil(Function() Window("Loading Matters...") IsNot Nothing, 30000))
        Dim first = Window("Loading Matters...")

        Tools.StatusForm.StatusFormHide()
        Tools.StatusForm.StatusFormShow("Saving to Matter...")

        Assert.True(SpinWait.SpinUntil(Function() Window("Saving to Matter...") IsNot Nothing, 30000))
        Assert.NotSame(first, Window("Saving to Matter..."))
        Tools.StatusForm.StatusFormHide()
    End Sub

    ''' <summary>The status window showing this message, Nothing while none is.</summary>
    Private Function Window(message As String) As Form
        Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "fStatus" AndAlso f.Controls.Find("lblText", True).Single().Text = message)
    End Function

End Class
