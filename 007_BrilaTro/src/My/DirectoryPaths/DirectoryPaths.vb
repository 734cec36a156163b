Imports System.IO
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.Tools

Namespace My.DirectoryPaths
Module DirectoryPaths
	Private ReadOnly _logger As ILogger
	Private m_oUser As DirectoryInfo
	Private m_oTemp As DirectoryInfo

	Sub New()
		_logger = LoggerFactory.Create(NameOf(DirectoryPaths))
		RefreshAutomationEventLogsPath()
	End Sub

#Region "Directories"
	' LEAP2Office (CDEUser\LEAP2Office)
	Friend Property LEAP2Office As DirectoryInfo
	' Office2LEAP (CDEUser\Office2LEAP)
	Friend Property Office2LEAP As DirectoryInfo
	' OfficeDocuments (CDEUser\OfficeDocuments)
	Friend Property OfficeDocuments As DirectoryInfo
	' PDF (CDEUser\PDF)
	Friend Property PDF As DirectoryInfo
	' LEAP2Office\Request (CDEUser\LEAP2Office\Request)
	Friend Property LEAP2Office_Request As DirectoryInfo
	' LEAP2Office\Response (CDEUser\LEAP2Office\Response)
	Friend Property LEAP2Office_Response As DirectoryInfo
	' Office2LEAP\Request (CDEUser\Office2LEAP\Request)
	Friend Property Office2LEAP_Request As DirectoryInfo
	' Office2LEAP\Response (CDEUser\Office2LEAP\Response)
	Friend Property Office2LEAP_Response As DirectoryInfo
	' Office2LEAP\Outlook (CDEUser\Office2LEAP\Outlook)
	Friend Property Office2LEAP_Outlook As DirectoryInfo
#End Region

	' LEAP Application directory (read from the registry)
	Friend Property Application As DirectoryInfo
	' LEAP application data folder for all users (%ProgramData%\RenmeNia\Cloud)
	Friend Property ProgramData As DirectoryInfo
	' LEAP application data local folder for current user (%LocalAppData%\NordeDor)
	Friend Property LocalAppData As DirectoryInfo
	' Automation event logs folder (%ProgramData%\RenmeNia\Cloud\Database\AutomationEventLogs)
	Friend Property AutomationEventLog As DirectoryInfo

#Region "Common Data Environment"
	' Calculations (in the current user instance)
	Friend Property Calculations As DirectoryInfo
	' Cards (in the current user instance)
	Friend Property Cards As DirectoryInfo
	' ProgramData\CDE (%ProgramData%\RenmeNia\Cloud\CDE)
	Friend Property ProgramData_CDE As DirectoryInfo
	' LocalAppData\CDE (%LocalAppData%\NordeDor\CDE)
	Friend Property LocalAppData_CDE As DirectoryInfo
	' UserCDE (the location of the current user's LEAP2Office, Office2LEAP and OfficeDocuments folders)
	Friend Property CDEUser As DirectoryInfo
	' Documents
	Friend Property Documents As DirectoryInfo
	' Duplicate Loader Templates (used by Word Automation to dupe docs and make Loader Template dupe look like Dupe.odt)
	Friend Property DuplicateTemplates As DirectoryInfo
	' Email profile emails for communication bridge
	Friend Property EmailProfile As DirectoryInfo
	' Fields (in the current user instance)
	Friend Property Fields As DirectoryInfo
	' The 4D resource directory
	Friend Property FourDResource As DirectoryInfo
	' Info (in the current user instance)
	Friend Property Info As DirectoryInfo
	' Matters (in the current user instance)
	Friend Property Matters As DirectoryInfo
	' Net Client
	Friend Property NetClient As DirectoryInfo
	' Office Automation folder (read from the registry)
	Friend Property OfficeAutomation As DirectoryInfo
	' Persons (in the current user instance)
	Friend Property Persons As DirectoryInfo
	' Preferences data folder
	Friend Property Prefs As DirectoryInfo
	' ProductVariant
	Friend Property ProductVariant As DirectoryInfo
	' Search (in the current user instance)
	Friend Property Search As DirectoryInfo
	' Settings folder (%AppData%\LEAP Legal Software)
	Friend Property Settings As DirectoryInfo
	' Staff (in the current user instance)
	Friend Property Staff As DirectoryInfo
	' Shadow content (the last content folder, or %LocalAppData%\NordeDor\RenraRia\Shadow\<server>)
	Friend Property Shadow As DirectoryInfo
	' Tables (in the current user instance)
	Friend Property Tables As DirectoryInfo
	' Templates (%ProgramData%\RenmeNia\Cloud\Templates)
	Friend Property Templates As DirectoryInfo
#End Region

#Region "Office Integration"
	' Request (%ProgramData%\RenmeNia\Cloud\Request)
	Friend Property [Request] As DirectoryInfo
	Friend Property RequestDebug As DirectoryInfo
	' Response (%ProgramData%\RenmeNia\Cloud\Response)
	Friend Property [Response] As DirectoryInfo
	Friend Property ResponseDebug As DirectoryInfo
	' Tasks Send (in the current user instance)
	Friend Property TasksSend As DirectoryInfo
	' Time Recording
	Friend Property TimeRecording As DirectoryInfo
	' User Instance
	Friend Property UserInstance As DirectoryInfo
	' User Instance Documents
	Friend Property UserInstanceDocuments As DirectoryInfo
	' The path files for word templates
	Friend Property WordTemplates As DirectoryInfo
	' The path to the LEAP Application extras files
	Friend Property AutomationExtras As DirectoryInfo
	' The path to the Calc response directory
	Friend Property CalcResponsePath As DirectoryInfo
	' The path to the Calc Request directory
	Friend Property CalcRequestPath As DirectoryInfo
	' The path to the javascripts for the calcs
	Friend Property ClassPath As DirectoryInfo
#End Region

	' The path location for the content app xml files
	Friend Property ContentAppXmlPath As DirectoryInfo

	' Appointments Send Directory
	Friend Property AppointmentSend As DirectoryInfo
	' The path location for the PDF2LeapAcrobat Files
	Friend Property PDF2LeapPath As DirectoryInfo

	Public ReadOnly Property [System32] As DirectoryInfo
		Get
			Dim oWindows As New DirectoryInfo(FileIO.FileSystem.CombinePath(Environ("SystemRoot"), "System32"))
			' The environment variable always points to the system32 folder
			' if we want to access the native 32-bit system files when in a 64-bit OS
			' we need to modify the path
			If AutomationSettings.OSArchitecture = OperatingSystemArchitectureTypes.x64 Then
				oWindows = New DirectoryInfo(FileIO.FileSystem.CombinePath(Environ("SystemRoot"), "SysWOW64\"))
			End If
			Return oWindows
		End Get
	End Property

	' Mailings location
	Public ReadOnly Property Mailings As DirectoryInfo
		Get
			If IsNothing(CDEUser) Then
				RefreshPathReferences(False)
			End If
			Dim oMailings As New DirectoryInfo(CombinePath(CDEUser.FullName, "Mailings"))
			Return oMailings
		End Get
	End Property

	Public Function DetermineUniqueFolderIndex(oDirectoryToCheck As DirectoryInfo) As DirectoryInfo
		Dim oDirReturn As DirectoryInfo = Nothing
		Try
			If Not oDirectoryToCheck.Exists Then
				oDirectoryToCheck.Create()
			End If
			Do
				' Add a date to it for the directory and see if that exists
				oDirReturn = New DirectoryInfo(CombinePath(oDirectoryToCheck.FullName, Now.ToString("yyyyMMddHHmmssfffffff")))
				If Not oDirReturn.Exists Then
					oDirReturn.Create()
					Exit Do
				End If
				Threading.Thread.Sleep(250)
			Loop
		Catch ex As Exception
			_logger.Error(ex, Nothing)
			ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
		End Try
		Return oDirReturn
	End Function

	Friend Function RefreshAutomationEventLogsPath() As LEAPFunctionResult
		Try
			ProgramData = EnsureDirectoryExists(FileIO.FileSystem.CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia\Cloud"))
			AutomationEventLog = EnsureDirectoryExists(FileIO.FileSystem.CombinePath(ProgramData.FullName, "Database\AutomationEventLogs"))
			Return LEAPFunctionResult.Success
		Catch ex As Exception
			_logger.Error(ex, Nothing)
			Return LEAPFunctionResult.Failure
		End Try
	End Function

	Friend Function RefreshPathReferences(Optional showUserInfoError As Boolean = False) As LEAPFunctionResult
		Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
		Try
			Dim iProductVariant As Integer = CInt(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "ElvoBexAppType", 0))

			Settings = EnsureDirectoryExists(CombinePath(Environ("AppData"), "LEAP Legal Software"))

			Application = ReturnPathFromRegistry("ElvoBexApp", "Application")
			If IsNothing(Application) Then Exit Try

			ProgramData = EnsureDirectoryExists(CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia\Cloud"))
			LocalAppData = EnsureDirectoryExists(CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "NordeDor"))
			NetClient = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "Net Client"))
			OfficeAutomation = ReturnPathFromRegistry("OfficeAutomationPath", "Office Automation")

			Settings = EnsureDirectoryExists(CombinePath(Environ("AppData"), "LEAP Legal Software"))

			FourDResource = New DirectoryInfo(CombinePath(Application.FullName, "Database\Resources"))
			ProductVariant = New DirectoryInfo(CombinePath(FourDResource.FullName, $"ProductVariants\{iProductVariant}"))

			AutomationEventLog = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "Database\AutomationEventLogs"))

			LocalAppData_CDE = EnsureDirectoryExists(CombinePath(LocalAppData.FullName, "CDE"))
			ProgramData_CDE = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "CDE"))

			Request = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "Request"))
			Response = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "Response"))
			Templates = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "Templates"))
			DuplicateTemplates = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "DuplicateTemplates"))

			Prefs = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "Prefs"))
			AutomationExtras = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "Extras\Automation Extras"))

			' The following data is unique to the user
			If PopulateUserInfo(showUserInfoError) <> LEAPFunctionResult.Success Then Exit Try

			ClassPath = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\JavaScript\Classes"))
			CalcRequestPath = EnsureDirectoryExists(CombinePath(ProgramData_CDE.FullName, "Calc\Request"))
			CalcResponsePath = EnsureDirectoryExists(CombinePath(ProgramData_CDE.FullName, "Calc\Response\automation"))
			ContentAppXmlPath = EnsureDirectoryExists(CombinePath(LocalAppData.FullName, "ContentAppXml"))
			PDF2LeapPath = EnsureDirectoryExists(CombinePath(CDEUser.FullName, "Acrobat\LEAP2Acrobat"))

			_logger.Debug($"Application: {Application.FullName}")
			_logger.Debug($"Program Data Application Data: {ProgramData.FullName}")
			_logger.Debug($"Automation Event Logs: {AutomationEventLog.FullName}")
			_logger.Debug($"Calculations: {Calculations.FullName}")
			_logger.Debug($"Office2LEAP\Outlook: {Office2LEAP_Outlook.FullName}")
			_logger.Debug($"Cards: {Cards.FullName}")
			_logger.Debug($"OfficeDocuments: {OfficeDocuments.FullName}")
			_logger.Debug($"Email Profile: {EmailProfile.FullName}")
			_logger.Debug($"Fields: {Fields.FullName}")
			_logger.Debug($"Matters: {Matters.FullName}")
			_logger.Debug($"Office2LEAP\Request: {Office2LEAP_Request.FullName}")
			_logger.Debug($"PDF: {PDF.FullName}")
			_logger.Debug($"Net Client: {NetClient.FullName}")
			_logger.Debug($"Office Automation: {OfficeAutomation.FullName}")
			_logger.Debug($"Automation Extras: {AutomationExtras.FullName}")
			_logger.Debug($"Persons: {Persons.FullName}")
			_logger.Debug($"Request: {Request.FullName}")
			_logger.Debug($"Response: {Response.FullName}")
			_logger.Debug($"Search: {Search.FullName}")
			_logger.Debug($"Settings: {Settings.FullName}")
			_logger.Debug($"Staff: {Staff.FullName}")
			_logger.Debug($"Tables: {Tables.FullName}")
			_logger.Debug($"Time Recording: {TimeRecording.FullName}")
			_logger.Debug($"User CDE: {CDEUser.FullName}")
			_logger.Debug($"User Instance: {UserInstance.FullName}")
			_logger.Debug($"User Instance Documents: {UserInstanceDocuments.FullName}")
			_logger.Debug($"Word Templates: {WordTemplates.FullName}")

			' Only execute the following paths if debug mode is requested
			If Debug.InDebugMode Then
				RequestDebug = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "RequestDebug"))
				ResponseDebug = EnsureDirectoryExists(CombinePath(ProgramData.FullName, "ResponseDebug"))
			End If

			oReturn = LEAPFunctionResult.Success
		Catch ex As Exception
			_logger.Error(ex, Nothing)
		End Try

		_logger.Debug($"RefreshPathReferences: {oReturn}")
		Return oReturn
	End Function

	Private bPopulateUserInfoFailed As Boolean = False
	Private Function PopulateUserInfo(Optional showUserInfoError As Boolean = False) As LEAPFunctionResult
		Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
		Dim oElementUser As XElement = Nothing
		Try
			Dim oListXML As XElement = BrilaTro.Tools.XML.XML.GetUserListXml()
			oElementUser = BrilaTro.Tools.XML.XML.ReturnUserXML(oListXML)
			If IsNothing(oElementUser) Then
				If showUserInfoError AndAlso Not bPopulateUserInfoFailed Then
					bPopulateUserInfoFailed = True
					ShowCannotGetUserDataAlert()
				End If
				Return oReturn
			End If

			UserInformation.UserInformation.InstanceGUID = New Guid(oElementUser.<InstanceGUID>.Value)
			UserInformation.UserInformation.UserGUID = New Guid(oElementUser.<UserId>.Value)
			UserInformation.UserInformation.CountryCode = CType([Enum].Parse(GetType(CountryCode), oElementUser.<Country>.Value), CountryCode)
			' Set the user server type (Local, LIVE, DEV, etc...)
			UserInformation.UserInformation.UserServer = Toolbox.ReturnEnum(GetType(LeapServer), oElementUser.<Type>.Value)
			UserInformation.UserInformation.Username = oElementUser.<UserName>.Value

			' Both automation and application point to the same instance folder location
			UserInstance = EnsureDirectoryExists(CombinePath(LocalAppData.FullName, $"User\{UserInformation.UserInformation.InstanceGUID.ToString}"))

			Dim LEAP_SERVER = AutomationSettings.LEAPServerLocation.ToString.ToLower
			Dim sLastContentFolder = BrilaTro.Tools.XML.XML.GetLastContentFolder(oListXML)
			If String.IsNullOrEmpty(sLastContentFolder) Then
				' This is development scenario, we will use the shadow in localAppData because the content processor might not be enabled.
				Tables = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Tables"))
				Info = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Info"))
				WordTemplates = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\WordTemplates"))
				Shadow = New DirectoryInfo(CombinePath(LocalAppData.FullName, $"RenraRia\Shadow\{LEAP_SERVER}"))
			Else
				' Based on Tables on Content
				Tables = EnsureDirectoryExists(CombinePath(sLastContentFolder, "Tables"))
				Info = EnsureDirectoryExists(CombinePath(sLastContentFolder, "Info"))
				WordTemplates = EnsureDirectoryExists(CombinePath(sLastContentFolder, "WordTemplates"))
				Shadow = New DirectoryInfo(sLastContentFolder)
			End If
			' Always use the user instance location for these files.
			Fields = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Fields"))
			Calculations = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Calculations"))
			Cards = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Cards"))
			Documents = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Documents"))
			Matters = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Matters"))
			Persons = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Persons"))
			Search = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Search"))
			Staff = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Staff"))
			TasksSend = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Tasks\Send"))
			UserInstanceDocuments = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "LEAP Documents and Images\LEAP Documents"))
			AppointmentSend = EnsureDirectoryExists(CombinePath(UserInstance.FullName, "Data\Appointments\Send"))

			CDEUser = EnsureDirectoryExists(CombinePath(LocalAppData_CDE.FullName, UserInformation.UserInformation.UserGUID.ToString))

			LEAP2Office = EnsureDirectoryExists(CombinePath(CDEUser.FullName, "LEAP2Office"))
			Office2LEAP = EnsureDirectoryExists(CombinePath(CDEUser.FullName, "Office2LEAP"))
			OfficeDocuments = EnsureDirectoryExists(CombinePath(CDEUser.FullName, "OfficeDocuments"))
			PDF = EnsureDirectoryExists(CombinePath(CDEUser.FullName, "PDF"))

			LEAP2Office_Request = EnsureDirectoryExists(CombinePath(LEAP2Office.FullName, "Request"))
			LEAP2Office_Response = EnsureDirectoryExists(CombinePath(LEAP2Office.FullName, "Response"))

			Office2LEAP_Outlook = EnsureDirectoryExists(CombinePath(Office2LEAP.FullName, "Outlook"))
			Office2LEAP_Request = EnsureDirectoryExists(CombinePath(Office2LEAP.FullName, "Request"))
			Office2LEAP_Response = EnsureDirectoryExists(CombinePath(Office2LEAP.FullName, "Response"))

			EmailProfile = EnsureDirectoryExists(CombinePath(Office2LEAP_Outlook.FullName, "Email"))
			TimeRecording = ReturnTimeRecordingDirectory()

			My.Staff.Staff.StaffGUID = Guid.Empty
			BrilaTro.[Public].DirectoryPaths.PublicDirectoryPaths.RefreshLeapServicePathReferences()

			oReturn = LEAPFunctionResult.Success
			bPopulateUserInfoFailed = False
		Finally
			oElementUser = Nothing
		End Try
		Return oReturn
	End Function

	Private Sub ShowCannotGetUserDataAlert()
		Dim sApplicationName = AutomationSettings.ApplicationName
		Dim sHostApplication = AutomationSettings.HostApplicationOnInitialise
		Try
			' The application should display "LEAP" if the user is using Word, Excel, PowerPoint, PPS because they might be LEAP
			If sApplicationName = "RenmeNia Automation" Then sApplicationName = "LEAP"

			If sHostApplication = HostApplicationTypes.UnknownApplication.ToString Then
				sHostApplication = "all Office Applications"
			Else
				sHostApplication = sHostApplication.Replace("Microsoft", "")
			End If

			MsgBox(String.Format(My.Resources.MessageCannotGetUserData, sHostApplication, sApplicationName), MsgBoxStyle.Information, sApplicationName)
		Catch ex As Exception
			_logger.Error(ex, Nothing)
			ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
		End Try
	End Sub

	Function ReturnPathFromRegistry(sKey As String, sPathName As String) As DirectoryInfo
		Dim sPath As String = ""
		sPath = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", sKey, sPath))
		If String.IsNullOrEmpty(sPath) Then
			Throw New DirectoryNotFoundException(
				$"The path to the {sPathName} directory was not found.",
				New BrilaTroException($"The registry entry was empty: {"HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software"}\{sKey}"))
		End If
		Return EnsureDirectoryExists(sPath)
	End Function

	Public Function EnsureDirectoryExists(sPath As String) As DirectoryInfo
		Dim oDirectory As DirectoryInfo = Nothing
		Try
			If Not String.IsNullOrEmpty(sPath) Then
				oDirectory = New DirectoryInfo(sPath)
				If Not oDirectory.Exists Then oDirectory.Create()
			End If
		Catch ex As Exception
			_logger.Error(ex, Nothing)
			ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
		End Try
		Return oDirectory
	End Function

	' This returns the directory send path
	' This is specific to TasksSend and TasksFailed and AppointmentsSend locations
	Function ReturnSendFolder(oParent As DirectoryInfo) As DirectoryInfo
		Dim oSend As DirectoryInfo = Nothing
		If Not IsNothing(oParent) Then
			oSend = EnsureDirectoryExists(CombinePath(oParent.FullName, "Send"))
		End If
		If Not IsNothing(oSend) Then
			_logger.Debug($"ReturnSendFolder: {oSend}")
		End If
		Return oSend
	End Function

	Private Function ReturnTimeRecordingDirectory() As DirectoryInfo
		Dim sPath As String = String.Empty
		' Add the folder name to it first
		sPath = Toolbox.MakeFolderFormat(CDEUser.FullName) & "TimeRecording"
		' Then return the path based on the current day of the year (MAKES IT UNIQUE FOR EACH DAY)
		Return New DirectoryInfo(Toolbox.MakeFolderFormat(sPath) & Now.ToString("yyyy-MM-dd"))
	End Function

End Module
End Namespace
