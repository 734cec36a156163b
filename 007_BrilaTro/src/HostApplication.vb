' Describes one Office host (Excel, Outlook or Word) that runs this code, and keeps a shared XML
' file listing the running instances of that host. The constructor fixes the host's name,
' executable and connection file, then reads the executable's version from the registry's App
' Paths entry. OfficeVersion and OfficeArchitecture derive from that captured version.
' WriteConnectionInfoXML adds or replaces this process's record after CleanConnectionXML drops
' records of dead processes. GetInstancePIDs reads the file back and rewrites it when it cannot be
' loaded.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Services.DI

Public Class HostApplication

#Region " Private Constants "
    Private Const OFFICE_APP_NAME_EXCEL As String = "Microsoft Excel"
    Private Const OFFICE_APP_NAME_OUTLOOK As String = "Microsoft Outlook"
    Private Const OFFICE_APP_NAME_WORD As String = "Microsoft Word"

    Private Const OFFICE_EXE_NAME_EXCEL As String = "Excel.exe"
    Private Const OFFICE_EXE_NAME_OUTLOOK As String = "Outlook.exe"
    Private Const OFFICE_EXE_NAME_WORD As String = "Winword.exe"
#End Region

#Region " Private Fields "
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("HostApplication")
    ''' <summary>
    ''' Set only when App Paths gives a path; Nothing otherwise.
    ''' </summary>
    Private m_oApplicationFile As IO.FileInfo
    Private m_sApplicationName As String
    Private m_oConnectionFile As IO.FileInfo
    Private m_sEXEName As String
    ''' <summary>
    ''' Stays Nothing when the registry has no path or the file is missing, so readers must allow
    ''' for Nothing.
    ''' </summary>
    Private m_oFileVersionInfo As FileVersionInfo
    Private m_oType As HostApplicationTypes = HostApplicationTypes.UnknownApplication
#End Region

#Region " Public Constructors "
    ''' <summary>
    ''' Any other host type throws, so every built instance has a name, executable name and
    ''' connection file. oActionHandlerType is not used here.
    ''' </summary>
    Public Sub New(ByVal oHostType As HostApplicationTypes, ByVal oActionHandlerType As ActionHandlerType)
        m_oType = oHostType

        Select Case m_oType
            Case HostApplicationTypes.MicrosoftExcel
                m_sApplicationName = OFFICE_APP_NAME_EXCEL
                m_sEXEName = OFFICE_EXE_NAME_EXCEL
                m_oConnectionFile = My.FilePaths.ExcelXML
            Case HostApplicationTypes.MicrosoftOutlook
                m_sApplicationName = OFFICE_APP_NAME_OUTLOOK
                m_sEXEName = OFFICE_EXE_NAME_OUTLOOK
                m_oConnectionFile = My.FilePaths.OutlookXML
            Case HostApplicationTypes.MicrosoftWord
                m_sApplicationName = OFFICE_APP_NAME_WORD
                m_sEXEName = OFFICE_EXE_NAME_WORD
                m_oConnectionFile = My.FilePaths.WordXML

            Case Else
                Throw New BrilaTroException("Unknow Host Application")
        End Select

        ' Must run after the Select, because it looks up the registry by m_sEXEName; on success it
        ' also replaces the display name with the file's description.
        CaptureFileVersion()

        ' Publishes the host type to the shared options service, so other services see the type of
        ' the last instance built.
        ServiceLocator.Resolve(Of IHostApplicationOptions).Type = oHostType
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property ApplicationIcon() As Image
        Get
            ' The key's default value holds the executable's full path.
            Dim sEXE_InstallPath As String = String.Format("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\{0}", m_sEXEName)
            ' Fallback icon, kept when the registry gives no path.
            Dim iAppIcon As Image = Bitmap.FromHicon(My.AutomationSettings.ApplicationIcon.Handle)

            ' Reading the value named by an empty string returns the key's default value. It gives
            ' String.Empty when that value is absent, and Nothing when the key is absent.
            ' IsNullOrEmpty below covers both.
            sEXE_InstallPath = CType(My.Computer.Registry.GetValue(sEXE_InstallPath, String.Empty, String.Empty), String)

            If Not String.IsNullOrEmpty(sEXE_InstallPath) Then
                iAppIcon = Tools.FileSystem.FileSystem.GetFileExeDllIcon(sEXE_InstallPath, ReturnIconSize.LargeIcons, 0)
            End If

            Return iAppIcon
        End Get
    End Property

    Public ReadOnly Property ApplicationName() As String
        Get
            Return m_sApplicationName
        End Get
    End Property

    Public ReadOnly Property ConnectionFileNamePath() As IO.FileInfo
        Get
            ' Refresh so that Exists and other cached file facts reflect the disk at the time of
            ' each read.
            m_oConnectionFile.Refresh()
            Return m_oConnectionFile
        End Get
    End Property

    Public ReadOnly Property EXEName() As String
        Get
            Return m_sEXEName
        End Get
    End Property

    Public ReadOnly Property OfficeVersion() As MicrosoftOfficeVersions
        Get
            Dim oVersion As MicrosoftOfficeVersions = MicrosoftOfficeVersions.Unknown

            ' The enum's values must equal the executable's major version numbers. This reads the
            ' version info found by CaptureFileVersion, and gives Unknown when there is none.
            ' Unlisted majors give Unknown.
            If m_oFileVersionInfo Is Nothing Then Return oVersion

            Select Case m_oFileVersionInfo.FileMajorPart
                Case MicrosoftOfficeVersions.Office2007
                    oVersion = MicrosoftOfficeVersions.Office2007
                Case MicrosoftOfficeVersions.Office2010
                    oVersion = MicrosoftOfficeVersions.Office2010
                Case MicrosoftOfficeVersions.Office2013
                    oVersion = MicrosoftOfficeVersions.Office2013
                Case MicrosoftOfficeVersions.Office2016
                    oVersion = MicrosoftOfficeVersions.Office2016

            End Select

            Return oVersion
        End Get
    End Property

    Public ReadOnly Property OfficeArchitecture() As MicrosoftOfficeArchitectures
        Get
            ' The enum converts to its integer, the major version. For example, a major of 15
            ' reads the Bitness value under Office\15.0\Outlook. A missing value or any other text
            ' gives Unknown.
            Select Case CaptureOfficeArchitecture(OfficeVersion)
                Case "x86" : Return MicrosoftOfficeArchitectures.x86
                Case "x64" : Return MicrosoftOfficeArchitectures.x64
            End Select

            Return MicrosoftOfficeArchitectures.Unknown
        End Get
    End Property

    ''' <summary>
    ''' Always the current process, never another instance listed in the connection file.
    ''' </summary>
    Public ReadOnly Property Process() As Process
        Get
            Return Process.GetCurrentProcess()
        End Get
    End Property

    Public ReadOnly Property Type() As HostApplicationTypes
        Get
            Return m_oType
        End Get
    End Property
#End Region

#Region " Private Methods "
    Private Function CaptureOfficeArchitecture(iOfficeMajorPart As Integer) As String
        ' Office versions 2016/2013/2010 built in 32 or 64 bit structure
        ' Versions 2007 & earlier operate in 32-bit environment only
        'Assuming 64 bit version so get the Outlook registry key, read the Bitness value, it will be x64 or x86 
        Dim sOfficeVer As String = CStr(iOfficeMajorPart) & ".0"
        ' Reads under the Outlook subkey whatever the host type is.
        Dim sOfficeRegPath As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\" & sOfficeVer & "\Outlook"

        Dim sBitness As String = Nothing

        Try
            sBitness = CStr(My.Computer.Registry.GetValue(sOfficeRegPath, "Bitness", Nothing))

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, String.Empty)
        End Try

        ' Nothing when the value is missing or the read failed; the error is logged and shown, not
        ' rethrown.
        Return sBitness
    End Function

    Private Sub CaptureFileVersion()
        Dim oMinVersion As New Version(0, 0, 0, 0)
        Dim sEXE_InstallPath As String = String.Empty

        Try
            sEXE_InstallPath = CType(My.Computer.Registry.GetValue(Tools.MakeFolderFormat("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths") & m_sEXEName, String.Empty, String.Empty), String)

            ' No registry path leaves the version info Nothing, and OfficeVersion then gives
            ' Unknown.
            If String.IsNullOrEmpty(sEXE_InstallPath) Then Return

            m_oApplicationFile = New IO.FileInfo(sEXE_InstallPath)

            If Not m_oApplicationFile.Exists Then Return

            m_oFileVersionInfo = FileVersionInfo.GetVersionInfo(sEXE_InstallPath)

            ' Overwrites the fixed name set in the constructor.
            m_sApplicationName = m_oFileVersionInfo.FileDescription

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, String.Empty)
        End Try
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Writes one record per process: load or create the file, drop stale records, drop this PID's
    ''' old record, append the new one, save. Errors are logged and shown, not rethrown.
    ''' </summary>
    Public Sub WriteConnectionInfoXML()
        Dim oRecordSet As XElement = Nothing
        Dim oInstanceElement = <Instance></Instance>
        Dim oExistingInstanceElement As XElement = Nothing
        Dim oConnectionInfoElement = New XElement(oInstanceElement)

        Try
            ' Word or Excel instances started by Mailings are left out of the file.
            If (m_oType = HostApplicationTypes.MicrosoftWord Or m_oType = HostApplicationTypes.MicrosoftExcel) AndAlso
                        Mailings.ApplicationInstanceInitialisedByMailings() = True Then Exit Sub
            Dim oType As InstanceOrigin = InstanceOrigin.HostApplication

            ' A process with no main window is recorded as a preview pane instance.
            If Process.GetCurrentProcess().MainWindowHandle = IntPtr.Zero Then
                oType = InstanceOrigin.PreviewPane
            End If

            With oConnectionInfoElement
                .Add(New XElement(<TimeStamp></TimeStamp>.Name, Now))
                ' This reads the version info found by CaptureFileVersion, and stays empty when there is none.
                .Add(New XElement(<Version></Version>.Name, m_oFileVersionInfo?.FileVersion))
                .Add(New XElement(<PID></PID>.Name, Process.GetCurrentProcess().Id))
                .Add(New XElement(<Origin></Origin>.Name, oType))
            End With

            ConnectionFileNamePath.Refresh()

            If ConnectionFileNamePath.Exists Then
                'Load XML if .XML file exists and is not currupt...
                If Tools.XML.LoadXMLFile(oRecordSet, ConnectionFileNamePath.FullName, False, 5, True) <> LEAPFunctionResult.Success Then
                    ' An unreadable file is deleted and replaced by an empty Settings root, so
                    ' every earlier record is lost.
                    ConnectionFileNamePath.Delete()
                    oRecordSet = New XElement(New XElement(<Settings></Settings>.Name, ""))
                Else
                    CleanConnectionXML(oRecordSet)
                End If
            Else
                oRecordSet = New XElement(New XElement(<Settings></Settings>.Name, ""))
            End If

            ' Searches the root's direct children, so a relaunch with the same PID replaces its
            ' record instead of duplicating it.
            oExistingInstanceElement = oRecordSet.Elements.FirstOrDefault(Function(oRecord As XElement) oRecord.Elements(<PID></PID>.Name).Value = My.AutomationSettings.HostApplication.Process.Id.ToString())

            If Not IsNothing(oExistingInstanceElement) Then oExistingInstanceElement.Remove()

            oRecordSet.Add(oConnectionInfoElement)
            Tools.XML.SaveXML(ConnectionFileNamePath.FullName, oRecordSet)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Each failed load rewrites the file and recurses with the count raised. Attempts 0 to 4 give
    ''' five tries; a call with 5 throws.
    ''' </summary>
    Public Function GetInstancePIDs(Optional instanceOrigin As InstanceOrigin = HostApplication.InstanceOrigin.HostApplication, Optional attemptCount As Integer = 0) As List(Of String)
        If attemptCount >= 5 Then
            Throw New BrilaTroException("Unable to create and read connection information xml file.")
        End If

        _logger.Debug($"Attempt {attemptCount + 1} to get instance PIDs")

        Dim pidList As List(Of String) = New List(Of String)

        Dim xmlElement As XElement = Nothing
        Dim status = Tools.XML.LoadXMLFile(xmlElement, ConnectionFileNamePath.FullName, False, 5, True)
        If status = LEAPFunctionResult.Success Then
            If instanceOrigin = HostApplication.InstanceOrigin.HostApplication Then
                ' The default origin returns every PID in the file, whatever its Origin.
                pidList = xmlElement?.Descendants(<PID></PID>.Name)?.Select(Function(x) x.Value)?.ToList()
            Else
                ' Other origins keep only Instance records whose Origin text equals the enum name,
                ' for example "PreviewPane".
                pidList = xmlElement?.Elements(<Instance></Instance>.Name)?.Where(Function(x) x.Element(<Origin></Origin>.Name)?.Value?.Equals(instanceOrigin.ToString())).Descendants(<PID></PID>.Name)?.Select(Function(x) x.Value)?.ToList()
            End If
        Else
            attemptCount = attemptCount + 1
            WriteConnectionInfoXML()
            Return GetInstancePIDs(instanceOrigin, attemptCount)
        End If

        Return pidList
    End Function

    ''' <summary>
    ''' Edits the passed element in place and drops each record whose PID matches no running
    ''' process. It also drops each record whose process name is not inside EXEName, compared
    ''' case-insensitively: "WINWORD" matches "WINWORD.EXE".
    ''' </summary>
    Private Sub CleanConnectionXML(ByRef oXML As XElement)
        Dim ahProcesses() As Process = Process.GetProcesses()

        Try
            ' ToList takes a snapshot, so removing records does not disturb the loop. A
            ' non-numeric PID throws in CDbl and ends the loop, and later records stay.
            For Each oRecord In oXML.Elements(<Instance></Instance>.Name).ToList
                Dim oProcess = ahProcesses.Where(Function(oRecord2) oRecord2.Id = CDbl(oRecord.Elements(<PID></PID>.Name).Value)).FirstOrDefault

                If IsNothing(oProcess) OrElse
                    Not UCase(EXEName).Contains(UCase(oProcess.ProcessName)) Then
                    oRecord.Remove()
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, String.Empty)
        Finally
            ahProcesses = Nothing
        End Try
    End Sub
#End Region


#Region " Nested Types "
    ''' <summary>
    ''' Written as the Origin of each record and matched by name in GetInstancePIDs, so renaming a
    ''' member breaks reading files written earlier.
    ''' </summary>
    Public Enum InstanceOrigin
        HostApplication
        PreviewPane
    End Enum
#End Region

End Class
