' Host example: does Outlook's part for the Outlook add-in (031_DalvaZa) and no more. It makes the Outlook stand-in
' application with its main window, makes ThisAddIn with the VSTO stand-in's factory, asks the add-in's ribbon for its
' XML (GetCustomUI for each of Outlook's ribbon ids), raises Startup, makes and opens items, calls the callbacks the XML
' names for a control (with an IRibbonControl of that id whose Context is the window), then raises Shutdown. An error in
' a window's event is reported and the window goes on, as with Continue in Office's error box.
'   mono DalvaZaHost.exe <folder for the items>
Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class OutlookHost

    Public Shared ReadOnly RibbonIds As String() = {"Microsoft.Outlook.Explorer", "Microsoft.Outlook.Mail.Read", "Microsoft.Outlook.Mail.Compose",
                                                   "Microsoft.Outlook.Task", "Microsoft.Outlook.Appointment"}

    ''' <summary>The control Office hands a callback: its id and the window it sits in.</summary>
    Public Class RibbonControl
        Implements IRibbonControl
        Public Sub New(id As String, context As Object)
            Me.Id = id
            Me.Context = context
        End Sub
        Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
        Public ReadOnly Property Tag As String = "" Implements IRibbonControl.Tag
    End Class

    ''' <summary>What Office keeps from onLoad: the ribbon's invalidations, counted.</summary>
    Public Class RibbonUI
        Implements IRibbonUI
        Public Invalidations As Integer
        Public Sub Invalidate() Implements IRibbonUI.Invalidate
            Invalidations += 1
        End Sub
        Public Sub InvalidateControl(ControlID As String) Implements IRibbonUI.InvalidateControl
            Invalidations += 1
        End Sub
    End Class

    Public ReadOnly Application As Outlook.Application = New Outlook.Application()
    Public ReadOnly Explorer As Outlook.Explorer
    Public ReadOnly AddIn As DalvaZa.ThisAddIn
    Public ReadOnly Ribbon As IRibbonExtensibility
    Public ReadOnly RibbonXml As New Dictionary(Of String, XDocument)
    Public ReadOnly UI As New RibbonUI

    Public Sub New()
        ' An error in a window's event (painting one) is reported and the window goes on, as Office's error box lets the
        ' user Continue; Mono's own handling ends every window instead (fAttachments' header painter needs visual styles,
        ' which Mono lacks here).
        AddHandler Windows.Forms.Application.ThreadException, Sub(sender, e) Console.Error.WriteLine(e.Exception.Message)
        Explorer = Application.Explorers.Add(Application.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox))
        AddIn = New DalvaZa.ThisAddIn(New Microsoft.Office.Tools.Outlook.Factory(Application), Nothing)
        Dim entry As IEntryPoint = AddIn
        entry.Initialize(Nothing)
        Ribbon = AddIn.RibbonExtensibility
        For Each id In RibbonIds
            Dim xml = Ribbon.GetCustomUI(id)
            RibbonXml(id) = If(String.IsNullOrEmpty(xml), Nothing, XDocument.Parse(xml))
            If RibbonXml(id) IsNot Nothing Then Call_(RibbonXml(id).Root.Attribute("onLoad").Value, UI)
        Next
        entry.InitializeDataBindings()
        entry.FinishInitialization()
    End Sub

    ''' <summary>The callback the ribbon XML names in that attribute of that control (Nothing when it names none).</summary>
    Public Function CallbackName(ribbonId As String, controlId As String, attribute As String) As String
        Dim control = RibbonXml(ribbonId).Descendants().FirstOrDefault(Function(e) CStr(e.Attribute("id")) = controlId)
        If control Is Nothing Then Throw New ArgumentException($"{ribbonId} has no control {controlId}")
        Return CStr(control.Attribute(attribute))
    End Function

    ''' <summary>Office's call of a control's callback (onAction, getLabel, getVisible, getEnabled, getImage).</summary>
    Public Function Invoke(ribbonId As String, controlId As String, attribute As String, context As Object) As Object
        Dim name = CallbackName(ribbonId, controlId, attribute)
        If name Is Nothing Then Throw New ArgumentException($"{controlId} has no {attribute}")
        Return Call_(name, New RibbonControl(controlId, context))
    End Function

    Private Function Call_(name As String, argument As Object) As Object
        Dim method = Ribbon.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Public)
        If method Is Nothing Then Throw New MissingMethodException(Ribbon.GetType().Name, name)
        Return method.Invoke(Ribbon, {argument})
    End Function

    ''' <summary>A mail from someone else (address: name.surname@example.com) to the user, delivered to the Inbox as Outlook delivers
    ''' it (sent, with its sent and received times and its sender).</summary>
    Public Function Receive(subject As String, sender As String, ParamArray attachments As String()) As Outlook.MailItem
        Dim mail As Outlook.MailItem = Application.CreateItem(Outlook.OlItemType.olMailItem)
        mail.Subject = subject
        mail.Body = "Body of " & subject
        mail.Recipients.Add(Application.Session.CurrentUser.Address)
        For Each attachment In attachments
            mail.Attachments.Add(attachment)
        Next
        mail.Deliver(Application.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox), sender, sender.Replace(" ", ".").ToLower() & "@example.com")
        Return mail
    End Function

    ''' <summary>
    ''' Outlook started by the user has a main window, so the add-in records its process in the connection file as the host
    ''' application, which the sign-in token is given to (a preview pane's gets none); Mono gives no process a main window
    ''' handle, so the add-in records a preview pane here. This records the origin given for this process (the add-in reads
    ''' the file at each sign-in).
    ''' </summary>
    Public Sub RecordOrigin(Optional origin As String = "HostApplication")
        Dim connection = BrilaTro.My.AutomationSettings.HostApplication.ConnectionFileNamePath.FullName
        Dim instances = XElement.Load(connection)
        instances.<Instance>.Where(Function(i) i.<PID>.Value = CStr(Diagnostics.Process.GetCurrentProcess().Id)).Elements("Origin").ToList().ForEach(Sub(o) o.Value = origin)
        instances.Save(connection)
    End Sub

    Public Sub Shutdown()
        Dim entry As IEntryPoint = AddIn
        entry.OnShutdown()
    End Sub

End Class
