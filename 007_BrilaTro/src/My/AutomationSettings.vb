Imports System.ComponentModel
Imports BrilaTro.HtmlAgilityPack
Imports System.Management
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports System.IO
Imports ElriZa.Robin.Settings
Imports System.Dynamic

Imports BrilaTro.Tools
Imports BrilaTro.OfficeApplications
Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.DI

Namespace My

''' <summary>
''' Module representing settings used across BrilaTro.
''' </summary>
Public Module AutomationSettings
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("AutomationSettings")

    ''' <summary>Fired before the settings xml is saved.</summary>
    Public Event BeforeSaveSettings()

    ''' <summary>
    ''' Backing field for ApplicationIcon, filled by ConfigureBranding. The getter runs Initialise
    ''' first when start-up has not completed, so reading the icon can trigger the whole start-up.
    ''' </summary>
    Private m_oApplicationIcon As System.Drawing.Icon = Nothing
    Private m_oDebugQueue As New Queue(Of String)
    ''' <summary>
    ''' Set True only at the end of a successful first Initialise, and cleared by the user-list
    ''' change handler. Brand, ApplicationIcon, Initialise and CleanUp all branch on it.
    ''' </summary>
    Private m_bInitialiseHasBeenRun As Boolean
    ''' <summary>
    ''' Serialises Initialise, so a background re-initialisation started by the file watcher and a
    ''' lazy call from Brand or ApplicationIcon cannot run the start-up body at the same time.
    ''' </summary>
    Private ReadOnly m_oInitialiseLock As New Object
    ''' <summary>
    ''' Last write time of the user list file that was acted on. The change handler skips events
    ''' whose file time equals it, which absorbs the repeated Changed events a single write can
    ''' raise.
    ''' </summary>
    Private m_dUserListModifiedDate As DateTime
    ''' <summary>
    ''' Host passed to the most recent Initialise. It starts as UnknownApplication, so a lazy
    ''' Initialise from Brand or ApplicationIcon before any explicit call runs without creating an
    ''' action handler.
    ''' </summary>
    Private m_oHostApplication As HostApplicationTypes = HostApplicationTypes.UnknownApplication
    ''' <summary>
    ''' Created by Initialise only for a known host. CompleteStartUp, CleanUp and the user-list
    ''' handler each check it for Nothing before use.
    ''' </summary>
    Private m_oActionHandler As LEAPActionHandler = Nothing
    ''' <summary>
    ''' Set by ConfigureBranding. While it stays Nothing after PopulateResourceInfo, Initialise
    ''' falls back to PopulateOnlineAutomationInfo.
    ''' </summary>
    Private m_brand As Branding.IBrand = Nothing

    ''' <summary>
    ''' Raised when the settings file existed but could not be loaded and was replaced with
    ''' defaults. Initialise and GetFormSettings each show the reset message and then clear the
    ''' flag, so the message appears once.
    ''' </summary>
    Public CorruptSettingsDetected As Boolean = False

    ''' <summary>
    ''' Declared WithEvents so m_oFSWUserList_Changed is attached automatically whenever Initialise
    ''' assigns a new watcher.
    ''' </summary>
    Private WithEvents m_oFSWUserList As FileSystemWatcher = Nothing

    Private _IsInsertRapidpayVisible As Boolean = False

    Private _WriteDebugView As Boolean = False
    Private _SendDebugEmails As Boolean = False
    Private _SkipSavingDraftOnTimeAndSend As Boolean = False
    ''' <summary>
    ''' IsFeatureActive compares this with the feature list file's LastWriteTime. While the two
    ''' match, the caller's previous value is returned without reading the file.
    ''' </summary>
    Private _featureListLastWriteTime As DateTime
    Private _graphApiEnabled As Boolean = False
    Private _sharedCalendarEnabled As Boolean = False
    Private _DebugEmailsSentForUser As Boolean = False

    Public ReadOnly Property ApplicationSource As LEAPSource
        Get
            Return LEAPSource.NordeDor
        End Get
    End Property

    Public Property IsInsertRapidpayVisible As Boolean
        Get
            Return _IsInsertRapidpayVisible
        End Get
        Set(value As Boolean)
            _IsInsertRapidpayVisible = value
        End Set
    End Property

    Public Property WriteDebugView As Boolean
        Get
            Return _WriteDebugView
        End Get
        Set(ByVal Value As Boolean)
            _WriteDebugView = Value
        End Set
    End Property

    Public Property SendDebugEmails As Boolean
        Get
            Return _SendDebugEmails
        End Get
        Set(ByVal Value As Boolean)
            _SendDebugEmails = Value
        End Set
    End Property

    Public Property SkipSavingDraftOnTimeAndSend As Boolean
        Get
            Return _SkipSavingDraftOnTimeAndSend
        End Get
        Set(ByVal Value As Boolean)
            _SkipSavingDraftOnTimeAndSend = Value
        End Set
    End Property

    Public ReadOnly Property GraphApiEnabled As Boolean
        Get
            ' The last result is passed in so an unchanged feature list returns it without
            ' reparsing. A missing file or a read failure yields False, and that False also
            ' overwrites the cached value.
            _graphApiEnabled = IsFeatureActive("Superdiary_GraphApi", _graphApiEnabled)
            Return _graphApiEnabled
        End Get
    End Property

    Public ReadOnly Property SharedCalendarEnabled As Boolean
        Get
            ' Same caching pattern as GraphApiEnabled, keyed on the SuperDiary_SharedCalendars
            ' feature id.
            _sharedCalendarEnabled = IsFeatureActive("SuperDiary_SharedCalendars", _sharedCalendarEnabled)
            Return _sharedCalendarEnabled
        End Get
    End Property

    ''' <summary>
    ''' Unlike the two cached feature properties, this one parses the feature list on every read.
    ''' Example: &lt;Feature id="TimeTracking" Active="True"/&gt; gives "true" after ToLower, so
    ''' True; Active="yes" or a missing Active attribute gives False.
    ''' </summary>
    Public ReadOnly Property TimeTrackingEnabled As Boolean
        Get
            Dim isEnabled As Boolean = False
            Try
                Dim automationSettingsFile As FileInfo = FilePaths.FilePaths.FeatureListXML

                ' A missing feature list file means the feature is off, not an error.
                If FilePaths.FilePaths.FeatureListXML Is Nothing OrElse Not FilePaths.FilePaths.FeatureListXML.Exists Then Return isEnabled

                Dim automationSettingsXML As XElement = Nothing
                XML.XML.LoadXMLFile(automationSettingsXML, automationSettingsFile.FullName, False, 5, True)

                ' A Nothing result from LoadXMLFile is treated as an unreadable file and leaves
                ' the flag False.
                If automationSettingsXML IsNot Nothing Then
                    ' CStr of a missing id attribute is Nothing, which VB string comparison treats
                    ' as empty, so a Feature element without an id never matches.
                    Dim timeTrackingFeatureElement As XElement = (From el In automationSettingsXML.Elements("Feature")
                                           Where CStr(el.Attribute("id")) = "TimeTracking").FirstOrDefault

                    If timeTrackingFeatureElement IsNot Nothing AndAlso timeTrackingFeatureElement.Attribute("Active") IsNot Nothing Then
                        isEnabled = timeTrackingFeatureElement.Attribute("Active").Value.ToLower() = "true"
                    End If
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                isEnabled = False
            End Try

            Return isEnabled
        End Get
    End Property

    ''' <summary>
    ''' Shared reader behind GraphApiEnabled and SharedCalendarEnabled. It re-reads the file only
    ''' when its LastWriteTime differs from _featureListLastWriteTime, and otherwise returns
    ''' previousValue unchanged. A missing file, a missing Feature element, a missing Active
    ''' attribute or any exception all give False.
    ''' </summary>
    Private Function IsFeatureActive(featureName As String, previousValue As Boolean) As Boolean
        Try
            Dim automationSettingsFile As FileInfo = FilePaths.FilePaths.FeatureListXML

            If FilePaths.FilePaths.FeatureListXML Is Nothing OrElse Not FilePaths.FilePaths.FeatureListXML.Exists Then
                Return False
            End If

            If automationSettingsFile.LastWriteTime <> _featureListLastWriteTime Then
                Dim automationSettingsXML As XElement = Nothing
                XML.XML.LoadXMLFile(automationSettingsXML, automationSettingsFile.FullName, False, 5, True)

                If automationSettingsXML IsNot Nothing Then
                    Dim featureElement As XElement = (From el In automationSettingsXML.Elements("Feature")
                                           Where CStr(el.Attribute("id")) = featureName).FirstOrDefault

                    If featureElement IsNot Nothing AndAlso featureElement.Attribute("Active") IsNot Nothing Then
                        ' The match ignores case: Active="TRUE" and Active="true" both enable the
                        ' feature, and any other text disables it.
                        Return featureElement.Attribute("Active").Value.ToLower() = "true"
                    End If
                End If

                Return False
            Else
                Return previousValue
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            Return False
        End Try
    End Function

    Public Property DebugEmailsSentForUser As Boolean
        Get
            Return _DebugEmailsSentForUser
        End Get
        Set(ByVal Value As Boolean)
            _DebugEmailsSentForUser = Value
        End Set
    End Property
    ''' <summary>
    ''' Needs both the firm feature switch and the per-staff setting. The feature list must hold
    ''' Feature id="AutoTime" with Active="true", and the staff XML for Staff.StaffGUID must have an
    ''' AutoTime element whose text is "true". Example: with the feature active but no AutoTime
    ''' element in the staff file, the code falls through and returns False.
    ''' </summary>
    Public ReadOnly Property AutoTimeEnabled As Boolean
        Get
            Dim isEnabled As Boolean = False
            Try
                Dim staffAutomationSettingsFile As FileInfo = FilePaths.FilePaths.StaffXML(Staff.Staff.StaffGUID)
                Dim automationSettingsFile As FileInfo = FilePaths.FilePaths.FeatureListXML

                ' Or evaluates both sides, but each side short-circuits internally, so a Nothing
                ' FileInfo is never dereferenced. Exit Property returns the property's default,
                ' False.
                If (FilePaths.FilePaths.FeatureListXML Is Nothing OrElse Not FilePaths.FilePaths.FeatureListXML.Exists) Or
                    (staffAutomationSettingsFile Is Nothing OrElse Not staffAutomationSettingsFile.Exists) Then Exit Property

                Dim _staffSettingsXML As XElement = Nothing
                Dim automationSettingsXML As XElement = Nothing

                XML.XML.LoadXMLFile(_staffSettingsXML, staffAutomationSettingsFile.FullName, False, 5, True)
                XML.XML.LoadXMLFile(automationSettingsXML, automationSettingsFile.FullName, False, 5, True)

                If (automationSettingsXML IsNot Nothing AndAlso _staffSettingsXML IsNot Nothing) Then
                    Dim autoTimeFeatureEnabled = False
                    Dim autoTimeFeatureElement As XElement = (From el In automationSettingsXML.Elements("Feature")
                                           Where CStr(el.Attribute("id")) = "AutoTime").FirstOrDefault

                    If autoTimeFeatureElement IsNot Nothing AndAlso autoTimeFeatureElement.Attribute("Active") IsNot Nothing Then
                        autoTimeFeatureEnabled = autoTimeFeatureElement.Attribute("Active").Value.ToLower() = "true"
                    Else
                        ' A missing AutoTime feature or a missing Active attribute leaves the
                        ' implicit return value unset, so the property returns False.
                        Exit Property
                    End If

                    If autoTimeFeatureEnabled = True Then
                        ' Only the first AutoTime child of the staff root is consulted.
                        Dim autoTimeSettingElement As XElement = (From el In _staffSettingsXML.Elements("AutoTime")).FirstOrDefault

                        If autoTimeSettingElement IsNot Nothing Then
                            isEnabled = autoTimeSettingElement.Value.ToLower() = "true"
                            Return isEnabled
                        End If
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                Return False
            End Try

            Return isEnabled
        End Get
    End Property

    Private _ApplicationResources As Object

    Public Property ApplicationResources() As Object
        Get
            Return _ApplicationResources
        End Get
        Set(ByVal value As Object)
            _ApplicationResources = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as the resource value and is replaced by the brand name once ConfigureBranding
    ''' succeeds. Error dialogs use it as their caption, so dialogs shown before branding show the
    ''' resource name.
    ''' </summary>
    Private _ApplicationName As String = My.Resources.ApplicationName
    Public Property ApplicationName As String
        Get
            Return _ApplicationName
        End Get
        Set(ByVal value As String)
            _ApplicationName = value
        End Set
    End Property
    ''' <summary>
    ''' Runs Initialise with the last known host when start-up has not completed. It can still
    ''' return Nothing if branding failed, and callers such as GetAutomationInfo dereference the
    ''' result.
    ''' </summary>
    Public ReadOnly Property Brand As Branding.IBrand
        Get
            If Not m_bInitialiseHasBeenRun Then
                _logger.Debug("GetBrand() initialiase has not been run. Running Initialise.")
                Initialise(m_oHostApplication)
            End If

            If m_brand IsNot Nothing Then
                _logger.Debug($"Brand is configured for {m_brand.Name}.")
            Else
                _logger.Debug("Failed to configure Brand.")
            End If

            Return m_brand
        End Get
    End Property

    ''' <summary>
    ''' Zero means no custom timeout. ReadWaitForMailings replaces it only with a non-zero integer,
    ''' and SaveSetttingsXML writes it back only when it is non-zero.
    ''' </summary>
    Private _WaitForMailings As Integer = 0

    Public Property WaitForMailings As Integer
        Get
            Return _WaitForMailings
        End Get
        Set(value As Integer)
            _WaitForMailings = value
        End Set
    End Property

    Public Property ApplicationIcon As System.Drawing.Icon
        Get
            If Not m_bInitialiseHasBeenRun Then
                Initialise(m_oHostApplication)
            End If

            Return m_oApplicationIcon
        End Get
        Set(ByVal Value As System.Drawing.Icon)
            m_oApplicationIcon = Value
        End Set
    End Property

    ''' <summary>
    ''' Walks the process names in the BringToFront resource and returns True at the first one for
    ''' which Toolbox.GetProcessID returns anything other than -1. When none is found and the flag
    ''' is set, the user is warned. Example: sRequestType "print" gives "...your print request."; an
    ''' empty value gives "...your request.".
    ''' </summary>
    Public ReadOnly Property ApplicationRunning(Optional bShowApplicationWontRespondMessage As Boolean = False, Optional sRequestType As String = "") As Boolean
        Get
            Dim bRunning As Boolean = False

            Try
                For Each oApp In XElement.Parse(My.Resources.BringToFront).Elements
                    If Toolbox.GetProcessID(oApp.Elements(XName.Get("ProcessName")).Value) <> -1 Then
                        bRunning = True
                        Return bRunning
                    End If
                Next

                If bShowApplicationWontRespondMessage Then
                    MsgBox(String.Format("{0} is not running and will not respond to your {1}request. {2}{3}Please start {4} and try again.",
                                         ApplicationName,
                                         If(String.IsNullOrWhiteSpace(sRequestType), "", String.Format("{0} ", sRequestType)),
                                         vbNewLine, vbNewLine,
                                         ApplicationName),
                           MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, ApplicationName)
                End If

            Catch ex As Exception
                ' Errors, including a malformed resource, are only logged, and the property then
                ' reports not running.
                _logger.Error(ex, Nothing)
            End Try

            Return bRunning

        End Get
    End Property

    Private _ApplicationVersion As String
    Public Property ApplicationVersion() As String
        Get
            Return _ApplicationVersion
        End Get
        Set(ByVal value As String)
            _ApplicationVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Reads Preferences/ContentDevelopment/Enabled from the cloud preferences file on every call.
    ''' The VB XML Value extension returns the text of the first matching element. The guard chain
    ''' returns False when any level is absent, and a missing file also leaves False.
    ''' </summary>
    Public ReadOnly Property ContentDevelopmentEnabled As Boolean
        Get
            Dim bValue As Boolean = False
            Dim _cloudPrefsXML As XElement = Nothing

            Try

                If Not FilePaths.FilePaths.CloudPrefsXML Is Nothing AndAlso FilePaths.FilePaths.CloudPrefsXML.Exists Then
                    XML.XML.LoadXMLFile(_cloudPrefsXML, FilePaths.FilePaths.CloudPrefsXML.FullName, False, 5, True)

                    If _cloudPrefsXML IsNot Nothing AndAlso _cloudPrefsXML.Elements(XName.Get("Preferences")).Any AndAlso _cloudPrefsXML.Elements(XName.Get("Preferences")).Elements(XName.Get("ContentDevelopment")).Any AndAlso _cloudPrefsXML.Elements(XName.Get("Preferences")).Elements(XName.Get("ContentDevelopment")).Elements(XName.Get("Enabled")).Any Then
                        If IsNothing(_cloudPrefsXML.Elements(XName.Get("Preferences")).Elements(XName.Get("ContentDevelopment")).Elements(XName.Get("Enabled"))) Then Exit Property
                        bValue = _cloudPrefsXML.Elements(XName.Get("Preferences")).Elements(XName.Get("ContentDevelopment")).Elements(XName.Get("Enabled")).Value.ToBoolean
                    Else
                        Return False
                    End If

                End If

            Catch ex As Exception
                ' Unlike the feature flags, a failure here also shows an error dialog.
                _logger.Error(ex, Nothing)
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
            End Try

            Return bValue

        End Get
    End Property

    Private _CurrencyCode As String = String.Empty

    ''' <summary>
    ''' Cached in _CurrencyCode: once it is non-empty, later calls return it without touching the
    ''' file. If Preferences has no Currency element, the cache becomes "default". If Currency
    ''' exists without a Code child, the Value extension yields Nothing, so the next read tries the
    ''' file again.
    ''' </summary>
    Public ReadOnly Property CurrencyCode As String
        Get
            Dim _cloudPrefsXML As XElement = Nothing

            Try

                If String.IsNullOrEmpty(_CurrencyCode) Then

                    If Not FilePaths.FilePaths.CloudPrefsXML Is Nothing AndAlso FilePaths.FilePaths.CloudPrefsXML.Exists Then
                        XML.XML.LoadXMLFile(_cloudPrefsXML, FilePaths.FilePaths.CloudPrefsXML.FullName, False, 5, True)

                        If _cloudPrefsXML IsNot Nothing Then
                            Dim element = _cloudPrefsXML.Elements(XName.Get("Preferences"))?.Elements(XName.Get("Currency")).FirstOrDefault

                            If (element IsNot Nothing) Then _CurrencyCode = element.Elements(XName.Get("Code")).Value Else _CurrencyCode = "default"
                        End If
                    End If
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
            End Try

            Return _CurrencyCode
        End Get
    End Property

    ''' <summary>
    ''' Builds a query string from the arguments. Each Nothing argument becomes "" and each value is
    ''' escaped with Uri.EscapeDataString; for example, clientName "Smith &amp; Co" becomes
    ''' "Smith%20%26%20Co". The region is the resolved country code enum, interpolated as its member
    ''' name.
    ''' </summary>
    Public ReadOnly Property ContentFeedbackUrl(ByVal firmName As String, ByVal precedentName As String, ByVal precedentCode As String, ByVal clientName As String, ByVal email As String, ByVal itemName As String) As String
        Get
            Dim feedbackUrl As String = "https://pub.email.example/matter-form-feedback"

            ' ServiceLocator must already have an ILeapPathService registered, and it is resolved
            ' again on every read.
            Dim region As ElriZa.Services.Contracts.Enums.CountryCode = CType(ServiceLocator.Resolve(Of ElriZa.Services.Contracts.ILeapPathService)().CountryCode, ElriZa.Services.Contracts.Enums.CountryCode)
            Dim url As String = $"{feedbackUrl}?firmName={Uri.EscapeDataString(If(firmName, ""))}&name={Uri.EscapeDataString(If(clientName, ""))}&email={Uri.EscapeDataString(If(email, ""))}&existingContent=true&itemName={Uri.EscapeDataString(If(itemName, ""))}&precedentCode={Uri.EscapeDataString(If(precedentCode, ""))}&region={region}"

            Return url

        End Get
    End Property

    ''' <summary>
    ''' ReadGeneralSettings forces this to True at the end of every run, whatever the file says.
    ''' </summary>
    Private _JSCalculationEngineEnabled As Boolean

    Public Property JSCalculationEngineEnabled As Boolean
        Get
            Return _JSCalculationEngineEnabled
        End Get
        Set(ByVal value As Boolean)
            _JSCalculationEngineEnabled = value
        End Set
    End Property

    Public ReadOnly Property DebugQueue() As Queue(Of String)
        Get
            Return m_oDebugQueue
        End Get
    End Property

    Private _DebugQueueHistoryLimit As Integer = 100

    Public Property DebugQueueHistoryLimit() As Integer
        Get
            Return _DebugQueueHistoryLimit
        End Get
        Set(ByVal value As Integer)
            _DebugQueueHistoryLimit = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Server. ReadGeneralSettings replaces it with the integer under
    ''' General/DocListSource, and SaveSetttingsXML writes it back as an integer.
    ''' </summary>
    Private _DocListSource As ElvoBexDocListSource = ElvoBexDocListSource.Server

    Public Property DocListSource As ElvoBexDocListSource
        Get
            Return _DocListSource
        End Get
        Set(value As ElvoBexDocListSource)
            _DocListSource = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Id attribute of the firm info root as a Guid. The result is Guid.Empty when the
    ''' file fails to load or when the attribute is missing or rejected by IsGUID. Nothing is
    ''' cached, so each read reloads the file.
    ''' </summary>
    Public ReadOnly Property FirmGUID As Guid
        Get
            Dim oFirmInfoXML As XElement = Nothing
            Dim sValue As String
            Dim firmGuidValue As Guid = System.Guid.Empty

            If XML.XML.LoadXMLFile(oFirmInfoXML, FilePaths.FilePaths.FirmInfoXML.FullName, False, 5, True) = LEAPFunctionResult.Success Then

                ' If maps a missing attribute to an empty string before the GUID check.
                sValue = If(oFirmInfoXML.@Id, String.Empty)
                If sValue.IsGUID Then firmGuidValue = New Guid(sValue)

            End If

            Return firmGuidValue
        End Get
    End Property

    Private _HostApplication As HostApplication
    Public Property HostApplication() As HostApplication
        Get
            Return _HostApplication
        End Get
        Set(value As HostApplication)
            _HostApplication = value
        End Set
    End Property

    ''' <summary>
    ''' Text form of the host enum, recorded on every Initialise call, including calls that return
    ''' early because start-up already ran.
    ''' </summary>
    Private _HostApplicationOnInitialise As String
    Public Property HostApplicationOnInitialise() As String
        Get
            Return _HostApplicationOnInitialise
        End Get
        Set(value As String)
            _HostApplicationOnInitialise = value
        End Set
    End Property

    ''' <summary>
    ''' Queries WMI on every read; the architecture is not cached.
    ''' </summary>
    Friend ReadOnly Property OSArchitecture() As OperatingSystemArchitectureTypes
        Get
            Return DetermineOSArchitecture()
        End Get
    End Property

    ''' <summary>
    ''' Example: OS name "Microsoft Windows 10 Pro" on a 64-bit system gives "Windows 10 Pro x64".
    ''' An unrecognised architecture gives "... Unknown".
    ''' </summary>
    Public ReadOnly Property OSFullName() As String
        Get
            Dim oOSFullName As String = ""
            Dim sOSArchitecture As String
            Dim sOperatingSystem As String = My.Computer.Info.OSFullName.Replace("Microsoft ", "")

            sOSArchitecture = DetermineOSArchitecture.ToString
            oOSFullName = sOperatingSystem & " " & sOSArchitecture

            Return oOSFullName
        End Get
    End Property

    ''' <summary>
    ''' Fallback limit; ReadGeneralSettings restores 500 when the stored value is zero or negative.
    ''' </summary>
    Private _MaxSearchRecords As Integer = 500
    Public Property MaxSearchRecords() As Integer
        Get
            Return _MaxSearchRecords
        End Get
        Set(ByVal value As Integer)
            _MaxSearchRecords = value
        End Set
    End Property

    ''' <summary>
    ''' In-memory tree of AutomationSettings.xml, set by ReadSettingsXML. SaveSetttingsXML,
    ''' SetFormSettings, SetDoNotShowAgainToTrue and ReadGeneralSettings all work on this tree, so
    ''' ReadSettingsXML must run before any of them.
    ''' </summary>
    Private Property SettingsXML As XElement

    Private _DoNotShowAgainXML As XElement = Nothing
    ''' <summary>
    ''' Gets or sets the do not show again xml.
    ''' </summary>
    Public Property DoNotShowAgainXML As XElement
        Get
            Return _DoNotShowAgainXML
        End Get
        Set(value As XElement)
            _DoNotShowAgainXML = value
        End Set
    End Property

    Private _Version As System.Version = New System.Version("0.0.0.0")

    Public Property Version As System.Version
        Get
            Return _Version
        End Get
        Set(ByVal value As System.Version)
            _Version = value
        End Set
    End Property

#Region " Methods "

    ''' <summary>
    ''' Reads OSArchitecture from the Win32_OperatingSystem instances. "32-bit" maps to x86 and
    ''' "64-bit" to x64, compared in upper case so casing does not matter. Any other string, or a
    ''' WMI failure, leaves Unknown.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Function DetermineOSArchitecture() As OperatingSystemArchitectureTypes

        Dim mcWMI As New ManagementClass("Win32_OperatingSystem")
        Dim sOSArchitecture As String
        Dim eOSArchitectureType As OperatingSystemArchitectureTypes = OperatingSystemArchitectureTypes.Unknown

        Try
            Using oInstances As ManagementObjectCollection = mcWMI.GetInstances
            For Each oOS As ManagementObject In oInstances
                ' Each ManagementObject is disposed once inspected, and Exit For stops at the
                ' first recognised value.
                Using oOS
                sOSArchitecture = oOS.Properties("OSArchitecture").Value.ToString.ToUpper
                If sOSArchitecture = "32-Bit".ToUpper Then
                    eOSArchitectureType = OperatingSystemArchitectureTypes.x86
                    Exit For
                ElseIf sOSArchitecture = "64-Bit".ToUpper Then
                    eOSArchitectureType = OperatingSystemArchitectureTypes.x64
                    Exit For
                End If
                End Using
            Next
            End Using
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        ' Disposed outside the Try, so the class is released even when enumeration throws.
        mcWMI.Dispose()

        Return eOSArchitectureType
    End Function

    ''' <summary>
    ''' Returns the settings tree and falls back to defaults on a read failure. When
    ''' TryLoadAutomationSettingsXml gives Nothing, the embedded DefaultAutomationSettings resource
    ''' is parsed and saved over the file. Nothing is returned only if that fallback itself throws.
    ''' </summary>
    Public Function GetAutomationSettingsXml() As XElement
        Dim _automationSettingsXml As XElement = Nothing

        Try
            _automationSettingsXml = TryLoadAutomationSettingsXml()

            If IsNothing(_automationSettingsXml)
                ' Only an existing but unreadable file counts as corrupt; a first run with no file
                ' gets defaults silently.
                If FilePaths.FilePaths.AutomationSettingsXML.Exists
                    CorruptSettingsDetected = True
                End If

                _automationSettingsXml = XElement.Parse(My.Resources.DefaultAutomationSettings)
                XML.XML.SaveXML(FilePaths.FilePaths.AutomationSettingsXML.FullName, _automationSettingsXml)
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try

        Return _automationSettingsXml
    End Function

    ''' <summary>
    ''' Tries the load up to five times, sleeping 100, 200, 300, 400 and 500 ms after the successive
    ''' failures. A file locked by another process therefore gets about 1.5 seconds to become
    ''' readable. A missing file returns Nothing at once, with no retries.
    ''' </summary>
    Private Function TryLoadAutomationSettingsXml() As XElement
        Dim _automationSettingsXml As XElement = Nothing

        Try
            If (FilePaths.FilePaths.AutomationSettingsXML.Exists)
                Dim attempts As Integer = 1

                Do While attempts <= 5
                    Try
                        _automationSettingsXml = XElement.Load(FilePaths.FilePaths.AutomationSettingsXML.ToString())
                        Exit Do
                    Catch
                        System.Threading.Thread.Sleep(attempts * 100)
                    End Try

                    attempts += 1
                Loop

                ' Reaching this means all five attempts failed. A CorruptAutomationSettingsXml
                ' event is sent before the caller falls back to defaults.
                If IsNothing(_automationSettingsXml) Then
                    _logger.Debug("AutomationSettings: the file exists but loading of the xml failed.")
                    SendEventUsingSourceToGoogle("CorruptAutomationSettingsXml", LEAPSource.NordeDor)
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return _automationSettingsXml
    End Function

    ''' <summary>
    ''' SettingsXML must be assigned before the Word, Outlook and Excel readers and the
    ''' general-settings thread read from it. General settings are read on a separate thread, so
    ''' properties such as MaxSearchRecords may still hold their defaults when this method returns.
    ''' </summary>
    Friend Sub ReadSettingsXML()

        Dim oGeneralThread As System.Threading.Thread

        Try
            SettingsXML = GetAutomationSettingsXml()
            ReadWaitForMailings(SettingsXML)
            WordSettings.ReadWordSettings(SettingsXML)
            OutlookSettings.ReadOutlookSettings(SettingsXML)
            ExcelSettings.ReadExcelSettings(SettingsXML)

            oGeneralThread = New System.Threading.Thread(AddressOf ReadGeneralSettings)
            oGeneralThread.Start()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try

    End Sub

    ''' <summary>
    ''' Only a non-empty, parseable, non-zero integer changes WaitForMailings; "abc", "0" or a
    ''' missing element keep the current value. Example:
    ''' &lt;WaitForMailingsTimeout&gt;3000&lt;/WaitForMailingsTimeout&gt; under General sets 3000.
    ''' </summary>
    Private Sub ReadWaitForMailings(ByVal automationSettingsXml As XElement)
        Dim sValue As String = String.Empty
        Dim iMilliseconds As Integer = 0

        Try
            If Not automationSettingsXml Is Nothing AndAlso automationSettingsXml.Elements(XName.Get("General")) IsNot Nothing Then
                sValue = automationSettingsXml.Elements(XName.Get("General")).Elements(XName.Get("WaitForMailingsTimeout")).Value
                If Not String.IsNullOrEmpty(sValue) AndAlso Integer.TryParse(sValue, iMilliseconds) AndAlso iMilliseconds <> 0 Then
                    _logger.Debug("WordForMailings set to custom value " & iMilliseconds.ToString)
                    WaitForMailings = iMilliseconds
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the thread started by ReadSettingsXML. All assignments share one Try, so the first
    ''' malformed value stops the rest; for example, a bad MaxSearchRecords leaves WriteDebugView
    ''' and every later setting unread.
    ''' </summary>
    Private Sub ReadGeneralSettings()

        Try
            ' General Settings
            DebugQueueHistoryLimit = CInt(SettingsXML.Elements(XName.Get("General")).Elements(XName.Get("DebugHistoryLimit")).Value)
            DocListSource = CInt(SettingsXML.Elements(XName.Get("General")).Elements(XName.Get("DocListSource")).Value)

            MaxSearchRecords = CInt(SettingsXML.Elements(XName.Get("General")).Elements(XName.Get("MaxSearchRecords")).Value)
            WriteDebugView = SettingsXML.Elements(XName.Get("General")).Elements(XName.Get("WriteDebugView")).Value.ToBoolean
            SendDebugEmails = SettingsXML.Elements(XName.Get("General")).Elements(XName.Get("SendDebugEmails")).Value.ToBoolean
            DebugEmailsSentForUser = SettingsXML.Elements(XName.Get("General")).Elements(XName.Get("DebugEmailsSentForUser")).Value.ToBoolean
            SkipSavingDraftOnTimeAndSend = SettingsXML.Elements(XName.Get("General")).Elements(XName.Get("SkipSavingDraftOnTimeAndSend")).Value.ToBoolean

            If Not String.IsNullOrEmpty(SettingsXML.@Version) Then Version = New System.Version(SettingsXML.@Version)
            ' The DoNotShowAgain element is adopted by reference, so it stays the same node that
            ' lives inside SettingsXML.
            If Not String.IsNullOrEmpty(SettingsXML.Element("DoNotShowAgain")) Then DoNotShowAgainXML = SettingsXML.Element("DoNotShowAgain")

            ' InsertField Settings                                  '
            InsertFieldSettings.ShowHiddenFields = SettingsXML.Elements(XName.Get("InsertField")).Elements(XName.Get("HiddenFieldsVisible")).Value.ToBoolean

            ' Suggested search settings are read from the same tree, on this background thread.
            SuggestedSearchSettings.ReadSuggestedSearchSettings(SettingsXML)

            ' Example: a stored value of 0 or -10 becomes 500. This check runs after the file
            ' values are read, so it corrects whatever was loaded.
            If MaxSearchRecords <= 0 Then MaxSearchRecords = 500

            ' always set JSCalculationEngine to true
            JSCalculationEngineEnabled = True
            ' Both values are forced here regardless of the file, so a stored SendDebugEmails
            ' value has no effect after loading.
            SendDebugEmails = False

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try

    End Sub

    ''' <summary>
    ''' Reads ProductName from the product variant file, keeps the default name when that element is
    ''' empty, and passes the name to ConfigureBranding. It returns Failure only when the file is
    ''' missing or cannot be loaded, and Initialise then stops before the watcher and action handler
    ''' are created. A branding exception still counts as Success here.
    ''' </summary>
    Private Function PopulateResourceInfo() As LEAPFunctionResult

        Dim oFileInfo As System.IO.FileInfo = FilePaths.FilePaths.ProductVariantXML
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oResourceXML As XElement = Nothing
        Dim productName As String = "LEAP"

        _logger.Debug(String.Format("{0} Exists: {1} ({2})", oFileInfo.Name, oFileInfo.Exists, oFileInfo.FullName))

        If oFileInfo.Exists AndAlso XML.XML.LoadXMLFile(oResourceXML, oFileInfo.FullName, False, 5, True) = LEAPFunctionResult.Success  Then

            If Not String.IsNullOrEmpty(oResourceXML.Elements(XName.Get("ProductName")).Value)  Then
                productName = oResourceXML.Elements(XName.Get("ProductName")).Value
            End If

            ConfigureBranding(productName)

            eResult = LEAPFunctionResult.Success
        End If

        oFileInfo = Nothing
        oResourceXML = Nothing
        _logger.Debug(String.Format("PopulateResourceInfo: {0}", eResult))

        Return eResult
    End Function

    ''' <summary>
    ''' The created brand supplies both ApplicationName and ApplicationIcon. If CreateBrand throws,
    ''' m_brand keeps its previous value. If it returns Nothing, reading Name throws and m_brand is
    ''' left Nothing. In both cases the earlier name and icon remain.
    ''' </summary>
    Private Sub ConfigureBranding(productName As String)
        Try
            Dim oBrandFactory = New Branding.BrandFactory()
            m_brand = oBrandFactory.CreateBrand(productName)

            ApplicationName = m_brand.Name
            ApplicationIcon = m_brand.ApplicationIcon

            _logger.Debug($"ProductVariant is set to {productName}. Configuration for Brand {m_brand.Name} complete..")

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' A missing Version path returns quietly. Load errors become BrilaTroException, which
    ''' Initialise's catch turns into Failure after settings were already read.
    ''' </summary>
    Private Sub PopulateVersionInfo()
        Try
            If IsNothing(FilePaths.FilePaths.Version) Then Return

            ' Takes the text of the Number element in the version file. GetProductVersion, by
            ' contrast, reports the executing assembly's version.
            ApplicationVersion = XElement.Load(FilePaths.FilePaths.Version.FullName).Elements(XName.Get("Number")).Value
        Catch ex As Exception
            Throw New BrilaTroException(ex.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public entry point for writing the in-memory settings to disk; handlers of
    ''' BeforeSaveSettings run first.
    ''' </summary>
    Public Sub Save()
        SaveSetttingsXML()
    End Sub

    ''' <summary>
    ''' Rebuilds the General and InsertField sections from the current property values on every
    ''' save, so edits made directly to those sections are replaced. Other sections such as Forms
    ''' and DoNotShowAgain stay in SettingsXML unless a section saver changes them. The Excel,
    ''' Outlook, suggested-search and Word savers then update their parts, the Version attribute is
    ''' stamped and the file is written.
    ''' </summary>
    Private Sub SaveSetttingsXML()

        Dim automationSettingsXml As XElement = Nothing
        Dim generalSectionXML As XElement = Nothing
        Dim insertFieldSectionXml As XElement = Nothing

        Try
            ' Raised before any property is read, so handlers can push UI state into the values
            ' about to be serialised.
            RaiseEvent BeforeSaveSettings()

            ' Removing the old sections first prevents duplicate General or InsertField elements
            ' once the new ones are added.
            SettingsXML.Elements().Where(Function(oRecord As XElement) oRecord.Name = "General").Remove()
            SettingsXML.Elements().Where(Function(oRecord As XElement) oRecord.Name = "InsertField").Remove()

            ' Create the General Settings Xml Fragment.
            generalSectionXML = _
                New XElement(XName.Get("General"), _
                             New XElement(XName.Get("DebugHistoryLimit"), DebugQueueHistoryLimit), _
                             New XElement(XName.Get("DocListSource"), CType(DocListSource, Integer)), _
                             New XElement(XName.Get("MaxSearchRecords"), MaxSearchRecords), _
                             New XElement(XName.Get("WriteDebugView"), WriteDebugView), _
                             New XElement(XName.Get("SendDebugEmails"), SendDebugEmails), _
                             New XElement(XName.Get("DebugEmailsSentForUser"), DebugEmailsSentForUser), _
                             New XElement(XName.Get("SkipSavingDraftOnTimeAndSend"), SkipSavingDraftOnTimeAndSend))

            ' Create a copy of the General Settings Xml Fragment,
            ' essentially a clean copy of the partial Xml for the 
            ' General add-on Settings.
            automationSettingsXml = New XElement(generalSectionXML)

            ' The timeout is added only when it is non-zero, matching ReadWaitForMailings, which
            ' ignores zero.
            If Not IsNothing(WaitForMailings) AndAlso WaitForMailings <> 0 Then
                automationSettingsXml.Add(New XElement(New XElement(XName.Get("WaitForMailingsTimeout"), WaitForMailings)))
            End If

            ' Create the Insert fields Settings XML.
            insertFieldSectionXml = New XElement(XName.Get("InsertField"), New XElement(XName.Get("HiddenFieldsVisible"), InsertFieldSettings.ShowHiddenFields.ToString))


            ' Add the GeneralSection Xml Fragment to the in memory SettingXml.
            SettingsXML.Add(automationSettingsXml)
            ' Add the InsertField section Xml Fragment to the in memory SettingXml.
            SettingsXML.Add(insertFieldSectionXml)

            ' Add the Excel Detail to the in memory SettingXml.
            ExcelSettings.SaveExcelSettings(SettingsXML)
            OutlookSettings.SaveOutlookSettings(SettingsXML)
            SuggestedSearchSettings.SaveSuggestedSearchSettings(SettingsXML)
            WordSettings.SaveWordSettings(SettingsXML)

            ' Update the Version Number.
            SettingsXML.@Version = Version.ToString

            ' Save the in memory SettingsXml structure.
            SettingsXML.Save(FilePaths.FilePaths.AutomationSettingsXML.FullName)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)

        Finally

            automationSettingsXml = Nothing
            generalSectionXML = Nothing
            insertFieldSectionXml = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Replaces the Form element whose Name attribute matches oXML's, then writes the whole file
    ''' through SaveSetttingsXML, so BeforeSaveSettings also fires and General is regenerated.
    ''' SettingsXML must already contain a Forms element; otherwise the Nothing dereference is
    ''' caught and reported.
    ''' </summary>
    Public Sub SetFormSettings(ByVal oXML As XElement)

        Dim oFormXML As XElement
        Dim oResultXML As XElement

        Try

            oFormXML = SettingsXML.Elements(XName.Get("Forms")).FirstOrDefault
            oResultXML = oFormXML.Elements.Where(Function(oRecord As XElement) oRecord.@Name = oXML.@Name).FirstOrDefault

            If Not IsNothing(oResultXML) Then
                oResultXML.Remove()
            End If

            ' If oXML still belongs to another tree, such as the one GetFormSettings loaded, LINQ
            ' to XML adds a copy, so later edits to oXML do not reach SettingsXML.
            oFormXML.Add(oXML)
            SaveSetttingsXML()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Reads the settings file from disk on every call instead of using SettingsXML, so the
    ''' returned Form element is detached from the in-memory tree. Changes to it are kept only when
    ''' it is passed to SetFormSettings. Returns Nothing when no Form has the requested Name, or on
    ''' any error.
    ''' </summary>
    Public Function GetFormSettings(ByVal sFormName As String) As XElement

        Dim oReturnXML As XElement = Nothing

        Try

            Dim formSettingsXML = GetAutomationSettingsXml()
            SettingsXML = SettingsXML

            If IsNothing(formSettingsXML) Then
                Throw New BrilaTroException("Unable to read Automation settings")
            End If

            ' If this load just replaced a corrupt file with defaults, the reset message is shown
            ' here and the flag is cleared, so Initialise does not repeat it.
            If CorruptSettingsDetected Then
                MsgBox($"{String.Format(My.Resources.MessageAutomationSettingsReset, ApplicationName, Environment.NewLine)}", MsgBoxStyle.Exclamation, ApplicationName)
                CorruptSettingsDetected = False
            End If

            oReturnXML = formSettingsXML.Elements(XName.Get("Forms")).Elements.Where(Function(oRecord As XElement) oRecord.@Name = sFormName).FirstOrDefault

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)

        Finally

        End Try

        Return oReturnXML
    End Function

    ''' <summary>
    ''' Returns the action handler's WriteConnectionXML result. The result is Failure when no
    ''' handler exists, as with an UnknownApplication host or before Initialise has run.
    ''' </summary>
    Public Function CompleteStartUp() As LEAPFunctionResult

        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try

            If Not IsNothing(m_oActionHandler) Then
                eResult = m_oActionHandler.WriteConnectionXML()
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try

        Return eResult

    End Function

    ''' <summary>
    ''' The full start-up runs under m_oInitialiseLock: path refresh, settings, analytics config,
    ''' version and branding, then the watcher, action handler and background jobs, and finally
    ''' m_bInitialiseHasBeenRun is set. Later calls only ensure an action handler exists for a known
    ''' host and return Success. A failed path refresh or product variant read returns Failure with
    ''' the flag still False, so the next lazy caller retries.
    ''' </summary>
    Public Function Initialise(ByVal oHostApplication As HostApplicationTypes) As LEAPFunctionResult
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oAutomationExtrasThread As System.Threading.Thread

        ' Set on every call, outside the lock, from the assembly version.
        ElriZa.Services.Utils.ApiRequestHelper.ProductVersion = GetProductVersion()

        SyncLock m_oInitialiseLock
        Try

            m_oHostApplication = oHostApplication
            HostApplicationOnInitialise = m_oHostApplication.ToString
            _logger.Debug(String.Format("Initialise:- called with Host Application = {0}", m_oHostApplication.ToString))

            ' Exit Function inside the SyncLock still releases the lock, but it skips the final
            ' result log.
            If m_bInitialiseHasBeenRun Then

                _logger.Debug(String.Format("Initialise: has been run. hostApplication = {0}, actionHandler IsNothing = {1} ",
                                    m_oHostApplication.ToString,
                                    IsNothing(m_oActionHandler)))

                ' On office application shutdown there is no automation cleanup fired (perhaps an issue with via automation on draft email windows). 
                ' Instantiate a new actionHandler if running in not free standing mode.
                If m_oHostApplication <> HostApplicationTypes.UnknownApplication And IsNothing(m_oActionHandler) Then
                    ' Created only when missing, so an existing handler is never replaced on this
                    ' path.
                    m_oActionHandler = New LEAPActionHandler(m_oHostApplication, ActionHandlerType.NordeDor)
                End If

                eResult = LEAPFunctionResult.Success

                Exit Function
            End If

            Debug.Debug.DetermineDebugMode()

            _logger.Debug("")
            _logger.Debug("".PadRight(100, "~"c))
            _logger.Debug($"RenmeNia Automation Initialise v{My.Application.Info.Version}")
            _logger.Debug("".PadRight(100, "~"c))

            ' A failed path refresh returns Failure before any file is read; every read below
            ' resolves its location through FilePaths or DirectoryPaths.
            If DirectoryPaths.DirectoryPaths.RefreshPathReferences(True) <> LEAPFunctionResult.Success Then Return eResult

            ' ReadSettingsXML may set CorruptSettingsDetected; the message for it is shown at the
            ' end of this method.
            ReadSettingsXML()
            HitBuilder.ReadAnalyticsConfigXML()
            PopulateVersionInfo()

            ' A missing or unreadable product variant file ends start-up here with Failure.
            If PopulateResourceInfo() = LEAPFunctionResult.Failure Then Return eResult

            If FilePaths.FilePaths.UserListXML.Exists Then
                ' Any earlier watcher is disposed before the new one is assigned, so a re-run
                ' after a user list change does not leave two watchers raising Changed.
                If m_oFSWUserList IsNot Nothing Then m_oFSWUserList.Dispose()
                ' Watches the NetClient directory, filtered to FilePaths.Last's file name, and
                ' raises events immediately. It is created only when the user list file exists.
                m_oFSWUserList = New FileSystemWatcher(DirectoryPaths.DirectoryPaths.NetClient.FullName, FilePaths.FilePaths.Last.Name) With {.EnableRaisingEvents = True}
            End If

            If Not m_oHostApplication = HostApplicationTypes.UnknownApplication Then m_oActionHandler = New LEAPActionHandler(m_oHostApplication, ActionHandlerType.NordeDor)

            'Start configuring Brand if not claimed by Variant
            If IsNothing(m_brand) then
                ' Reached only when PopulateResourceInfo produced no brand, so the online variant
                ' file becomes the second source for the product name.
                PopulateOnlineAutomationInfo()
            End If

            ' SetAutomationVersionNumber runs on its own thread, and Initialise does not wait for
            ' it.
            oAutomationExtrasThread = New System.Threading.Thread(AddressOf Fixes.DataFix.SetAutomationVersionNumber)
            oAutomationExtrasThread.Start()

            If m_oHostApplication = HostApplicationTypes.MicrosoftOutlook Then
                ' Outlook hosts also rebuild the task categories file on a background thread.
                Dim outlookThread = New System.Threading.Thread(AddressOf CreateOutlookTaskCategoriesXml)
                outlookThread.Start()
            End If

            ' An exception in any earlier step skips this line, so the next caller runs the full
            ' start-up again.
            m_bInitialiseHasBeenRun = True

            If CorruptSettingsDetected Then
                MsgBox($"{String.Format(My.Resources.MessageAutomationSettingsReset, ApplicationName, Environment.NewLine)}", MsgBoxStyle.Exclamation, ApplicationName)
                CorruptSettingsDetected = False
            End If

            eResult = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try
        End SyncLock

        _logger.Debug($"Automation Initialise: {eResult}")

        Return eResult
    End Function

    Public Function GetAppOptions() As ElriZa.Services.DI.AppMetaOptions
        ' Reading ApplicationIcon here can trigger Initialise when start-up has not completed.
        Return New ElriZa.Services.DI.AppMetaOptions() With {
            .ApplicationName = ApplicationName,
            .ApplicationIcon = ApplicationIcon,
            .ApplicationVersion = GetProductVersion()
        }
    End Function

    ''' <summary>
    ''' Fallback branding source, read from OnlineProductVariant.xml in the AutomationExtras
    ''' directory. A missing file still brands with the default product name. A file that exists but
    ''' fails to load returns before ConfigureBranding, leaving m_brand Nothing.
    ''' </summary>
    Private Sub PopulateOnlineAutomationInfo()
        Dim onlineProductVariantXML As XElement = Nothing
        Dim onlineProductVariantFile As New FileInfo(CombinePath(DirectoryPaths.DirectoryPaths.AutomationExtras.FullName, "OnlineProductVariant.xml"))
        Dim productName As String = "LEAP"

        Try
            _logger.Debug($"PopulateOnlineAutomationInfo() onlineProductVariantFile.Exists = {onlineProductVariantFile.Exists}")

            If onlineProductVariantFile.Exists Then
                If XML.XML.LoadXMLFile(onlineProductVariantXML, onlineProductVariantFile.FullName, False, 5, True) <> LEAPFunctionResult.Success Then Return

                ' Element is checked for Nothing first, so an absent or empty ProductName keeps
                ' the default name.
                If Not onlineProductVariantXML.Element("ProductName") Is Nothing AndAlso Not String.IsNullOrEmpty(onlineProductVariantXML.Elements(XName.Get("ProductName")).Value) Then
                    productName = onlineProductVariantXML.Elements(XName.Get("ProductName")).Value
                End If
            End If

            ConfigureBranding(productName)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Finds all categories and creates/saves the OutlookTaskCategories.xml file.
    ''' </summary>
    Public Sub CreateOutlookTaskCategoriesXml()
        ' Builds a TaskCategories root with one Category element per category in the Outlook
        ' session. Each holds the Name, the CategoryID normalised through Guid, and two colours
        ' converted from OLE values to colour names. The file is written to the CDEUser directory
        ' only when that directory exists, and errors are only logged, with no dialog.
        Try
            Dim mapiNamespace As Object
            Dim outlookTaskCategoriesXML As XElement

            _logger.Debug("Fetching the MAPI namespace, working with the Outlook tasks.")
            mapiNamespace = Outlook.Outlook.OutlookApplication.GetNamespace("MAPI")

            outlookTaskCategoriesXML = New XElement(
                                            New XElement(XName.Get("TaskCategories"), ""))

            _logger.Debug("For each Session.Categories, add new element to OutlookTaskCategories.xml")
            ' Add each category into a new Xelement in our base Element.
            For Each category As Microsoft.Office.Interop.Outlook.Category In mapiNamespace.Session.Categories
                _logger.Debug("Adding item - GUID: " & category.CategoryID.ToString)
                Dim categoryXML As XElement = New XElement(New XElement(XName.Get("Category"), ""))
                With categoryXML
                    .Add(New XElement(XName.Get("Name"), category.Name))
                    ' New Guid parses the category id, and ToString re-emits it in the default
                    ' lowercase hyphenated form, so braces and case are normalised. A non-GUID id
                    ' throws, and the catch ends the whole run.
                    .Add(New XElement(XName.Get("Id"), New Guid(category.CategoryID).ToString))
                    ' ColorTranslator.FromOle turns the OLE colour number into a Color. Its Name
                    ' is a known colour name when one matches, and otherwise its hex ARGB value.
                    .Add(New XElement(XName.Get("FillColour"), System.Drawing.ColorTranslator.FromOle(CInt(category.CategoryBorderColor)).Name))
                    .Add(New XElement(XName.Get("BorderColour"), System.Drawing.ColorTranslator.FromOle(CInt(category.CategoryGradientBottomColor)).Name))
                End With
                outlookTaskCategoriesXML.Add(categoryXML)
            Next

            If Directory.Exists(DirectoryPaths.DirectoryPaths.CDEUser.FullName) Then
                _logger.Debug("Saving new OutlookTaskCategories.xml to the following path: " & DirectoryPaths.DirectoryPaths.CDEUser.FullName)
                XML.XML.SaveXML(DirectoryPaths.DirectoryPaths.CDEUser.FullName & "\OutlookTaskCategories.xml", outlookTaskCategoriesXML)
            Else
                _logger.Debug("OutlookTaskCategories.xml not saved - path not found: " & DirectoryPaths.DirectoryPaths.CDEUser.FullName)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Cleans up only when start-up completed, by cleaning the action handler and hiding the status
    ''' form. The closing banner is logged in every case.
    ''' </summary>
    Public Sub CleanUp()
        Try
            If m_bInitialiseHasBeenRun Then
                If Not IsNothing(m_oActionHandler) Then m_oActionHandler.CleanUp()
                StatusForm.StatusFormHide()
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        _logger.Debug("")
        _logger.Debug("".PadRight(100, "~"c))
        _logger.Debug("RenmeNia Automation Cleanup Complete")
        _logger.Debug("".PadRight(100, "~"c))
        _logger.Debug("")
    End Sub

    ''' <summary>
    ''' Re-runs start-up when the watched file changes. It returns early when the user list write
    ''' time equals the last handled one, or when the user XML reports this process's own
    ''' InstanceGUID, so changes made by this instance do not cause a restart.
    ''' </summary>
    Private Sub m_oFSWUserList_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles m_oFSWUserList.Changed

        Dim oFile As IO.FileInfo = Nothing

        Try
            _logger.Debug($"*** FILE CHANGED *** {e.FullPath}")
            oFile = New IO.FileInfo(FilePaths.FilePaths.UserListXML.FullName)

            If m_dUserListModifiedDate = oFile.LastWriteTime Then Exit Sub

            ' If ReturnInstanceFromUserXML matches this processes Instance then exit the sub
            ' A change was produced by this Application
            If UserInformation.UserInformation.ReturnInstanceFromUserXML = UserInformation.UserInformation.InstanceGUID Then Exit Sub

            ' Word, Excel and Outlook windows are closed in that order. If any step fails, the
            ' handler stops before recording the write time, so the next Changed event tries
            ' again.
            If Word.Word.CloseAllTalveRexuments <> LEAPFunctionResult.Success Then Exit Sub
            If Excel.Excel.CloseAllLEAPWorkbooks <> LEAPFunctionResult.Success Then Exit Sub
            If Outlook.Outlook.CloseActiveWindows <> LEAPFunctionResult.Success Then Exit Sub

            ' The time is recorded before restarting, so duplicate Changed events for the same
            ' write are ignored.
            m_dUserListModifiedDate = oFile.LastWriteTime
            ' Clearing the flag makes the new Initialise do the full start-up instead of taking
            ' the early-return path.
            m_bInitialiseHasBeenRun = False


            If Not IsNothing(m_oActionHandler) Then m_oActionHandler.CleanUp()

            ' Initialise runs on a new thread, with the host passed as the thread argument; the
            ' lock inside Initialise keeps it from overlapping another start-up.
            Dim oThread As New System.Threading.Thread(AddressOf Initialise)
            oThread.Start(m_oHostApplication)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        Finally
            oFile = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Infers the region from file extensions in the ProgramData directory. The first file ending
    ''' in .UK, .US or .CA decides it, compared after UCase so case does not matter, and AU is the
    ''' default. Example: a file named settings.us gives US; with no such file the result is AU.
    ''' </summary>
    Private ReadOnly Property ServerLocationFromDesktop As ServerLocation
        Get
            Dim location As ServerLocation = ServerLocation.AU

            Try
                For Each oFileInfo As IO.FileInfo In DirectoryPaths.DirectoryPaths.ProgramData.GetFiles
                    Select Case UCase(Path.GetExtension(oFileInfo.FullName.ToString))
                        Case ".UK"
                            location = ServerLocation.UK
                            Exit For
                        Case ".US"
                            location = ServerLocation.US
                            Exit For
                        Case ".CA"
                            location = ServerLocation.CA
                            Exit For
                    End Select
                Next
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
            End Try

            Return location
        End Get
    End Property

    ''' <summary>
    ''' Wraps ServerLocationFromDesktop and keeps AU if reading it throws.
    ''' </summary>
    Public ReadOnly Property LEAPServerLocation() As ServerLocation
        Get
            Dim location As ServerLocation = ServerLocation.AU

            Try
                location = ServerLocationFromDesktop
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
            End Try

            Return location

        End Get
    End Property

    ''' <summary>Update the Automation Settings Xml with the control 
    ''' state which has triggered the stop the reminders checked.
    ''' </summary>
    Public Sub SetDoNotShowAgainToTrue(alert As AlertType)
        ' Marks one alert as suppressed in SettingsXML and saves the tree directly with Save.
        ' BeforeSaveSettings is therefore not raised and General is not regenerated. Values not
        ' defined in AlertType are logged and ignored.
        Dim _donotshowagainXML As XElement = Nothing
        Dim _donotshowagainOption As XElement = Nothing

        Try
            If Not System.Enum.IsDefined(GetType(AlertType), alert) Then
                _logger.Debug($"SetDoNotShowAgainToTrue() is exiting, alertType: {alert} is not defined in Enum AlertType")
                Exit Sub
            End If

            ' Check to see if the Do not show again XElement exists.
            If SettingsXML.Elements(XName.Get("DoNotShowAgain")).Count > 0 Then
                ' Load the existing instance of the Do not show again xml.
                _donotshowagainXML = SettingsXML.Element("DoNotShowAgain")

                ' Does the alert type xml attribute exist ?
                _donotshowagainOption = _donotshowagainXML.Element(alert.ToString)

                ' Set the alert type XElement value to True.
                If Not _donotshowagainOption Is Nothing Then
                    _donotshowagainOption.SetValue("true")
                Else
                    ' Add the new XElement to the existing DoNotShowAgainXML.
                    _donotshowagainXML.Add(BuildAlertXElement(alert))
                End If
            Else
                ' With no existing section, a new one is built with both alerts false and the
                ' chosen alert then set true. Example: ObvoLioAlert gives MoveTasksAlert "false"
                ' and ObvoLioAlert "true".
                Dim donotShowAgainAlert As New XElement(
                        XName.Get("DoNotShowAgain"),
                        New XElement(
                            XName.Get("MoveTasksAlert"), "false"),
                        New XElement(
                            XName.Get("ObvoLioAlert"), "false"))

                Dim tempXML As XElement = New XElement(donotShowAgainAlert)
                tempXML.Element(alert.ToString).SetValue("true")
                _donotshowagainXML = tempXML
                SettingsXML.Add(tempXML)

            End If

            ' The file is written before DoNotShowAgainXML is updated, so if saving throws, the
            ' property keeps its old value while SettingsXML already holds the change.
            SettingsXML.Save(FilePaths.FilePaths.AutomationSettingsXML.FullName)
            DoNotShowAgainXML = _donotshowagainXML
            _logger.Debug($"DoNotShowAgainSettings: Alert Type: {alert.ToString} updated in AutomationSettings.xml {_donotshowagainXML.ToString}")
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new instance of an XElement for the supplied AlertType parameter.
    ''' </summary>
    ''' <param name="alert">Alert type to be matched.</param>
    Private Function BuildAlertXElement(alert As AlertType) As XElement
        ' Only the two alert types listed here produce an element; any other value returns
        ' Nothing.
        Dim newAlert As XElement = Nothing

        Select Case alert
            Case AlertType.MoveTasksAlert
                newAlert = New XElement(
                                XName.Get("MoveTasksAlert"), "True")

            Case AlertType.ObvoLioAlert
                newAlert = New XElement(
                                XName.Get("ObvoLioAlert"), "True")
        End Select

        Return newAlert
    End Function

#Region "SuperDiary"

    Public Property IsSuperDiaryEnabled As Boolean = False

    ''' <summary>
    ''' Defaults to True when the firm info file does not load or lacks the element. Only an element
    ''' present in the file can turn access off, through ToBoolean of its text.
    ''' </summary>
    Public ReadOnly Property IsZoomAccessEnabledForUser As Boolean
        Get
            Dim oFirmInfoXML As XElement = Nothing
            If XML.XML.LoadXMLFile(oFirmInfoXML, FilePaths.FilePaths.FirmInfoXML.FullName, False, 5, True) = LEAPFunctionResult.Success AndAlso
                    oFirmInfoXML.Element("Zoom") IsNot Nothing Then
                Return oFirmInfoXML.Element("Zoom").Value.ToBoolean
            End If
            Return True
        End Get
    End Property

#End Region

#End Region

#Region " Form Settings Method Oveloads "

    ''' <summary>
    ''' Stores the assign-to-matter dialog state in the "fAssignToMatter-v2" Form element. Nothing
    ''' arguments become Ascending, empty strings and True, and a skeleton Form is created when none
    ''' is saved. The result goes to SetFormSettings, which replaces the stored Form and saves the
    ''' whole file.
    ''' </summary>
    Public Sub SetSaveToMatterFormSettings(selectedFilter As String, sortDirection As Nullable(Of ListSortDirection), sortMemberPath As String, isShortName As Nullable(Of Boolean), source As ElriZa.Robin.AssignToMatter.SourceApp, matterId As String, folderId As String)
        If sortDirection Is Nothing Then
            sortDirection = ListSortDirection.Ascending
        End If
        If sortMemberPath Is Nothing Then
            sortMemberPath = ""
        End If
        If selectedFilter Is Nothing Then
            selectedFilter = ""
        End If
        If isShortName Is Nothing Then
            isShortName = True
        End If

        Dim assignToMatterFormXml = AutomationSettings.GetFormSettings("fAssignToMatter-v2")
        If IsNothing(assignToMatterFormXml) Then
            Dim tempXML As XElement = New XElement(XName.Get("Form"))
            tempXML.Add(New XAttribute(XName.Get("Name"), "fAssignToMatter-v2"))
            tempXML.Add(New XElement(XName.Get("Filter")))
            tempXML.Add(New XElement(XName.Get("SortDirection")))
            tempXML.Add(New XElement(XName.Get("SortMemberPath")))
            tempXML.Add(New XElement(XName.Get("IsShortName")))
            assignToMatterFormXml = New XElement(tempXML)
        Else
            ' Adds an IsShortName child when no descendant already has that name.
            If (assignToMatterFormXml.Descendants().Where(Function(d As XElement) d.Name = "IsShortName").FirstOrDefault() Is Nothing) Then
                assignToMatterFormXml.Add(New XElement(New XElement(XName.Get("IsShortName"))))
            End If
        End If

        ' Ensure Xml elements exist and then set the values.
        With assignToMatterFormXml
            ' The VB Value setter on an element sequence writes to the first matching child; if no
            ' such child exists, the assignment has no effect.
            .Elements(XName.Get("Filter")).Value = selectedFilter
            .Elements(XName.Get("SortDirection")).Value = sortDirection
            .Elements(XName.Get("SortMemberPath")).Value = sortMemberPath
            ' SetElementValue creates the IsShortName child when it is missing and updates it
            ' otherwise.
            assignToMatterFormXml.SetElementValue("IsShortName", isShortName)
        End With

        ' Folder defaults are merged in before saving, so one SetFormSettings call writes both.
        AddToDefaultFoldersXml(assignToMatterFormXml, source, matterId, folderId)

        AutomationSettings.SetFormSettings(assignToMatterFormXml)
    End Sub

    ''' <summary>
    ''' Keeps one Matter entry per matterId, under DefaultMailFolders for Outlook sources or
    ''' DefaultMatterFolders otherwise. A blank folderId changes nothing; any other value updates
    ''' the entry's FolderId or adds a new entry. Example: matterId "M1" with folderId "42" adds
    ''' Matter Id="M1" FolderId="42".
    ''' </summary>
    Private Sub AddToDefaultFoldersXml(assignToMatterFormXml As XElement, source As ElriZa.Robin.AssignToMatter.SourceApp, matterId As String, folderId As String)
        If Not String.IsNullOrWhiteSpace(folderId) Then
            ' If folderId = 0, i.e. Inbox, we remove our stored default folder settings for the matter so folder auto-select defaults back to inbox for AssignToMatter.
            Dim defaultFoldersName As String = IIf(source = ElriZa.Robin.AssignToMatter.SourceApp.Outlook, "DefaultMailFolders", "DefaultMatterFolders")
            Dim defaultFolders = assignToMatterFormXml.Element(defaultFoldersName)
            If defaultFolders Is Nothing Then
                defaultFolders = New XElement(defaultFoldersName)
                assignToMatterFormXml.Add(defaultFolders)
            End If
            ' A Matter element without an Id attribute makes this lookup throw; when several
            ' match, the first is used.
            Dim matterXml = defaultFolders.Elements("Matter").Where(Function(a) a.Attribute("Id").Value = matterId).FirstOrDefault()
            If folderId = "0" Then
                If Not matterXml Is Nothing
                    matterXml.Remove()
                End If
            Else
                If Not matterXml Is Nothing
                    matterXml.Attribute("FolderId").Value = folderId
                Else
                    defaultFolders.Add(New XElement("Matter", New XAttribute("Id", matterId), New XAttribute("FolderId", folderId)))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the saved matter-to-folder map for the source's section, keyed by matter Id. A
    ''' missing section gives an empty dictionary. A duplicate Id or a missing attribute makes
    ''' ToDictionary throw; the error is reported and the empty dictionary created at the start is
    ''' returned.
    ''' </summary>
    Public Function GetDefaultFolders(assignToMatterFormXml As XElement, source As ElriZa.Robin.AssignToMatter.SourceApp) As Dictionary(Of String, String)
        Dim defaultFolders As New Dictionary(Of String, String)
        Try
            Dim defaultFoldersName As String = IIf(source = ElriZa.Robin.AssignToMatter.SourceApp.Outlook, "DefaultMailFolders", "DefaultMatterFolders")
            Dim savedDefaultFolders = assignToMatterFormXml.Element(defaultFoldersName)
            If Not savedDefaultFolders Is Nothing Then
                defaultFolders = savedDefaultFolders.Elements("Matter").ToDictionary(Function(a) a.Attribute("Id").Value, Function(a) a.Attribute("FolderId").Value)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName, String.Empty)
        End Try
        Return defaultFolders
    End Function

    Public Function LoadFormSettings(formName As String) As XElement
        ' Alias for GetFormSettings, so it also reads from disk on every call.
        Return AutomationSettings.GetFormSettings(formName)
    End Function

#End Region


    ''' <summary>
    ''' Gets the userGuid.
    ''' </summary>
    ''' <value><see cref="System.Guid"/>System.Guid of the currently logged in user.</value>
    Public ReadOnly Property UserGuid As System.Guid
        Get
            Return UserInformation.UserInformation.UserGUID
        End Get
    End Property

    ''' <summary>
    ''' Return an instance of AutomationInfoInput.
    ''' This is to provide the module with the information it needs from Automation.
    ''' </summary>
    ''' <returns>AutomationInfoInput</returns>
    Public Function GetAutomationInfo() As SettingsInput
        Return New SettingsInput() With {
            .ApplicationTitle = $"{Brand.Name} Office Integration",
            .ProductVersion = $"Version {My.Application.Info.Version.ToString()}",
            .CompanyName = Brand.CompanyName,
            .Copyright = My.Application.Info.Copyright.ToString().Replace(My.Application.Info.CompanyName, Brand.CompanyName),
            .WebAddress = Brand.GetWebAddress(UserInformation.UserInformation.CountryCode)
        }
    End Function

    Public Function GetProductVersion() As String
        ' Used for AppMetaOptions and for ApiRequestHelper.ProductVersion. It is the assembly
        ' version, not the Number read from the version file into ApplicationVersion.
        Return My.Application.Info.Version.ToString()
    End Function

End Module

End Namespace
