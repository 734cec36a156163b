' Runs the add-in's lifetime inside Outlook. Startup wires assembly resolution, dependency
' injection, logging, event handlers and theme watching, then hands the Outlook application and
' folder item collections to shared helpers. It marks the add-in active only after each checked
' initialisation step succeeds. From then on, explorer and inspector events wrap each new window
' or opened mail, appointment or task item and keep the wrapper in global lists, while idle
' detection and Windows session lock and unlock pause and resume time recording on the tracked
' email. A per-email Insert Field task pane is found through a GUID held in its control's Tag, and
' Shutdown, also reached from Application.Quit, releases COM objects and detaches handlers.
Imports ElriZa.Services
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Interfaces
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Contracts.Models
Imports BrilaTro
Imports BrilaTro.Public
Imports BrilaTro.Public.DirectoryPaths
Imports BrilaTro.Modules.Auth
Imports System.Net
Imports System.Threading
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Tools

''' <summary>
''' All state is held in Shared fields so the Shared event handlers and the Shared task-pane and
''' ribbon helpers can reach it without an instance; Startup copies the instance's Application and
''' CustomTaskPanes into them.
''' </summary>
<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObject(0),
 Global.System.Security.Permissions.PermissionSet(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.Outlook.OutlookAddInBase

    ' Note: Outlook no longer raises this event. If you have code that 
    '    must run when Outlook shuts down, see http://go.microsoft.com/fwlink/?LinkId=506785

    Private Shared m_oApplication As Outlook.Application
    ''' <summary>
    ''' These are Shared WithEvents fields, so the Handles clauses on m_oExplorers_NewExplorer and
    ''' m_oInspectors_NewInspector attach only once Startup assigns the collections; no new window
    ''' is tracked before then.
    ''' </summary>
    Private Shared WithEvents m_oExplorers As Explorers
    Private Shared WithEvents m_oInspectors As Inspectors

    ''' <summary>
    ''' Set by CreateRibbonExtensibilityObject; the theme, email-UI and ribbon-configure helpers all
    ''' call through it, so they would throw a NullReferenceException if it were still Nothing.
    ''' </summary>
    Private Shared m_oRibbon As RenmeNiaRibbon

    Private Shared _logger As ILogger

    ''' <summary>
    ''' Startup creates and starts this worker; RunWorkerAsync returns immediately, so Startup
    ''' carries on without waiting for it.
    ''' </summary>
    Private Shared WithEvents m_bwStartup As ComponentModel.BackgroundWorker = Nothing
    ''' <summary>
    ''' Set True only at the end of a fully successful Startup; the new-window handlers and most of
    ''' Shutdown do nothing while it is False.
    ''' </summary>
    Private Shared m_bAddinActive As Boolean = False
    ''' <summary>
    ''' Shared copy of the instance CustomTaskPanes collection, assigned in Startup, so the Shared
    ''' task-pane methods can add, search and remove panes.
    ''' </summary>
    Private Shared m_oCTPs As CustomTaskPaneCollection = Nothing

    Friend WithEvents CustomTaskPanes As Global.Microsoft.Office.Tools.CustomTaskPaneCollection
    Friend WithEvents Application As Global.Microsoft.Office.Interop.Outlook.Application

    Public Shared ReadOnly Property ApplicationVersion As String
        Get
            ' Takes the first two characters of the host version string, which is the major
            ' version when that has two digits; a one-digit major would return the digit plus the
            ' following dot.
            Return Left(m_oApplication.Version, 2)
        End Get
    End Property

    Public Shared ReadOnly Property AddinActive As Boolean
        Get
            Return m_bAddinActive
        End Get
    End Property

    Public Shared ReadOnly Property LEAPCustomTaskPanes As CustomTaskPaneCollection
        Get
            Return m_oCTPs
        End Get
    End Property

    ''' <summary>
    ''' Stores the ribbon instance handed to the host so the Shared helpers below reconfigure that
    ''' same instance later.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
        m_oRibbon = New RenmeNiaRibbon
        Return m_oRibbon
    End Function

    ''' <summary>
    ''' Order matters here: the assembly resolver is attached before any dependency loads, TLS 1.2
    ''' is forced before network calls, and the service container is bootstrapped before the logger
    ''' and settings services are resolved from it. The Stopwatch times the whole routine and its
    ''' elapsed time is logged after the Try block.
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup

        Dim oExplorer As New Outlook2013Explorer
        Dim sw As New Stopwatch()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf BindingRedirectHelper.LoadDLLFromAutomationDirectory
        Try
            sw.Start()

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            DependencyInjection.Bootstrap()

            _logger = LoggerFactory.Create("ThisAddIn")

            PublicDirectoryPaths.RefreshLeapServicePathReferences()

            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Miscellaneous.UnhandledExceptionHandler

            AddHandler OfficeApplications.Outlook.Emails.OutlookEmail.EnableDisableToolbar, AddressOf UpdateEmailUI
            AddHandler OfficeApplications.Outlook.Appointments.OutlookAppointment.EnableDisableToolbar, AddressOf ConfigureRibbon

            AddHandler SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch

            ' ThemeWatcher calls UpdateTheme with the current dark-mode flag, which reconfigures
            ' the ribbon through m_oRibbon.
            ThemeWatcher.Start(AddressOf UpdateTheme)

            m_oApplication = Me.Application
            ' CustomTaskPanes is already populated here because Initialize ran InitializeControls
            ' before FinishInitialization raised Startup.
            m_oCTPs = Me.CustomTaskPanes

            OfficeApplications.Outlook.Outlook.OutlookApplication = Me.Application
            ' Captures the dispatcher of the thread running Startup so other code can marshal work
            ' back onto it.
            OfficeApplications.Outlook.Outlook.Dispatcher = Windows.Threading.Dispatcher.CurrentDispatcher

            ' Exit Try jumps past the Catch to the timing log and leaves m_bAddinActive False, so
            ' the window handlers and Shutdown cleanup stay inert.
            If AddinAccessable.Initialise(HostApplicationTypes.MicrosoftOutlook) <> LEAPFunctionResult.Success Then
                _logger.Error(My.Resources.InitialiseFailure)
                Exit Try
            End If

            ' The global wrapper lists are created here, before the explorer and inspector
            ' collections are hooked later in this method, so the event handlers always find a
            ' list to add to.
            g_oAppointmentCollection = New List(Of Outlook2013Appointment)
            g_oEmailCollection = New List(Of Outlook2013Email)
            g_oExplorerCollection = New List(Of Outlook2013Explorer)
            g_oTaskCollection = New List(Of Outlook2013Task)

            If OfficeApplications.Outlook.Outlook.Initialise <> LEAPFunctionResult.Success Then
                _logger.Info("Outlook Initialise routine failed")
                ' Exit Sub leaves at once, so unlike the Exit Try branches the elapsed-time debug
                ' line is not written; the add-in likewise stays inactive.
                Exit Sub
            End If

            ' These two custom folders are copied only when present, whereas the four standard
            ' folder collections below are read unconditionally.
            If OfficeApplications.Outlook.Outlook.LEAPSentItems IsNot Nothing Then
                LEAPSentItems.Items = OfficeApplications.Outlook.Outlook.LEAPSentItems.Items
            End If

            If OfficeApplications.Outlook.Outlook.LEAPTaskItems IsNot Nothing Then
                LEAPTaskItems.Items = OfficeApplications.Outlook.Outlook.LEAPTaskItems.Items
            End If

            ' Holding each folder's Items collection in a shared field keeps it referenced for the
            ' add-in's lifetime; Shutdown later releases the inbox, sent-items and tasks
            ' collections.
            Outlook2013DeletedItems.Items = OfficeApplications.Outlook.Outlook.OutlookDeletedItems.Items
            Outlook2013Inbox.Items = OfficeApplications.Outlook.Outlook.OutlookInbox.Items
            Outlook2013SentItems.Items = OfficeApplications.Outlook.Outlook.OutlookSentItems.Items
            Outlook2013Tasks.Items = OfficeApplications.Outlook.Outlook.OutlookTaskItems.Items

            ' Assigning these WithEvents fields is what attaches the NewExplorer and NewInspector
            ' handlers.
            m_oExplorers = m_oApplication.Explorers
            m_oInspectors = m_oApplication.Inspectors

            ' The explorer already open at startup raises no NewExplorer event, so it is wrapped
            ' and added by hand; later explorers arrive through m_oExplorers_NewExplorer.
            oExplorer.Explorer = m_oApplication.ActiveExplorer

            g_oExplorerCollection.Add(oExplorer)

            m_bwStartup = New System.ComponentModel.BackgroundWorker
            m_bwStartup.RunWorkerAsync()

            ' Runs after the settings service is available; InitializeIdleDetection returns early
            ' if the manager was already initialised, so a repeated call has no effect.
            InitializeIdleDetection()

            If AddinAccessable.CompleteStartup <> LEAPFunctionResult.Success Then
                _logger.Error(My.Resources.InitialiseFailure)
                Exit Try
            End If

            ' The auth token is fetched on a separate thread so Startup does not block waiting for
            ' it.
            Dim oThread As New Thread(Sub() LeapAuth.GetAuthToken())
            oThread.Start()

            ' Reached only when both initialisation checks and CompleteStartup succeeded and
            ' nothing threw.
            m_bAddinActive = True

            ' Runs after activation, and its own Try means a category failure is only logged and
            ' never undoes activation.
            CheckLeapCategory()

        Catch global_exception As System.Exception
            ' Any exception leaves m_bAddinActive False, is logged and shown to the user, and
            ' execution then continues to the timing log.
            _logger.Error(global_exception)
            ErrorHandlerUtils.ShowUnexpectedError(global_exception, "LEAP", "")
        End Try

        oExplorer = Nothing
        sw.Stop()
        _logger.Debug($"Outlook - ThisAddIn_Startup: {sw.Elapsed}")
    End Sub

    ''' <summary>
    ''' Adds the add-in's category in blue with Ctrl+F11 as its shortcut when the session lacks it;
    ''' any error is logged and swallowed.
    ''' </summary>
    Private Sub CheckLeapCategory()
        Try
            Dim categories = Application.Session.Categories
            If Not CategoryExists("LEAP") Then
                categories.Add("LEAP", OlCategoryColor.olCategoryColorBlue, OlCategoryShortcutKey.olCategoryShortcutKeyCtrlF11)
            End If
        Catch ex As System.Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Whether Item returns Nothing or throws for an unknown name, the result is False, so a
    ''' missing category counts as absent in both cases.
    ''' </summary>
    Private Function CategoryExists(categoryName As String) As Boolean
        Try
            If Application.Session.Categories.Item(categoryName) IsNot Nothing Then
                Return True
            End If

            Return False

        Catch ex As System.Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The manager is initialised once; later calls see HasBeenInitialized and return. The
    ''' threshold comes from the general settings in minutes, e.g. 5 minutes gives 5 × 60 × 1000 =
    ''' 300000 ms, and the check interval is fixed at 5000 ms.
    ''' </summary>
    Public Sub InitializeIdleDetection()

        If IdleDetectionServiceManager.Instance.HasBeenInitialized Then
            Return
        End If

        Dim idleTimeInMs As Double = CDbl(GetGeneralSettings.AutoTimeIdleTimeInMinutes * 60 * 1000)

        Dim idleCheckIntervalMs = CDbl(5000)
        _logger.Debug("[AUTOTIME] [Idle Detect] Initialize IdleDetectionServiceManager")

        IdleDetectionServiceManager.Instance.Initialize(New System.Action(AddressOf OnIdleTime), New System.Action(AddressOf OnActivityResumption), idleTimeInMs, idleCheckIntervalMs)

    End Sub

    ''' <summary>
    ''' Resolves the settings service from the service locator on every call, so it relies on
    ''' DependencyInjection.Bootstrap having run first.
    ''' </summary>
    Public Function GetGeneralSettings() As AutomationGeneralSettings
        Dim oSettingsService As IAutomationSettingsService = ServiceLocator.Resolve(Of IAutomationSettingsService)()
        Return oSettingsService.GetGeneralSettings()
    End Function

    ''' <summary>
    ''' Called by the idle detection manager when the threshold is passed; it pauses whichever
    ''' tracked document the manager currently holds, and does nothing when it holds none.
    ''' </summary>
    Private Sub OnIdleTime()
        _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] OnIdleTime")
        Dim oDocument = IdleDetectionServiceManager.Instance.Document


        If oDocument Is Nothing Then
            Return
        End If

        ' Select Case matches the exact runtime type, so a subclass of PelvaVik or PelvaVikInfo
        ' falls through both cases and nothing is paused.
        Select Case oDocument.GetType

            Case GetType(PelvaVik)

                Dim oPelvaVik = DirectCast(oDocument, PelvaVik)

                ' TimeEntry is stopped only when it exists and is running, so a repeated idle
                ' callback changes nothing.
                If oPelvaVik.TimeEntry IsNot Nothing AndAlso oPelvaVik.TimeEntry.IsRunning Then
                    oPelvaVik.TimeEntry.Stop()
                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] Time recording STOPPED. Email:{IdleDetectionServiceManager.Instance.ActiveDocumentWindowName}")
                End If

                ' The running active-time period is recorded through AddActiveTimeFragment rather
                ' than by stopping the stopwatch here; OnActivityResumption restarts the stopwatch
                ' only if it is no longer running.
                If oPelvaVik.ActiveTimeStopwatch IsNot Nothing AndAlso oPelvaVik.ActiveTimeStopwatch.IsRunning Then
                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] ActiveTime recording Reset. Email:{IdleDetectionServiceManager.Instance.ActiveDocumentWindowName}")
                    oPelvaVik.AddActiveTimeFragment()
                End If

            Case GetType(PelvaVikInfo)
                Dim oPelvaVikInfo = DirectCast(oDocument, PelvaVikInfo)
                oPelvaVikInfo.StopRecordingTimeEntry()
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] Time recording STOPPED. Email:{IdleDetectionServiceManager.Instance.ActiveDocumentWindowName}")

        End Select

    End Sub

    ''' <summary>
    ''' Mirrors OnIdleTime: time recording and the active-time stopwatch are restarted only when
    ''' they exist and are stopped, and the same exact-type matching applies.
    ''' </summary>
    Private Sub OnActivityResumption()
        _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] OnActivityResumption")
        Dim oDocument = IdleDetectionServiceManager.Instance.Document

        If oDocument Is Nothing Then
            Return
        End If

        Select Case oDocument.GetType

            Case GetType(PelvaVik)

                Dim oPelvaVik = DirectCast(oDocument, PelvaVik)

                If oPelvaVik.TimeEntry IsNot Nothing AndAlso Not oPelvaVik.TimeEntry.IsRunning Then
                    oPelvaVik.TimeEntry.Start()
                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] Time recording RESUMED. Email:{IdleDetectionServiceManager.Instance.ActiveDocumentWindowName}")
                End If

                If oPelvaVik.ActiveTimeStopwatch IsNot Nothing AndAlso Not oPelvaVik.ActiveTimeStopwatch.IsRunning Then
                    oPelvaVik.ActiveTimeStopwatch.Start()
                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] ActiveTime recording RESUMED. Email:{IdleDetectionServiceManager.Instance.ActiveDocumentWindowName}")

                End If
            Case GetType(PelvaVikInfo)
                Dim oPelvaVikInfo = DirectCast(oDocument, PelvaVikInfo)
                oPelvaVikInfo.StartRecordingTimeEntry()
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] Time recording RESUMED. Email:{IdleDetectionServiceManager.Instance.ActiveDocumentWindowName}")

        End Select

    End Sub

    ''' <summary>
    ''' Lock pauses the tracked email's timer and sets ManualActivateOnComputerUnlock so unlock can
    ''' restart it; any other session-switch reason is ignored.
    ''' </summary>
    Public Sub SystemEvents_SessionSwitch(sender As Object, e As SessionSwitchEventArgs)

        ' -- If Computer is locked
        If e.Reason = SessionSwitchReason.SessionLock Then

            TimeTracking.IsComputerLocked = True

            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Computer LOCKED")

            ' -- If we have an email open with the timer running on it
            If TimeTracking.ActivePelvaVik IsNot Nothing AndAlso TimeTracking.ActivePelvaVik.TimeEntry.IsRunning Then

                ' -- Stop the timer
                TimeTracking.ActivePelvaVik.TimeEntry.Stop()
                ' Set only when a timer was actually running at lock, so unlock resumes recording
                ' just for an email that was being timed.
                TimeTracking.ManualActivateOnComputerUnlock = True

                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Email Time Recording STOPPED for ""{TimeTracking.ActivePelvaVik.GetEmailNameOrSubject}"": {TimeTracking.ActivePelvaVik.TimeEntry.Elapsed}")

                ' -- Remove from idle detection
                IdleDetectionServiceManager.Instance.ClearActiveEmail()

            End If

            ' -- If Computer is unlocked
        ElseIf e.Reason = SessionSwitchReason.SessionUnlock Then

            TimeTracking.IsComputerLocked = False

            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Computer UNLOCKED")

            ManuallyActivateInspector()

        End If

    End Sub

    ''' <summary>
    ''' One-shot restore after unlock: the flag is cleared before any other check, so a later unlock
    ''' does nothing unless another lock stopped a timer. It waits, activates the remembered
    ''' inspector, and resumes recording and re-registers the email with idle detection only if that
    ''' inspector really became the active one.
    ''' </summary>
    Private Sub ManuallyActivateInspector()

        If Not TimeTracking.ManualActivateOnComputerUnlock Then
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] ManualActivateOnComputerUnlock = false")
            Exit Sub
        End If

        TimeTracking.ManualActivateOnComputerUnlock = False

        If TimeTracking.ActiveInspector Is Nothing Then
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] ActiveInspector is null")
            Exit Sub
        End If

        _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Wait for 600 ms before activating inspector")
        ' Thread.Sleep blocks the calling thread for the full 600 ms before activation is
        ' attempted.
        Thread.Sleep(600)

        _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Activate Inspector")
        TimeTracking.ActiveInspector.Activate()

        ' If activation did not make the remembered inspector the host's active one, the timer
        ' stays stopped and the email stays out of idle detection.
        If IsInspectorActive(TimeTracking.ActiveInspector) AndAlso TimeTracking.ActivePelvaVik IsNot Nothing Then
            TimeTracking.ActivePelvaVik.TimeEntry.Start()
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Email Time Recording STARTED for ""{TimeTracking.ActivePelvaVik.GetEmailNameOrSubject}"": {TimeTracking.ActivePelvaVik.TimeEntry.Elapsed}")

            'Add email to Idle Detection
            IdleDetectionServiceManager.Instance.SetActiveEmail(TimeTracking.ActivePelvaVik, TimeTracking.ActivePelvaVik.GetEmailNameOrSubject(),
                                                                TimeTracking.ActivePelvaVik.DocumentGUID.ToString(), TimeTracking.ActivePelvaVik.IsMatterBased)
        End If

    End Sub

    ''' <summary>
    ''' Compares the two inspector references by identity and returns False when either is Nothing.
    ''' </summary>
    Private Function IsInspectorActive(inspector As Inspector) As Boolean
        Dim oActiveInspector As Outlook.Inspector = OutlookApplication.ActiveInspector()
        If oActiveInspector IsNot Nothing AndAlso inspector IsNot Nothing Then
            Return ReferenceEquals(oActiveInspector, inspector)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The session-switch handler is removed before the active check so it is detached even after a
    ''' failed Startup; the rest of the cleanup runs only after a complete startup, ending with the
    ''' wrapper lists set to Nothing and Dispose.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

        RemoveHandler SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch

        If Not m_bAddinActive Then Exit Sub

        ElriZa.Services.IdleDetectionServiceManager.Instance.ClearActiveEmail()

        AddinAccessable.CleanUp()

        ' FinalReleaseComObject drops the runtime callable wrapper's reference count to zero, so
        ' these objects cannot be used afterwards through the shared fields.
        Marshal.FinalReleaseComObject(m_oExplorers)
        Marshal.FinalReleaseComObject(m_oInspectors)

        Marshal.FinalReleaseComObject(m_oApplication)

        Marshal.FinalReleaseComObject(Outlook2013Inbox.Items)
        Marshal.FinalReleaseComObject(Outlook2013SentItems.Items)
        Marshal.FinalReleaseComObject(Outlook2013Tasks.Items)

        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Miscellaneous.UnhandledExceptionHandler

        RemoveHandler OfficeApplications.Outlook.Emails.OutlookEmail.EnableDisableToolbar, AddressOf UpdateEmailUI
        RemoveHandler OfficeApplications.Outlook.Appointments.OutlookAppointment.EnableDisableToolbar, AddressOf ConfigureRibbon

        OfficeApplications.Outlook.Outlook.TurnTheLightsOff()

        g_oAppointmentCollection = Nothing
        g_oEmailCollection = Nothing
        g_oExplorerCollection = Nothing
        g_oTaskCollection = Nothing

        Me.Dispose()

    End Sub


    Friend Shared ReadOnly Property OutlookApplication As Outlook.Application
        Get
            Return m_oApplication
        End Get
    End Property

    Friend Shared Property Ribbon As RenmeNiaRibbon
        Get
            Return m_oRibbon
        End Get
        Set(value As RenmeNiaRibbon)
            m_oRibbon = value
        End Set
    End Property

    ''' <summary>
    ''' Explorers opened after startup are wrapped and added to the global list; before activation
    ''' they are only logged and ignored.
    ''' </summary>
    Private Shared Sub m_oExplorers_NewExplorer(Explorer As Explorer) Handles m_oExplorers.NewExplorer
        Try

            _logger.Debug($"New Explorer - Addin Active: {m_bAddinActive}")

            If Not m_bAddinActive Then Exit Sub

            g_oExplorerCollection.Add(New Outlook2013Explorer With {.Explorer = Explorer})

        Catch ex As System.Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

    ''' <summary>
    ''' Only mail, appointment and task items are wrapped; any other item type opens without a
    ''' wrapper. Each wrapper joins its global list before the shared NewInspector helper is told
    ''' about the item, and an inactive add-in ignores the event.
    ''' </summary>
    Private Shared Sub m_oInspectors_NewInspector(Inspector As Inspector) Handles m_oInspectors.NewInspector
        Try

            If Not m_bAddinActive Then Exit Sub

            If TypeOf Inspector.CurrentItem Is MailItem Then

                Dim oOutlook2013Email As New Outlook2013Email

                oOutlook2013Email.MailItem = Inspector.CurrentItem
                oOutlook2013Email.Inspector = Inspector

                g_oEmailCollection.Add(oOutlook2013Email)

                OfficeApplications.Outlook.Outlook.NewInspector(oOutlook2013Email.MailItem)

                oOutlook2013Email = Nothing

            ElseIf TypeOf Inspector.CurrentItem Is AppointmentItem Then

                Dim oOutlook2013Appointment As New Outlook2013Appointment

                oOutlook2013Appointment.Appointment = Inspector.CurrentItem
                oOutlook2013Appointment.Inspector = Inspector

                g_oAppointmentCollection.Add(oOutlook2013Appointment)

                OfficeApplications.Outlook.Outlook.NewInspector(oOutlook2013Appointment.Appointment)

                oOutlook2013Appointment = Nothing

            ElseIf TypeOf Inspector.CurrentItem Is TaskItem Then

                Dim oOutlook2013Task As New Outlook2013Task(Inspector, Inspector.CurrentItem)

                g_oTaskCollection.Add(oOutlook2013Task)

                oOutlook2013Task = Nothing

                OfficeApplications.Outlook.Outlook.NewInspector(Inspector.CurrentItem)

            End If

        Catch ex As System.Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

    ''' <summary>
    ''' Routes the host's Quit event into the same cleanup as Shutdown.
    ''' </summary>
    Private Sub Application_Quit() Handles Application.Quit
        ThisAddIn_Shutdown()
    End Sub

    ''' <summary>
    ''' Shows the Insert Field pane for one mail, reusing a pane whose control Tag matches the
    ''' mail's GUID. When none exists, ReturnCustomTaskPane gives Nothing and setting its Width
    ''' throws; that exception is only logged at debug level and signals that a new pane must be
    ''' built. The Finally block sizes and shows whichever pane was found or created, even after the
    ''' early Exit Sub.
    ''' </summary>
    Public Shared Sub ShowInsertField(oMailItem As MailItem)

        Dim oIDGuid As Guid = Nothing

        Dim oCTP As CustomTaskPane = Nothing

        Try

            If IsNothing(oMailItem) Then Exit Sub

            oIDGuid = OfficeApplications.Outlook.Emails.OutlookEmail.GetEmailGuid(oMailItem)

            '*
            '* Does Custom Task Pane Already Exist
            '*
            oCTP = ReturnCustomTaskPane(oIDGuid.ToString)

            Try
                oCTP.Width = My.Settings.CTP_InsertFieldWidth
                oCTP.Visible = True
            Catch ex As System.Exception
                _logger.Debug(ex)
                oCTP = Nothing
            End Try

            If oCTP IsNot Nothing Then Exit Sub

            Dim oInsert As New ucInsert

            oInsert.MatterGUID = OfficeApplications.Outlook.Emails.OutlookEmail.GetEmailMatterGlobalGUID(oMailItem)
            ' The control edits the body through the inspector's Word editor; the mail's GUID is
            ' written into a document variable there and into the control's Tag, which is how
            ' ReturnCustomTaskPane finds this pane again.
            oInsert.WordDocument = oMailItem.GetInspector.WordEditor
            oInsert.AllowDefaultFields = OfficeApplications.Outlook.Emails.OutlookEmail.AllowDefaultFields(oMailItem)

            '* Create Document variable
            oInsert.WordDocument.Variables("LEAP_GUID").Value = oIDGuid.ToString

            oInsert.Tag = oIDGuid.ToString

            oCTP = m_oCTPs.Add(oInsert, PublicInformation.ApplicationName)

            ' When the user hides the pane, InsertField_VisibleChanged saves its width and removes
            ' it, so the next ShowInsertField builds a fresh pane at that width.
            AddHandler oCTP.VisibleChanged, AddressOf InsertField_VisibleChanged

            oInsert = Nothing

        Catch ex As System.Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        Finally
            If Not IsNothing(oCTP) Then
                oCTP.Width = My.Settings.CTP_InsertFieldWidth
                oCTP.Visible = True
                oCTP = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Linear search of the shared pane collection by control Tag, returning the first match. A
    ''' Nothing or empty GUID returns Nothing without searching, and a failure is logged and shown
    ''' before Nothing is returned.
    ''' </summary>
    Friend Shared Function ReturnCustomTaskPane(sDocumentGUID As String) As CustomTaskPane

        Dim oCTP As CustomTaskPane = Nothing

        Try

            If String.IsNullOrEmpty(sDocumentGUID) Then Return oCTP

            For Each i As CustomTaskPane In LEAPCustomTaskPanes

                If i.Control.Tag = sDocumentGUID Then
                    oCTP = i
                    Exit For
                End If

            Next

        Catch ex As System.Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        Return oCTP

    End Function

    ''' <summary>
    ''' Looks up the pane of the active inspector's item, which need not be the pane that raised the
    ''' event, and acts only when that pane is now hidden.
    ''' </summary>
    Private Shared Sub InsertField_VisibleChanged()

        Dim oCTP As CustomTaskPane = Nothing

        Try

            If IsNothing(OutlookApplication.ActiveInspector) Then Exit Sub

            oCTP = ReturnCustomTaskPane(OfficeApplications.Outlook.Emails.OutlookEmail.GetEmailGuid(OutlookApplication.ActiveInspector.CurrentItem).ToString)

            If IsNothing(oCTP) Then Exit Sub

            If oCTP.Visible Then Exit Sub

            CloseCustomTaskPane(oCTP)

        Catch ex As System.Exception
            ' -- Suppress
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the pane's current width to user settings before removing and disposing it, so the
    ''' next pane opens at the width the user last left.
    ''' </summary>
    Private Shared Sub CloseCustomTaskPane(oPane As CustomTaskPane)

        Try

            Dim oSettings As MySettings = My.Settings

            oSettings.CTP_InsertFieldWidth = oPane.Width
            oSettings.Save()

            m_oCTPs.Remove(oPane)

            oPane.Dispose()
            oPane = Nothing

        Catch ex As System.Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub

    ''' <summary>
    ''' The image theme flag is set before the ribbon is reconfigured so the ribbon picks up images
    ''' for the new mode.
    ''' </summary>
    Private Shared Sub UpdateTheme(useDarkMode As Boolean)
        Images.PublicImages.UseDarkMode = useDarkMode
        m_oRibbon.ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' The mail item argument lets the signature fit the EnableDisableToolbar event but is not
    ''' used; the whole ribbon is reconfigured.
    ''' </summary>
    Public Shared Sub UpdateEmailUI(Optional oMailItem As Object = Nothing)
        m_oRibbon.ConfigureRibbon()
    End Sub

    Public Shared Sub ConfigureRibbon()
        m_oRibbon.ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' Unlike the other ribbon helpers, a failure here is logged and swallowed.
    ''' </summary>
    Public Shared Sub ConfigureExplorerRibbon()
        Try
            m_oRibbon.ConfigureExplorerRibbon()
        Catch ex As System.Exception
            _logger.Error(ex)
        End Try
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Outlook.Factory, ByVal serviceProvider As Global.System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        ' Globals.Factory is set here because InitializeControls later uses it to create the
        ' CustomTaskPanes collection.
        Globals.Factory = factory
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' The host Application and the task pane collection are set up here, before
        ' FinishInitialization raises Startup, which reads both.
        Me.Application = Me.GetHostItem(Of Global.Microsoft.Office.Interop.Outlook.Application)(GetType(Global.Microsoft.Office.Interop.Outlook.Application), "Application")
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event handled by ThisAddIn_Startup.
        Me.OnStartup()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub InitializeDataBindings()
        ' BeginInitialization and EndInitialization bracket BindToData with the BeginInit and
        ' EndInit pairs of the add-in and its pane collection.
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeCachedData()
        ' Cached data is filled only when a data host exists and its cache is initialised.
        If Me.DataHost IsNot Nothing AndAlso Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BindToData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub EndInitialization()
        ' Closes the pane collection before the add-in itself, the reverse of the order in
        ' BeginInitialization.
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeControls()
        ' Builds the pane collection from the factory set in the constructor; this must precede
        ' Startup, which copies it into m_oCTPs.
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub OnShutdown()
        ' Disposes the task pane collection before the base shutdown runs.
        Me.CustomTaskPanes.Dispose()
        MyBase.OnShutdown()
    End Sub

End Class
