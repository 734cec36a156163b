' Host example: does Excel's part for the Excel add-in (010_EvdeRia) and no more. It makes the Excel stand-in
' application, makes ThisAddIn with the VSTO stand-in's factory, loads the add-in's ribbon and raises Startup (the order
' Office keeps), opens a workbook, "clicks" ribbon buttons by their names, then raises Shutdown.
'   mono EvdeRiaHost.exe <workbook> [<ribbon button name> ...]
Imports System.Reflection
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Public Class ExcelHost

    Public ReadOnly Application As New Microsoft.Office.Interop.Excel.Application()
    Public ReadOnly AddIn As IEntryPoint
    Public ReadOnly Ribbon As EvdeRia.RenmeNiaRibbon

    Public Sub New()
        Application.Visible = True
        AddIn = New EvdeRia.ThisAddIn(New Microsoft.Office.Tools.Excel.ApplicationFactory(Application), Nothing)
        AddIn.Initialize(Nothing)
        AddIn.InitializeDataBindings()
        Ribbon = New EvdeRia.RenmeNiaRibbon()
        Ribbon.PerformLoad()
        AddIn.FinishInitialization()
    End Sub

    Public Function Open(path As String) As Microsoft.Office.Interop.Excel.Workbook
        Return Application.Workbooks.Open(path)
    End Function

    ''' <summary>The user clicks the ribbon control of that name (a group's name clicks its dialog launcher).</summary>
    Public Sub Click(name As String)
        Dim control = RibbonItem(name)
        If TypeOf control Is RibbonButton Then
            DirectCast(control, RibbonButton).PerformClick()
        ElseIf TypeOf control Is RibbonGroup Then
            DirectCast(control, RibbonGroup).PerformDialogLauncherClick()
        Else
            Throw New ArgumentException("The ribbon has no button " & name)
        End If
    End Sub

    ''' <summary>The ribbon's tab, group or button of that name, as Office shows it.</summary>
    Public Function RibbonItem(name As String) As Object
        Return Ribbon.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)?.GetValue(Ribbon)
    End Function

    Public Sub Shutdown()
        AddIn.OnShutdown()
    End Sub

End Class

Module Program

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: EvdeRiaHost.exe <workbook> [<ribbon button name> ...]")
            Return 2
        End If
        ' The user at the screen: a modal box the add-in shows (a message, a form) is read out and closed.
        AnswerModalBoxes()
        Dim host As New ExcelHost()
        Console.WriteLine("add-in active: " & EvdeRia.ThisAddIn.AddinActive)
        Dim workbook = host.Open(IO.Path.GetFullPath(args(0)))
        Console.WriteLine("opened: {0}; ribbon shows {1}", workbook.FullName,
                          If(host.RibbonItem("TabHome_grpTalveRexumentControl").Visible, "the matter's buttons", "Save to Matter"))
        For Each name In args.Skip(1)
            host.Click(name)
            Dim active = host.Application.ActiveWorkbook
            Console.WriteLine("clicked {0} (now '{1}'): workbooks open {2}, active {3}, status bar '{4}'", name, host.RibbonItem(name).Label,
                              host.Application.Workbooks.Count, If(active Is Nothing, "-", active.FullName), host.Application.StatusBar)
        Next
        host.Shutdown()
        Return 0
    End Function

End Module
