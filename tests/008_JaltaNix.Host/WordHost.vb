' Host example: does Word's part for the Word add-in (008_JaltaNix) and no more. It makes the Word stand-in application,
' makes ThisAddIn with the VSTO stand-in's factory, loads the ribbon, raises Startup, opens a document and "clicks"
' ribbon buttons by their names, then raises Shutdown.
'   mono JaltaNixHost.exe <document> [<ribbon control name> ...]
' "@N" puts the caret at character N. A document "-" opens none: Word waits (up to a minute) for the desktop program's request to open one.
Imports System.Reflection
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Public Class WordHost

    Public ReadOnly Application As New Microsoft.Office.Interop.Word.Application()
    Public ReadOnly AddIn As IEntryPoint
    Public ReadOnly Ribbon As JaltaNix.RenmeNiaRibbon

    ''' <summary>Starts the add-in as Word does and waits (up to the timeout) for its delayed start-up to finish.</summary>
    Public Sub New(Optional timeoutSeconds As Integer = 60)
        Application.Visible = True
        AddIn = New JaltaNix.ThisAddIn(New Microsoft.Office.Tools.Word.ApplicationFactory(Application), Nothing)
        AddIn.Initialize(Nothing)
        AddIn.InitializeDataBindings()
        ' Office loads the add-in's ribbon before it raises Startup.
        Ribbon = New JaltaNix.RenmeNiaRibbon()
        Ribbon.PerformLoad()
        AddIn.FinishInitialization()
        Dim until = DateTime.Now.AddSeconds(timeoutSeconds)
        While Not JaltaNix.ThisAddIn.AddinActive AndAlso DateTime.Now < until
            Threading.Thread.Sleep(100)
        End While
    End Sub

    Public Function Open(path As String) As Microsoft.Office.Interop.Word.Document
        Return Application.Documents.Open(path)
    End Function

    ''' <summary>The user clicks the ribbon control of that name (a group's name clicks its dialog launcher).</summary>
    Public Sub Click(name As String)
        If name.StartsWith("@") Then ' the user puts the caret at that character
            Application.Selection.End = CInt(name.Substring(1)) : Application.Selection.Start = CInt(name.Substring(1))
            Return
        End If
        Dim control = Ribbon.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)?.GetValue(Ribbon)
        If TypeOf control Is RibbonButton Then
            DirectCast(control, RibbonButton).PerformClick()
        ElseIf TypeOf control Is RibbonGroup Then
            DirectCast(control, RibbonGroup).PerformDialogLauncherClick()
        Else
            Throw New ArgumentException("The ribbon has no button " & name)
        End If
    End Sub

    Public Sub Shutdown()
        AddIn.OnShutdown()
    End Sub

End Class

Module Program

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: JaltaNixHost.exe <document|-> [<ribbon button name>|@<caret position> ...]")
            Return 2
        End If
        Dim host As New WordHost()
        Console.WriteLine("add-in active: " & JaltaNix.ThisAddIn.AddinActive)
        For Each template As Microsoft.Office.Interop.Word.AddIn In host.Application.AddIns
            Console.WriteLine("template add-in {0}: {1}", template.Name, If(template.Installed, "installed", "not installed"))
        Next
        Dim until = DateTime.Now.AddMinutes(1)
        While args(0) = "-" AndAlso host.Application.Documents.Count = 0 AndAlso DateTime.Now < until
            Threading.Thread.Sleep(200)
        End While
        ' The user looks at the document once the add-in has finished with it.
        Threading.Thread.Sleep(3000)
        Dim document = If(args(0) <> "-", host.Open(IO.Path.GetFullPath(args(0))), If(host.Application.Documents.Count > 0, host.Application.ActiveDocument, Nothing))
        Console.WriteLine("opened: " & If(document?.FullName, "none"))
        For Each name In args.Skip(1)
            Try
                host.Click(name)
                Threading.Thread.Sleep(500)
            Catch ex As Exception
                Console.WriteLine("clicked {0}: {1}: {2}", name, ex.GetType().Name, ex.Message) : If Environment.GetEnvironmentVariable("HOST_TRACE") IsNot Nothing Then Console.WriteLine(ex.StackTrace)
                Continue For
            End Try
            Dim active = If(host.Application.Documents.Count > 0, host.Application.ActiveDocument, Nothing)
            Console.WriteLine("clicked {0}: documents open {1}, active {2}, status bar '{3}'", name, host.Application.Documents.Count,
                              If(active Is Nothing, "-", active.FullName), host.Application.StatusBar)
            If active IsNot Nothing Then Console.WriteLine("  text: " & active.Content.Text.Replace(vbCr, " | "))
        Next
        host.Shutdown()
        Return 0
    End Function

End Module
