Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports BrilaTro.My
Imports BrilaTro.My.DirectoryPaths
Imports BrilaTro.My.FilePaths
Imports BrilaTro.OfficeApplications.Excel
Imports BrilaTro.OfficeApplications.Outlook.Appointments
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports BrilaTro.OfficeApplications.Outlook.Tasks
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.[Public]
Imports BrilaTro.Tools
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.RenraRia.PipeCommunications.MessagePayloads
Imports ElriZa.Services.Utils
Imports ElriZa.Templates
Imports Newtonsoft.Json

Public Class LEAPActionHandler

#Region "Variables"
    ''' <summary>
    ''' One watcher per process, shared by every handler. CleanUp disposes it and sets it to
    ''' Nothing.
    ''' </summary>
    Private Shared _FileWatcher As FileSystemWatcher = Nothing
    ''' <summary>
    ''' Shared, so every handler in the process takes the same lock. Watcher events are queued
    ''' on the thread pool, so without it two requests could drive the host application at the
    ''' same time. Only actions that IsBackgroundSafeAction accepts skip it.
    ''' </summary>
    Private Shared ReadOnly ForegroundRequestSync As New Object
    ''' <summary>
    ''' Shared, and reassigned by each constructor.
    ''' </summary>
    Private Shared _logger As ILogger
#End Region

#Region "Properties"

    Private _ActionHandlerType As ActionHandlerType = ActionHandlerType.Unknown
    Private Property ActionHandlerType As ActionHandlerType
        Get
            Return _ActionHandlerType
        End Get
        Set(ByVal value As ActionHandlerType)
            _ActionHandlerType = value
        End Set
    End Property

    Private Shared Property FileWatcher As FileSystemWatcher
        Get
            Return _FileWatcher
        End Get
        Set(ByVal Value As FileSystemWatcher)
            _FileWatcher = Value
        End Set
    End Property

    Private _HostApplicationType As HostApplicationTypes = HostApplicationTypes.UnknownApplication
    Private Property HostApplicationType As HostApplicationTypes
        Get
            Return _HostApplicationType
        End Get
        Set(ByVal value As HostApplicationTypes)
            _HostApplicationType = value
        End Set
    End Property

#End Region

#Region "Method"

#Region "Initialization Function"

#Region "Constructor"

    ''' <summary>
    ''' GenerateHostInformation has to run first because it sets
    ''' AutomationSettings.HostApplication. Requests read it and can arrive on the thread pool
    ''' as soon as InitializeFileSystemWatcher enables events.
    ''' </summary>
    Public Sub New(ByVal oHostApplication As HostApplicationTypes, Optional ByVal oActionHandlerType As ActionHandlerType = ActionHandlerType.NordeDor)

        _logger = LoggerFactory.Create("LEAPActionHandler")
        Me.HostApplicationType = oHostApplication
        Me.ActionHandlerType = oActionHandlerType

        ' The free-standing utility (no host program) keeps the host information it started with; its
        ' handler only hears the desktop program's answers.
        If oHostApplication <> HostApplicationTypes.UnknownApplication Then GenerateHostInformation()
        InitializeFileSystemWatcher()
        InitializePipeCommunication()
        CleanUpOldAutomationLogs()

    End Sub

    ''' <summary>
    ''' Method for cleaning up the AutomationEvents folder
    ''' </summary>
    Private Sub CleanUpOldAutomationLogsHandler()

        ' Keeps the 30 files that sort last by name and deletes the rest from the front of the
        ' sorted list. For example, 35 files means the first 5 in sorted order are deleted.
        ' They are the oldest only if the file names sort in time order. GetFiles throws if
        ' the folder is missing.
        Const maxFilesToKeep As Integer = 30
        Dim automationEventsDirectory As String = FilePaths.AutomationEventsXML.DirectoryName
        Dim arrEvents() As String = IO.Directory.GetFiles(automationEventsDirectory)
        Array.Sort(arrEvents)

        If arrEvents.Length > maxFilesToKeep Then
            Dim amountOfFilesToDelete As Integer = arrEvents.Length - maxFilesToKeep
            For Each file As String In arrEvents
                If amountOfFilesToDelete <= 0 Then
                    Exit For
                Else
                    IO.File.Delete(file)
                    amountOfFilesToDelete -= 1
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Method for cleaning up the AutomationEvents folder
    ''' </summary>
    Private Sub CleanUpOldAutomationLogs()

        ' This Catch covers only creating and starting the worker. An exception inside the
        ' DoWork handler goes to RunWorkerCompleted, which has no handler here.
        Try

            'create background worker to run log clean up
            Dim InitializeEleven_End As New BackgroundWorker
            InitializeEleven_End.WorkerSupportsCancellation = False
            InitializeEleven_End.WorkerReportsProgress = False

            'subscribe to DoWork event
            AddHandler InitializeEleven_End.DoWork, AddressOf CleanUpOldAutomationLogsHandler

            'start the background worker
            InitializeEleven_End.RunWorkerAsync()

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

    End Sub

#End Region

#Region "File System Watcher"

    ''' <summary>
    ''' This method will try and create a new instance of the filesystemwatcher on the request
    ''' directory, if it fails it will attempt again up to 5 times.
    ''' </summary>
    Private Function CreateFileSystemWatcher() As LEAPFunctionResult
        ' The retry covers only the constructor, with a one-second sleep after each failed
        ' attempt. Success means a watcher object exists; it is not yet watching anything.
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            Dim attempt As Integer = 0
            Do
                Try
                    ' Cleared first so that if the constructor throws, the check below sees
                    ' Nothing and not a watcher left from an earlier attempt.
                    FileWatcher = Nothing
                    FileWatcher = New FileSystemWatcher()
                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                End Try

                If Not IsNothing(FileWatcher) Then
                    result = LEAPFunctionResult.Success
                    Exit Do
                Else
                    Thread.Sleep(1000)
                End If
                attempt += 1
            Loop Until attempt > 5
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
        Return result
    End Function

    Private Sub InitializeFileSystemWatcher()

        Try
            If CreateFileSystemWatcher() = LEAPFunctionResult.Failure Then
                Exit Sub
            End If

            ' Set before the handler is attached and events are enabled. A path that does not
            ' exist throws here, and the watcher then never raises events.
            FileWatcher.Path = DirectoryPaths.LEAP2Office_Request.FullName
            _logger.Debug($"FileWatcher is watching path {FileWatcher.Path}")
            ' Only Created is handled. Renaming a file inside this folder raises Renamed, so
            ' the rename in UpdateRequestFilePathProcessId does not queue the same request a
            ' second time.
            AddHandler FileWatcher.Created, AddressOf NewRequest
            FileWatcher.EnableRaisingEvents = True

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Private Sub NewRequest(ByVal oSource As Object, e As FileSystemEventArgs)

        ' The handler returns at once so that the watcher's event thread is not held up by
        ' long Office actions.
        ThreadPool.QueueUserWorkItem(AddressOf ProcessRequestCallback, e.FullPath)

    End Sub

    Private Sub ProcessRequestCallback(ByVal state As Object)
        Dim request As String = TryCast(state, String)
        If Not String.IsNullOrWhiteSpace(request) Then
            ProcessRequest(request)
        End If
    End Sub

    ''' <summary>
    ''' The request file is read here only to choose between the lock and no lock.
    ''' ProcessXMLRequest reads it again. CreateEmailNoFocus and the desktop program's sign-in
    ''' answer (LeapAuthToken, which a request holding the lock may be waiting on) run outside
    ''' ForegroundRequestSync.
    ''' </summary>
    Private Function IsBackgroundSafeAction(ByVal sPath As String) As Boolean
        Dim oXML As XElement = Nothing
        Try
            If Tools.XML.XML.LoadXMLFile(oXML, sPath, False, 10, True) = LEAPFunctionResult.Failure Then
                Return False
            End If
            ' On a sequence, VB's Value returns the first element's value, or Nothing when
            ' there is no Action element. Any load or parse failure returns False, so the
            ' request then runs under the lock.
            Dim automationAction = Toolbox.ReturnEnum(GetType(ElriZaActions), oXML.Elements("Action").Value)
            'Process any automation actions that are safe to run on a background thread
            Return (automationAction = ElriZaActions.CreateEmailNoFocus OrElse automationAction = ElriZaActions.LeapAuthToken)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads the request, acknowledges it, runs the action and writes a "LEAP_Data" response
    ''' whose Result is the outcome. If the file cannot be loaded, no response file is written,
    ''' but the request is still deleted.
    ''' </summary>
    Private Function ProcessXMLRequest(ByVal sPath As String) As LEAPFunctionResult

        Dim bIsAsynchronous As Boolean = False
        Dim result As String = CType(LEAPFunctionResult.Failure, String)
        Dim oXMLData As XElement = Nothing
        Dim oXMLFailureResult As XElement = New XElement("LEAP_Data",
                                                         New XElement("Result", result))

        ' XElement's copy constructor makes a deep copy, so changing the response leaves the
        ' failure template as it was.
        Dim oXMLResults As XElement = New XElement(oXMLFailureResult)

        _logger.Debug($"ProcessRequest: processing file: {sPath}")

        Try
            If Tools.XML.XML.LoadXMLFile(oXMLData, sPath, False, 5, True) = LEAPFunctionResult.Failure Then
                Exit Try
            End If

            ' The received acknowledgement is written on its own thread so it does not wait
            ' for the action, which can take a long time.
            Dim writeReceivedXMLThread As New Thread(AddressOf WriteReceivedXML)
            writeReceivedXMLThread.Start(sPath)


            ' PerformAction returns either a LEAPFunctionResult number as text, for example
            ' "1", or a complete XML document whose root holds a Result element. In the second
            ' case that document replaces the whole response.
            result = PerformAction(oXMLData.ToString())

            'At this stage, we have a result for the action. We need to check the result for backward compatibility to
            'determine if the action has returned a data XML
            'In the original format the LEAPActionHandler would always return an integer, regardless the action type
            'From 13.x version onwards, the actions can also return a data XML
            If IsNumeric(result) Then
                'The action returns an integer, which is the LEAPFunctionResult
                oXMLResults.Elements("Result").Value = CInt(result)
            Else
                'The action has returned a XML response that needs to be parsed and written in the response in a new Document element
                oXMLResults = XElement.Parse(result)
            End If

            'Set the result for the automation action in XML
            result = CInt(oXMLResults.Elements("Result").Value)

            ' Asynchronous is read only when exactly one such element exists. CBool throws on
            ' text it cannot convert, and that skips the response file. Asynchronous requests
            ' never get a response file, only the received file.
            If oXMLData.Elements("Asynchronous").Count = 1 Then
                bIsAsynchronous = CBool(oXMLData.Elements("Asynchronous").Value)
            End If

            If Not bIsAsynchronous Then
                Tools.XML.XML.SaveXML(FilePaths.FrontEndResponse(Path.GetFileNameWithoutExtension(sPath)).ToString, oXMLResults)
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            If Not IsNumeric(result) Then
                result = CType(LEAPFunctionResult.Failure, String)
            End If
        Finally
            ' Runs on every outcome, so a request that failed to load or failed in its action
            ' is not left in the watched folder.
            DeleteRequestFile(sPath)
        End Try

        Return CInt(result)

    End Function

    ''' <summary>
    ''' Retries only on IOException, which covers a locked file: up to 10 times, 500 ms apart,
    ''' so about 5 seconds at most. Any other exception ends the loop through the outer Catch.
    ''' </summary>
    Private Sub DeleteRequestFile(sPath As String)

        Dim deleteAttempts As Integer = 0
        Try
            While IO.File.Exists(sPath) AndAlso deleteAttempts <> 10
                Try
                    IO.File.Delete(sPath)
                Catch ex As IO.IOException
                    _logger.Debug($"File is locked: {sPath} (Trying again to delete - attempt {deleteAttempts})")
                    deleteAttempts += 1
                    Thread.Sleep(500)
                End Try
            End While
        Catch ex1 As Exception
            _logger.Error(ex1, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Success here only means the request was received. The action's real result goes into the
    ''' response file.
    ''' </summary>
    Private Sub WriteReceivedXML(sPath As String)
        Dim oXMLSavefile As XElement = New XElement("LEAP_Data",
                                                     New XElement("Result", LEAPFunctionResult.Success))
        Try
            oXMLSavefile.Save(FilePaths.FrontEndReceived(sPath).FullName)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The only way the loop is broken is that the file no longer exists, normally due to deletion
    ''' or clean up at application startup.
    ''' </summary>
    Private Sub ProcessRequest(ByVal sPath As String)
        Dim result = LEAPFunctionResult.Failure
        Try
            ' ShouldProcessRequest takes sPath ByRef and can rename the request file, so this
            ' variable may now hold the new path. Every later step, including the response
            ' file name, must use it and not the path that came from the watcher.
            If ShouldProcessRequest(sPath) Then
                If IsBackgroundSafeAction(sPath) Then
                    result = ProcessXMLRequest(sPath)
                Else
                    SyncLock ForegroundRequestSync
                        result = ProcessXMLRequest(sPath)
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
        _logger.Debug($"ProcessRequest: {result}")
    End Sub

    Private Function ShouldProcessRequest(ByRef sPath As String)

        ' If this instance is itself listed as a preview-pane instance, every preview-pane
        ' Word process is killed. When the host is one of those Word processes, it is killed
        ' as well.
        If IsAPreviewPaneProcess(AutomationSettings.HostApplication.Process) Then
            _logger.Debug("The current instance is a preview pane instance.")
            KillPreviewPaneWordInstance()
        End If

        If Not File.Exists(sPath) Then
            _logger.Debug("The request file does not exist.")
            Return False
        End If

        ' If the current host application is now a PreviewPane,
        ' ignore the request

        'Check that that file name contains the relevant process Id. If the file doesn't contain 
        'the current process ID check if it was sent from a PreviewPane instance of Word that
        'is no longer running.
        If Path.GetFileNameWithoutExtension(sPath).Split("_"c)(0) <> AutomationSettings.HostApplication.Process.Id.ToString() Then

            _logger.Debug("The file name does not contain the appropriate process id.")

            ' Attempt to extract the process id of the host application from the file name
            Dim fileNameParts() As String = Path.GetFileNameWithoutExtension(sPath).Split("_")
            Dim firstPart As String = fileNameParts?.FirstOrDefault

            Dim processId As Integer
            If Not String.IsNullOrEmpty(firstPart) AndAlso Int32.TryParse(firstPart, processId) Then
                Dim hostProcess As Process = Nothing

                Try
                    ' We now have a guess at what the the host process id is, attempt to
                    ' load the process via the id
                    hostProcess = Process.GetProcessById(processId)
                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                End Try

                If IsAPreviewPaneProcess(hostProcess) Then
                    _logger.Debug("The request is from a preview pane instance.")
                    ' Kill all preview instances of Word
                    KillPreviewPaneWordInstance()
                    ' Cleared so that the check below treats a preview-pane process that was
                    ' just killed the same way as one that had already ended.
                    hostProcess = Nothing
                End If

                ' GetInstancePIDs returns a List(Of String), so this Contains compares the PID
                ' as text. The request is accepted only when the sender was a known
                ' preview-pane instance that is no longer running.
                If hostProcess Is Nothing AndAlso AutomationSettings.HostApplication.GetInstancePIDs(HostApplication.InstanceOrigin.PreviewPane, 0).Contains(processId) Then
                    _logger.Debug("The request is from a preview pane instance that is no longer running.")
                    ' We know that HostApplication maintains a list of preview pane processes, so
                    ' in this case we can be sure that the request came from a known preview process
                    ' but the instance is no longer running. So we update the connection xml file and
                    ' adjust the file path to use the correct process id
                    AutomationSettings.HostApplication.WriteConnectionInfoXML()
                    ' Renamed so that the received and response file names carry this host's
                    ' PID.
                    sPath = UpdateRequestFilePathProcessId(sPath)
                    Return True
                End If
            End If

            ' A request addressed to another live host is left in the folder, not deleted, so
            ' the instance it is addressed to can still pick it up from its own watcher.
            _logger.Debug($"ProcessRequest: we will not process {sPath}, the processId is {AutomationSettings.HostApplication.Process.Id}")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Checks if the current process is a preview pane process
    ''' </summary>
    ''' <param name="process">The host application process</param>
    ''' <returns>True if the process is a preview pane process, otherwise false.</returns>
    Private Function IsAPreviewPaneProcess(process As Process) As Boolean
        If process Is Nothing Then
            Return False
        End If
        ' PIDs are compared in their string form, because the list holds strings.
        Return AutomationSettings.HostApplication.GetInstancePIDs(HostApplication.InstanceOrigin.PreviewPane, 0).Contains(process.Id)
    End Function

    ''' <summary>
    ''' Update any PreviewPane request files that are addressed to a component BrilaTro word
    ''' As the names are based on PID, as both Preview Pane instances need to use the same connection file
    ''' there is a mismatch between the request file name and the component host application process id. 
    ''' </summary>
    ''' <remarks>
    ''' The original logic for identifying the connection of interest was based on the PID
    ''' If we are going to have both PP components using the same connection file, 
    ''' the simplest way to resolve the disconnect is to update the PID as indicated in the request xml
    ''' The alternative would be to move a connection file as not to clash with the current host, but that
    ''' could result in orphaned files. The risk in using the current request PID is that there is a window
    ''' where the PID of a deceased component could be reused by chance, in which case we would send the
    ''' request to the wrong connection file. Given that the window is small, the scenario is unlikely.
    ''' </remarks>
    Private Function UpdateRequestFilePathProcessId(ByVal sPath As String) As String
        ' Extract the request file id from ta.xml
        If sPath IsNot Nothing Then
            Dim fileNameParts() As String = Path.GetFileNameWithoutExtension(sPath).Split("_")
            Dim firstPart As String = fileNameParts?.FirstOrDefault
            If firstPart IsNot Nothing Then
                Dim changeFileName = Path.GetFileName(sPath).Replace(firstPart, My.AutomationSettings.HostApplication.Process.Id)
                ' RenameFile takes a bare file name, not a path. It throws if a file with the
                ' new name already exists.
                My.Computer.FileSystem.RenameFile(sPath, changeFileName)
                Return sPath.Replace(firstPart, My.AutomationSettings.HostApplication.Process.Id)
            End If
        End If
        Return sPath
    End Function

    ''' <summary>
    ''' This method is responsible for creating the Communication pipeline between LEAP and the COM Automation
    ''' </summary>
    Private Sub InitializePipeCommunication()
        Dim communicationFactory As ElriZa.Services.Communication.LeapCommunicationServiceFactory =
                ServiceLocator.Resolve(Of ElriZa.Services.Communication.LeapCommunicationServiceFactory)()

        Dim leapCommunicationService As ElriZa.Services.Contracts.PipeCommunication.ILeapCommunicationService =
            communicationFactory.Resolve(ElriZa.Services.Contracts.Enums.CommunicationServiceType.LEAP)
        leapCommunicationService.Start()

        Dim renraRiaCommunicationService As ElriZa.Services.Contracts.PipeCommunication.ILeapCommunicationService =
            communicationFactory.Resolve(ElriZa.Services.Contracts.Enums.CommunicationServiceType.RenraRia)

        ' The handler is attached before Start so that no message can arrive before the
        ' subscription exists.
        AddHandler renraRiaCommunicationService.MessageReceived, AddressOf MessageReceivedFromDesign
        renraRiaCommunicationService.Start()
    End Sub

    Private Sub MessageReceivedFromLeap(sender As Object, e As String)
        _logger.AddMethodName("MessageReceivedFromLeap").Debug(e)

    End Sub

    ''' <summary>
    ''' Enum.Parse throws on an empty or unknown CountryCode. It also accepts a numeric string.
    ''' The environment comparison ignores case. On a mismatch, a modal message is shown and the
    ''' request is dropped.
    ''' </summary>
    Private Function ShouldProcessRenraRiaRequest(payload As RenraRiaPayload)
        Dim pathService As ILeapPathService = ServiceLocator.Resolve(Of ILeapPathService)()
        'Don't process a request if the country or environment doesn't match the user we initialized the automation with
        Dim automationCountryCode = CType(pathService.CountryCode, ElriZa.Services.Contracts.Enums.CountryCode)
        Dim automationEnv = pathService.Environment

        Dim requestCountryCode = CType([Enum].Parse(GetType(ElriZa.Services.Contracts.Enums.CountryCode), payload.CountryCode), ElriZa.Services.Contracts.Enums.CountryCode)

        If requestCountryCode = automationCountryCode AndAlso
           String.Compare(payload.Environment, automationEnv, StringComparison.InvariantCultureIgnoreCase).Equals(0) Then
            Return True
        End If

        Dim message As String = $"{AutomationSettings.ApplicationName} Document Automation has been initialized for {automationCountryCode} {automationEnv.ToProperCase} and will not process a request from {requestCountryCode} {payload.Environment.ToProperCase}.{Environment.NewLine}Please launch {AutomationSettings.ApplicationName} with the matching login details for the default user or update the default user and try again."

        MsgBox(message, MsgBoxStyle.MsgBoxSetForeground, AutomationSettings.ApplicationName)

        Return False
    End Function


    ''' <summary>
    ''' Changes the element passed in and returns that same element. If there is no Name
    ''' element, PrecedentName is created empty.
    ''' </summary>
    Private Function AddStandardRenraRiaElements(oXMLData As XElement) As XElement

        oXMLData.Add(New XElement("Precedent", True))
        oXMLData.Add(New XElement("PrecedentName", oXMLData.Elements("Name").Value))
        oXMLData.Add(New XElement("RenraRia_Document", True))
        oXMLData.Add(New XElement("UseRenraRiaServices", True))
        oXMLData.Add(New XElement("Update_Warning", True))

        Return oXMLData
    End Function

    ''' <summary>
    ''' Async Sub: the raiser of MessageReceived does not wait for the action, and the method
    ''' returns to it at the first Await. These requests take ForegroundRequestSync only around
    ''' the host action, skip ValidateEnvironment, and write no received or response files.
    ''' </summary>
    Private Async Sub MessageReceivedFromDesign(sender As Object, e As String)

        _logger.AddMethodName("MessageReceivedFromDesign").Debug("Message received")

        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            Dim payload = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RenraRiaPayload)(e)

            If ShouldProcessRenraRiaRequest(payload) Then

                'If there is an Auth Code set it
                Dim tokenService = Microsoft.Extensions.DependencyInjection.ServiceProviderServiceExtensions.GetRequiredService(Of ITokenService)(ServiceLocator.ServiceProvider)
                If Not String.IsNullOrWhiteSpace(payload.TOTPSecret) Then
                    tokenService.UpdateTOTPSecret(payload.TOTPSecret)
                End If
                ' AuthCode and AuthCodeVerifier are used only as a pair; either one on its own
                ' is ignored.
                If Not String.IsNullOrWhiteSpace(payload.AuthCode) AndAlso Not String.IsNullOrWhiteSpace(payload.AuthCodeVerifier) Then
                    tokenService.UpdateCurrentToken(payload.AuthCode, payload.AuthCodeVerifier)
                End If

                'Initialize the ProjectId
                Dim renraRiaService = Microsoft.Extensions.DependencyInjection.ServiceProviderServiceExtensions.GetRequiredService(Of IRenraRiaService)(ServiceLocator.ServiceProvider)
                renraRiaService.Initialize(payload.ProjectId)

                'Set the Matter Context
                Dim matterContextService = Microsoft.Extensions.DependencyInjection.ServiceProviderServiceExtensions.GetRequiredService(Of IMatterContextService)(ServiceLocator.ServiceProvider)
                ' The host action below runs only after the matter context update has
                ' completed.
                Await matterContextService.UpdateMatterContext(payload.MatterId, payload.ProjectId, payload.TestProject)

                ' This warning does not stop the request; processing continues after the box
                ' is dismissed.
                If Not matterContextService.UsingProjectMatterContext Then
                    MsgBox(matterContextService.NonProjectMatterContextWarning, MsgBoxStyle.MsgBoxSetForeground, "LEAP")
                End If

                'Serialize the payload object to XML 
                Dim serializer As New XmlSerializer(GetType(RenraRiaPayload))
                Dim doc = New XDocument(New XDeclaration("1.0", "UTF-8", "no"))

                Using writer = doc.CreateWriter()
                    serializer.Serialize(writer, payload)
                End Using

                ' Mutates doc.Root in place. The Action element is read from the serialized
                ' payload.
                Dim xmlElement = AddStandardRenraRiaElements(doc.Root)

                Dim oAutomationAction As Integer = Toolbox.ReturnEnum(GetType(ElriZaActions), xmlElement.Elements("Action").Value)

                ' Any other host type drops the request. The result of the action is discarded
                ' here.
                SyncLock ForegroundRequestSync
                    Select Case AutomationSettings.HostApplication.Type
                        Case HostApplicationTypes.MicrosoftWord
                            PerformActionWord(oAutomationAction, xmlElement)
                        Case HostApplicationTypes.MicrosoftExcel
                            PerformActionExcel(oAutomationAction, xmlElement)
                        Case HostApplicationTypes.MicrosoftOutlook
                            PerformActionOutlook(oAutomationAction, xmlElement)
                    End Select
                End SyncLock
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        Finally
            _logger.AddMethodName("MessageReceivedFromDesign").Debug(result)
        End Try


    End Sub

    ''' <summary>
    ''' Replaces the process-wide AutomationSettings.HostApplication. Only Word and Excel hosts
    ''' register in the connection file here; a failure to write it returns Failure.
    ''' </summary>
    Private Function GenerateHostInformation() As LEAPFunctionResult

        Dim result = LEAPFunctionResult.Failure
        'Fetch Running process or process from connection xml

        Try
            AutomationSettings.HostApplication = New HostApplication(HostApplicationType, ActionHandlerType)
            _logger.Debug($"GenerateHostInformation() Creating a new HostApplication with HostApplicationType: {HostApplicationType.ToString()}, ActionHandlerType: {ActionHandlerType.ToString()}")
            If HostApplicationType = HostApplicationTypes.MicrosoftWord OrElse HostApplicationType = HostApplicationTypes.MicrosoftExcel Then
                If WriteConnectionXML() = LEAPFunctionResult.Failure Then
                    Exit Try
                End If
            End If

            result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
        _logger.Debug($"GenerateHostInformation: {result}")
        Return result

    End Function

    Public Function WriteConnectionXML() As LEAPFunctionResult

        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            AutomationSettings.HostApplication.WriteConnectionInfoXML()
            result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
        _logger.Debug($"WriteConnectionXML: {result}")
        Return result

    End Function

    ''' <summary>
    ''' The shared watcher is disposed first, which stops new requests for every handler in this
    ''' process. Then only the first connection record whose PID matches this host is removed,
    ''' and other instances' records stay. If the connection file cannot be loaded, nothing is
    ''' removed.
    ''' </summary>
    Public Sub CleanUp()

        Dim oXMLConnection As XElement = Nothing
        Try
            ' Destroy watcher since the host application instance can be converted to Preview
            If Not IsNothing(FileWatcher) Then
                FileWatcher.Dispose()
                FileWatcher = Nothing
            End If
            If AutomationSettings.HostApplication.Type <> HostApplicationTypes.UnknownApplication Then

                If Tools.XML.XML.LoadXMLFile(oXMLConnection, AutomationSettings.HostApplication.ConnectionFileNamePath.FullName, False, 5, True) <> LEAPFunctionResult.Success Then
                    Exit Try
                End If

                'Remove the connection element from the connection XML
                Dim oRecordElement As XElement = (From oRecord In oXMLConnection.Elements()
                                                  Where oRecord.Elements("PID").Value = AutomationSettings.HostApplication.Process.Id.ToString).FirstOrDefault

                If IsNothing(oRecordElement) Then
                    Exit Try
                End If

                oRecordElement.Remove()

                'Save the new connection XML file
                Tools.XML.XML.SaveXML(AutomationSettings.HostApplication.ConnectionFileNamePath.FullName, oXMLConnection)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
        oXMLConnection = Nothing

    End Sub

    ''' <summary>
    ''' Returns resultString when it is non-empty, otherwise the LEAPFunctionResult number as
    ''' text. Only the Else branch and LeapAuthToken set result; the mailing and container
    ''' branches report through resultString.
    ''' </summary>
    Private Function PerformAction(ByVal sXML As String) As String

        Dim oAutomationAction As ElriZaActions = ElriZaActions.Unknown
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim stopWatch As Stopwatch = Nothing
        Dim resultString = String.Empty

        Try
            stopWatch = Stopwatch.StartNew()
            Dim xml As XElement = XElement.Parse(sXML)
            _logger.Debug($"{NameOf(PerformAction)}: {xml.Elements("Action").Value}")
            ' A copy, so that removing the auth values from the log does not strip them from
            ' the XML the action uses. Only direct children are removed.
            Dim logXml = New XElement(xml)
            logXml.Element("LEAPAuthToken")?.Remove()
            logXml.Element("AuthCode")?.Remove()
            logXml.Element("AuthCodeVerifier")?.Remove()
            _logger.AddXml(logXml).Info($"{NameOf(PerformAction)}: {xml.Elements("Action").Value}")
            ' ValidateEnvironment rethrows any exception, which ends up in the Catch below. A
            ' Failure from it skips the action.
            If (ValidateEnvironment() <> LEAPFunctionResult.Success) Then
                Exit Try
            End If
            oAutomationAction = Toolbox.ReturnEnum(GetType(ElriZaActions), xml.Elements("Action").Value)
            If IsNothing(oAutomationAction) Then
                oAutomationAction = ElriZaActions.Unknown
            End If

            _logger.AddMethodName(NameOf(PerformAction)).ForContext("Action", oAutomationAction, False).ForContext("ActionNumber", CInt(oAutomationAction), False).Debug("Translated action to perform")

            Select Case oAutomationAction
                Case ElriZaActions.Unknown
                    _logger.Debug("Automation Action is unknown")
                    Exit Select

                Case ElriZaActions.ApplyContainer
                    ' Apply Container Action is independent of any host application - it is bundled in this application. It manipulates the command bars.
                    resultString = OfficeApplications.Word.Word.ApplyContainer(xml.ToString())
                    Exit Select

                Case ElriZaActions.ProcessMailingsDocument
                    Mailings.Mailings.CreateNewMailingTimer()
                    If HostApplicationType = HostApplicationTypes.MicrosoftWord Then
                        resultString = WordMailings.ProcessWordMailing(xml)  ' Process Word Mailing, generate XML
                    ElseIf HostApplicationType = HostApplicationTypes.MicrosoftExcel Then
                        resultString = ExcelMailings.ProcessExcelMailing(xml)  ' Process Excel Mailing, generate XML
                    End If

                Case ElriZaActions.FinaliseMailingsDocument
                    If HostApplicationType = HostApplicationTypes.MicrosoftWord Then
                        resultString = CStr(WordMailings.CompleteWordMailing(xml))
                    ElseIf HostApplicationType = HostApplicationTypes.MicrosoftExcel Then
                        resultString = CStr(ExcelMailings.CompleteExcelMailing(xml))
                    End If

                Case ElriZaActions.LeapAuthToken
                    Dim tokenService = ServiceLocator.Resolve(Of ITokenService)()
                    tokenService.UpdateCurrentToken(xml.Elements("AuthCode")?.Value,
                                                xml.Elements("AuthCodeVerifier")?.Value)
                    result = LEAPFunctionResult.Success
                Case Else
                    Dim LCPresult = LEAPFunctionResult.Failure
                    If (AutomationSettings.HostApplication.Type = HostApplicationTypes.MicrosoftExcel) Then

                        LCPresult = PerformActionExcel(oAutomationAction, xml)

                    ElseIf (AutomationSettings.HostApplication.Type = HostApplicationTypes.MicrosoftWord) Then

                        LCPresult = PerformActionWord(oAutomationAction, xml)
                    ElseIf (AutomationSettings.HostApplication.Type = HostApplicationTypes.MicrosoftOutlook) Then
                        LCPresult = PerformActionOutlook(oAutomationAction, xml)
                    Else
                        Throw New BrilaTroException("Unknown Host Application")
                    End If
                    result = LCPresult
            End Select
        Catch ex As Exception
            stopWatch.Stop()
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try

        ' Runs after every action, failed ones included, and recreates the connection file if
        ' it is missing at this point.
        If Not AutomationSettings.HostApplication.ConnectionFileNamePath.Exists Then
            AutomationSettings.HostApplication.WriteConnectionInfoXML()
        End If

        StatusForm.StatusFormHide()

        ' Outside Word, MoreInformationRequired is reported to the caller as Success.
        If (AutomationSettings.HostApplication.Type <> HostApplicationTypes.MicrosoftWord AndAlso result = LEAPFunctionResult.MoreInformationRequired) Then
            result = LEAPFunctionResult.Success
        End If

        If (stopWatch.IsRunning) Then
            stopWatch.Stop()
        End If

        If result = LEAPFunctionResult.Success Then
            ' A timing event is sent only for actions that end in Success.
            stopWatch.SendTimeEventToGoogle(oAutomationAction.ToString(), LEAPSource.NordeDor)
        End If

        _logger.AddMethodName(NameOf(PerformAction)).AddResult(CStr(CInt(result))).AddElapsedTime(stopWatch.Elapsed).Debug("Completed action")
        If (Not String.IsNullOrEmpty(resultString)) Then
            Return resultString
        Else
            Return CInt(result)
        End If
    End Function

    ''' <summary>
    ''' Restores the first process found for "Excel" when the lookup does not return -1. Actions
    ''' not listed return Failure. If opening fails in OpenAndUpdateDocument, Exit Try also
    ''' skips the toolbar refresh event.
    ''' </summary>
    Private Shared Function PerformActionExcel(ByVal oAutomationAction As ElriZaActions, ByVal oXML As XElement) As LEAPFunctionResult

        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim intProcessId As Integer

        Try

            intProcessId = Toolbox.GetProcessID("Excel")

            If intProcessId <> -1 Then
                Tools.WindowsAPI.WindowsAPI.ChangeApplicationWindow(intProcessId, Tools.WindowsAPI.WindowsAPI.ShowWindowCommands.SW_SHOWNORMAL)
            End If


            Select Case oAutomationAction
                Case ElriZaActions.OpenDocument
                    result = ExcelCore.OpenExcelDocument(oXML)
                Case ElriZaActions.OpenAndUpdateDocument
                    result = ExcelCore.OpenExcelDocument(oXML)
                    If result <> LEAPFunctionResult.Success Then
                        Exit Try
                    End If
                    result = ExcelCore.UpdateExcelDocument(oXML)
                Case ElriZaActions.UpdateDocument, ElriZaActions.DeletedDocument, ElriZaActions.ViewDocument
                    result = ExcelCore.UpdateExcelDocument(oXML)
                Case ElriZaActions.OpenAttachment
                    result = ExcelCore.OpenAttachment(oXML)
                Case ElriZaActions.DocumentImported
                    result = Excel.WorkbookImported(oXML)
                Case ElriZaActions.MultiplePrintEachRecordInMergeFile
                    result = ExcelCore.UpdateExcelDocument(oXML)
                Case ElriZaActions.PreviewMailingsDocument
                    result = ExcelCore.UpdateExcelDocument(oXML)
            End Select

            'Adds an event to activate Events.
            Excel.RaiseEventRefreshLEAPToolbar()

        Catch ex As Exception
            ' This one COM error code is reported as ExcelIsBusy and logged at debug level,
            ' with no error dialog.
            If TypeOf ex Is COMException AndAlso DirectCast(ex, COMException).ErrorCode = APPLICATION_BUSY Then
                _logger.Debug(ex, Nothing)
                result = LEAPFunctionResult.ExcelIsBusy
            Else
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Used to perform Outlook actions
    ''' </summary>
    Private Shared Function PerformActionOutlook(ByVal oAutomationAction As ElriZaActions, ByVal oXML As XElement) As LEAPFunctionResult
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            Select Case oAutomationAction
                ' These actions leave the window focus where it is. CreateEmailNoFocus can run
                ' on a background thread while another request holds the lock.
                Case ElriZaActions.RefreshTask, ElriZaActions.RefreshAppointment, ElriZaActions.ChangeAppointment, ElriZaActions.CreateEmailNoFocus
                    ' do not set the focus
                Case Else
                    Tools.WindowsAPI.WindowsAPI.ChangeApplicationWindow(AutomationSettings.HostApplication.Process.Id, Tools.WindowsAPI.WindowsAPI.ShowWindowCommands.SW_SHOWNORMAL)
            End Select

            Select Case oAutomationAction
                Case ElriZaActions.OpenEmail
                    OutlookEmail.OpenEmail(oXML)
                    result = LEAPFunctionResult.Success
                Case ElriZaActions.OpenAppointment
                    OutlookAppointment.OpenAppointment(oXML)
                    result = LEAPFunctionResult.Success
                Case ElriZaActions.CreateAppointment
                    OutlookAppointment.CreateAppointment(oXML, False)
                    result = LEAPFunctionResult.Success
                Case ElriZaActions.OpenAndCreateAppointment
                    OutlookAppointment.CreateAndSaveSDAppointment(oXML)
                    result = LEAPFunctionResult.Success
                ' For an Outlook host, ViewDocument creates an email.
                Case ElriZaActions.CreateEmail, ElriZaActions.CreateEmailNoFocus, ElriZaActions.OpenWordEmail, ElriZaActions.ViewDocument
                    result = OutlookEmail.CreateNewEmail(oXML)
                Case ElriZaActions.CreateTask
                    result = OutlookTask.CreateTask(oXML)
                Case ElriZaActions.OpenAndCreateTask
                    result = OutlookTask.CreateAndSaveSDTask(oXML)
                Case ElriZaActions.DeleteAppointment
                    OutlookAppointment.DeleteAppointment(oXML)
                    result = LEAPFunctionResult.Success
                Case ElriZaActions.EditPrecedent
                    result = OutlookEmail.EditPrecedent(oXML)
                Case ElriZaActions.OpenTask
                    result = OutlookTask.OpenTasks(oXML)
                Case ElriZaActions.DeleteTask
                    result = OutlookTask.DeleteTasks(oXML)
                Case ElriZaActions.CompleteTask
                    result = OutlookTask.CompleteTasks(oXML)
                Case ElriZaActions.UnCompleteTask
                    result = OutlookTask.UnCompleteTasks(oXML)
                Case ElriZaActions.RefreshAppointment
                    ' This action is run in a low priority thread and this function will become LEAPFunctionResult.Failure if objs 
                    ' have issues. This is ok, it will just be tried again later.
                    OutlookAppointment.RefreshAppointments(oXML)
                    result = LEAPFunctionResult.Success
                Case ElriZaActions.RefreshTask
                    ' This action is run in a low priority thread and this function will become LEAPFunctionResult.Failure if objs 
                    ' have issues. This is ok, it will just be tried again later.
                    result = OutlookTask.RefreshTasks(oXML)
                Case ElriZaActions.RequestEmail
                    result = OutlookEmail.RequestEmail(oXML)
                Case ElriZaActions.UpdateDocument
                    result = OutlookEmail.UpdatePrecedent(oXML)
                Case ElriZaActions.ChangeAppointment
                    OutlookAppointment.ChangeAppointment(oXML)
                    result = LEAPFunctionResult.Success
                Case ElriZaActions.CreateMeeting
                    OutlookAppointment.CreateMeeting(oXML)
                    result = LEAPFunctionResult.Success
                Case ElriZaActions.OpenAttachment
                    result = OutlookEmail.OpenAttachment(oXML)
            End Select

        Catch ex As Exception
            'Rethrow exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' For the open and view actions, Busy is returned before Word is activated if a Word
    ''' action is already in progress. For OpenAndUpdateDocument, ViewDocument and
    ''' OpenAndOverwriteBody, the open result is passed on to the continue step, which decides
    ''' the final result.
    ''' </summary>
    Private Shared Function PerformActionWord(ByVal oAutomationAction As ElriZaActions, ByVal oXML As XElement) As LEAPFunctionResult
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim isProcessing As Boolean = False
        Try
            'Do not activate word if a word action is in progress
            Select Case oAutomationAction
                Case ElriZaActions.ExpediteOpenDocument,
                     ElriZaActions.ModifyPrecedent,
                     ElriZaActions.OpenAndUpdateDocument,
                     ElriZaActions.OpenDocument,
                     ElriZaActions.PreviewMailingsDocument,
                     ElriZaActions.ViewDocument

                    If WordActions.ActionInProgress(True) <> LEAPFunctionResult.Success Then
                        Return LEAPFunctionResult.Busy
                    End If

            End Select

            'If the Host Application is Word, start Word by activating.
            Word.WordApplication.Activate()

            'Before running the automation action, set the relevant Word.Toolbars to visible
            If oAutomationAction <> ElriZaActions.OpenAttachment Then
                Word.LEAPToolbarBeforeWordAction()
            End If

            'Handle each Word Automation Task, depending on the Task type
            Select Case oAutomationAction
                Case ElriZaActions.OpenDocument, ElriZaActions.ModifyPrecedent, ElriZaActions.ExpediteOpenDocument
                    result = WordUpdateDocument.OpenDocument(oXML)

                Case ElriZaActions.UpdateDocument, ElriZaActions.DeletedDocument, ElriZaActions.MultiplePrintEachRecordInMergeFile, ElriZaActions.PreviewMailingsDocument, ElriZaActions.PasteIntoContainerThenMerge, ElriZaActions.LockForEditing, ElriZaActions.SaveAsThenClose
                    result = WordUpdateDocument.UpdateDocument(oXML, isProcessing)

                Case ElriZaActions.ViewDocument, ElriZaActions.OpenAndUpdateDocument
                    result = WordUpdateDocument.OpenDocument(oXML)
                    result = WordUpdateDocument.ContinueAfterOpenWithUpdate(oXML, result, isProcessing)

                Case ElriZaActions.OpenAndOverwriteBody
                    result = WordUpdateDocument.OpenDocument(oXML)
                    result = WordUpdateDocument.ContinueAfterOpenWithOverwriteBody(oXML, result, isProcessing)

                Case ElriZaActions.DocumentCompare
                    result = WordUpdateDocument.CompareDocuments(oXML)

                Case ElriZaActions.DiscardDocument
                    result = WordUpdateDocument.DiscardDocument(oXML) ' Undo changes when document is cancelled and changes not saved in the container

                Case ElriZaActions.DocumentImported
                    result = WordUpdateDocument.DocumentImported(oXML)

                Case ElriZaActions.DocumentSaved
                    result = WordUpdateDocument.DocumentSaved(oXML)

                Case ElriZaActions.OpenAttachment
                    result = WordUpdateDocument.OpenAttachment(oXML)
            End Select

            'Word Toolbars need to be set to visible after the automation action
            'The macro code to change the count of toolbars will cause word application not be responsive if the document
            'is busy.If its busy , we skip this step now and continue with the user action 
            If Not isProcessing AndAlso result <> LEAPFunctionResult.WordIsBusy Then
                Word.LEAPToolbarAfterWordAction(oXML)
            End If
            ' A document that failed to open or update is offered to the toolbar's recovery, which runs the request again.
            Select Case If(result = LEAPFunctionResult.Failure, oAutomationAction, ElriZaActions.OpenAttachment)
                Case ElriZaActions.OpenDocument, ElriZaActions.OpenAndUpdateDocument, ElriZaActions.ViewDocument, ElriZaActions.UpdateDocument
                    Word.RaiseEventShowToolbarRecovery(oXML, WordActions.WordAutomationAction.Open)
            End Select

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ' The match is on message text, lowered before comparing. Preview-pane Word
            ' instances are killed and Failure is returned. Any other exception is rethrown to
            ' the caller.
            If (ex.Message.ToLower().Contains("cannot activate application")) Then
                KillPreviewPaneWordInstance()
                result = LEAPFunctionResult.Failure
            Else
                Throw
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' The message appears only when the number of Word processes equals the number of listed
    ''' preview-pane PIDs. For example, 2 winword processes and 2 listed PIDs shows the message,
    ''' and then both are killed. MessageBox is modal, so the kills wait until it is dismissed.
    ''' </summary>
    Private Shared Sub KillPreviewPaneWordInstance()
        Try
            ' Obtain an array of winword instances
            Dim currentWordInstances As Process() = Process.GetProcessesByName("winword")

            ' Obtain a list of preview pane hosted Word instance process IDs - these can also be listed in the connXml
            Dim currentPreviewPaneInstancePIDs As List(Of String) = AutomationSettings.HostApplication.GetInstancePIDs(HostApplication.InstanceOrigin.PreviewPane, 0)

            ' If the number of preview pane instances is the same as the number of
            ' Word instances, we can be reasonably sure that Word failed to open the document
            ' because of some unknown issues. Since LP knows how to resotore Word on its own,
            ' we display a popup message to inform the user
            If currentWordInstances.Count = currentPreviewPaneInstancePIDs.Count Then
                MessageBox.Show(String.Format("Microsoft Word has failed to open successfully, {0} has resolved the issue.", PublicInformation.ApplicationName) & Environment.NewLine & Environment.NewLine &
           "Please try to open the document again.", PublicInformation.ApplicationName,
           MessageBoxButtons.OK,
           MessageBoxIcon.Warning)
            End If

            'Kill all winword instances that are preview pane instances
            For Each processInstance As Process In currentWordInstances

                If currentPreviewPaneInstancePIDs.Contains(processInstance.Id) Then
                    _logger.Info($"Killing PreviewPane {processInstance.ProcessName} process {processInstance.Id}")
                    ' Kill throws if the process has already exited. The Catch sits outside
                    ' the loop, so any processes left in the list are then not killed.
                    processInstance.Kill()
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Throws when UserInstance or CDEUser is Nothing. Returns Failure only when the CDE folder
    ''' is missing and refreshing the path references also fails.
    ''' </summary>
    Private Shared Function ValidateEnvironment() As LEAPFunctionResult

        Dim Result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            If IsNothing(DirectoryPaths.UserInstance) Then
                _logger.Debug("User Path Is Nothing")
                Throw New DirectoryNotFoundException("User Path is Invalid")
            End If

            If IsNothing(DirectoryPaths.CDEUser) Then
                Throw New InvalidOperationException("Cloud Data Exchange is Nothing")
            Else
                ' DirectoryInfo caches Exists from when it was created, so Refresh is needed
                ' before the check below sees a folder that was removed or created since.
                DirectoryPaths.CDEUser.Refresh()

                If (Not DirectoryPaths.CDEUser.Exists) Then
                    If (DirectoryPaths.RefreshPathReferences(False) <> LEAPFunctionResult.Success) Then
                        Exit Try
                    End If
                End If
            End If
            Result = LEAPFunctionResult.Success

        Catch ex As Exception
            Throw
        End Try

        Return Result

    End Function

#End Region

#End Region

#End Region

End Class
