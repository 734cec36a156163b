' Reads analytics settings from a local XML file and sends usage, timing and exception hits to the
' Google Analytics Measurement Protocol. ReadAnalyticsConfigXML loads the file, or writes out the
' embedded default, and then starts a background thread that runs SetAnalyticsSettings. That
' thread turns the config into the module-level tracking IDs and the IsTrackingEnabled flag. Each
' public Create*Hit method fills a dictionary of protocol parameters, first through
' AddUserInfoToDictionary and then through AddAutomationInfoToDictionary. BuildAndSendHit then
' joins the dictionary into a query string and sends it as a GET request. Because Dictionary.Add
' throws on a duplicate key, the order of these calls decides which helper supplies "tid" and
' "cid".
Option Explicit On

Imports ElriZa.Services.Logging

Public Module HitBuilder
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("HitBuilder")

#Region " Variables "

    ''' <summary>
    ''' Stays False until the background SetAnalyticsSettings thread reads keepTracking, so every
    ''' Create*Hit call made before that thread finishes is dropped.
    ''' </summary>
    Public IsTrackingEnabled As Boolean = False

    ''' <summary>
    ''' The protocol version and the tracking-ID fields below are set only by SetAnalyticsSettings.
    ''' Any ID whose suffix is inactive stays String.Empty, and the methods that need that ID then
    ''' exit without sending.
    ''' </summary>
    Private GoogleProtocolVersion As String
    Private GoogleAccountTrackingID As String
    Private AllExceptionsTrackingID As String = String.Empty
    Private TestExceptionsTrackingID As String = String.Empty
    Private DesktopTimingTrackingID As String = String.Empty
    Private AllInternalTestID As String = String.Empty
    Private DesktopAUTrackingID As String = String.Empty
    Private DesktopUKTrackingID As String = String.Empty
    Private DesktopUSTrackingID As String = String.Empty
    Private UnknownServerTrackingID As String = String.Empty
    ''' <summary>
    ''' Holds the parsed config only until SetAnalyticsSettings has read it; its Finally block sets
    ''' it back to Nothing.
    ''' </summary>
    Private AnalyticsConfigXML As XElement

#End Region

    ''' <summary>
    ''' Chooses between the file on disk and the embedded default config, then applies the settings
    ''' on a separate thread so the caller is not blocked.
    ''' </summary>
    Public Sub ReadAnalyticsConfigXML()
        Dim CreateCopyOfNewDefaultConfig As Boolean = False
        Dim DefaultAnalyticsConfig As XElement = XElement.Parse(My.Resources.DefaultAnalyticsConfig)

        Try
            If My.FilePaths.AnalyticsConfigXML.Exists Then
                ' When LoadXMLFile returns True the method returns at once, before the version
                ' check and before the settings thread is started, so no tracking IDs are built.
                If Tools.XML.LoadXMLFile(AnalyticsConfigXML, My.FilePaths.AnalyticsConfigXML.FullName, False, 5, True) Then Exit Sub

                'Check the version
                If String.IsNullOrEmpty(AnalyticsConfigXML.<ourVersion>.Value) OrElse
                    AnalyticsConfigXML.<ourVersion>.Value < DefaultAnalyticsConfig.<ourVersion>.Value Then
                    ' A missing ourVersion, or one lower than the embedded default's (compared as
                    ' strings), causes the default to overwrite the file on disk.
                    CreateCopyOfNewDefaultConfig = True
                End If
            End If

            ' The default is also written when the file does not exist. The in-memory config then
            ' becomes the default, so the settings thread always has a document to read.
            If CreateCopyOfNewDefaultConfig OrElse Not My.FilePaths.AnalyticsConfigXML.Exists Then
                Tools.XML.SaveXML(My.FilePaths.AnalyticsConfigXML.FullName, DefaultAnalyticsConfig)
                AnalyticsConfigXML = DefaultAnalyticsConfig
            End If

            Dim setAnalyticsSettingsThread As New Threading.Thread(AddressOf SetAnalyticsSettings)
            setAnalyticsSettingsThread.Start()
        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    Public Sub WriteAnalyticsConfigXMLToDisk(defaultConfig)
    End Sub

#Region " Hit Types "

    ''' <summary>
    ''' Runs once per ReadAnalyticsConfigXML call. It needs AnalyticsConfigXML to be loaded, and it
    ''' clears that field when it finishes, so a second run without a reload finds Nothing and only
    ''' logs an error.
    ''' </summary>
    Private Sub SetAnalyticsSettings()

        Try
            ' If the account element is missing, .Value returns Nothing and ToCharArray throws.
            ' The Catch block logs this, and all tracking IDs stay empty.
            Dim AccountID As Char() = AnalyticsConfigXML.<general>.<account>.Value.ToCharArray()
            ' The account number is stored reversed in the config and is reversed back here; for
            ' example "4321" becomes "1234", which gives the prefix "UA-1234-".
            Array.Reverse(AccountID)
            Dim ReversedAccountID As String = New String(AccountID)

            IsTrackingEnabled = AnalyticsConfigXML.<general>.<keepTracking>.Value.ToBoolean()
            If Not IsTrackingEnabled Then
                _logger.Debug("Google Analytics KeepTracking is off - exiting.")
                Exit Sub
            End If

            GoogleProtocolVersion = AnalyticsConfigXML.<general>.<protocol>.Value
            If String.IsNullOrEmpty(GoogleProtocolVersion) Or
               String.IsNullOrEmpty(ReversedAccountID) Then
                _logger.Debug("The AnalyticsConfig.xml is invalid and loading has failed.")
                Exit Sub
            End If

            ' Each active suffix id is appended to this prefix; for example, with prefix
            ' "UA-1234-" and suffix id "5" the result is "UA-1234-5".
            GoogleAccountTrackingID = "UA-" & ReversedAccountID & "-"

            If AnalyticsConfigXML.<suffixes>.<allTest>.@active.ToBoolean() Then
                AllInternalTestID = String.Concat(
                    GoogleAccountTrackingID, AnalyticsConfigXML.<suffixes>.<allTest>.@id)
            End If

            If AnalyticsConfigXML.<suffixes>.<allExceptions>.@active.ToBoolean() Then
                AllExceptionsTrackingID = String.Concat(
                    GoogleAccountTrackingID, AnalyticsConfigXML.<suffixes>.<allExceptions>.@id)
            End If

            If AnalyticsConfigXML.<suffixes>.<testExceptions>.@active.ToBoolean() Then
                TestExceptionsTrackingID = String.Concat(
                    GoogleAccountTrackingID, AnalyticsConfigXML.<suffixes>.<testExceptions>.@id)
            End If

            If AnalyticsConfigXML.<suffixes>.<desktop>.<timing>.@active.ToBoolean() Then
                DesktopTimingTrackingID = String.Concat(
                    GoogleAccountTrackingID, AnalyticsConfigXML.<suffixes>.<desktop>.<timing>.@id)
            End If

            If AnalyticsConfigXML.<suffixes>.<desktop>.<AU>.@active.ToBoolean() Then
                DesktopAUTrackingID = String.Concat(
                    GoogleAccountTrackingID, AnalyticsConfigXML.<suffixes>.<desktop>.<AU>.@id)
            End If

            If AnalyticsConfigXML.<suffixes>.<desktop>.<UK>.@active.ToBoolean() Then
                DesktopUKTrackingID = String.Concat(
                    GoogleAccountTrackingID, AnalyticsConfigXML.<suffixes>.<desktop>.<UK>.@id)
            End If

            If AnalyticsConfigXML.<suffixes>.<desktop>.<US>.@active.ToBoolean() Then
                DesktopUSTrackingID = String.Concat(
                    GoogleAccountTrackingID, AnalyticsConfigXML.<suffixes>.<desktop>.<US>.@id)
            End If

            If AnalyticsConfigXML.<suffixes>.<unknown>.@active.ToBoolean() Then
                UnknownServerTrackingID = String.Concat(
                    GoogleAccountTrackingID, AnalyticsConfigXML.<suffixes>.<unknown>.@id)
            End If

            _logger.Debug("Google Analytics KeepTracking is on - initialised successfully.")
        Catch ex As Exception
            _logger.Error(ex)
        Finally
            AnalyticsConfigXML = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Sends an event hit for a button action in the current Office host. The hit is skipped when
    ''' tracking is off or when the user's server name contains "test".
    ''' </summary>
    Public Sub CreateAutomationEventHit(
        ByVal eventName As String,
        Optional ByVal outlookType As OutlookObjectType = OutlookObjectType.Unknown,
        Optional outlookObject As Object = Nothing)

        _logger.AddMethodName("CreateAutomationEventHit").ForContext("Event", eventName).Debug("Creating automation event hit")

        Dim HitBuilder As New Dictionary(Of String, String)
        Dim GoogleEventCategoryString As String
        Dim source As LEAPSource = LEAPSource.Unknown

        Try
            If Not IsTrackingEnabled Then Exit Sub
            If UserIsOnTestServer() Then Exit Sub

            ' The host application type decides the event category (ec). Word, Outlook and Excel
            ' also tag the hit with the NordeDor source, which AddUserInfoToDictionary later
            ' writes to cd12.
            Select Case My.AutomationSettings.HostApplication.Type
                Case HostApplicationTypes.MicrosoftWord
                    GoogleEventCategoryString = GoogleEventCategory.Word_Button_Click.ToString
                    source = LEAPSource.NordeDor

                Case HostApplicationTypes.MicrosoftOutlook
                    GoogleEventCategoryString = GoogleEventCategory.Outlook_Button_Click.ToString
                    source = LEAPSource.NordeDor

                Case HostApplicationTypes.MicrosoftExcel
                    GoogleEventCategoryString = GoogleEventCategory.Excel_Button_Click.ToString
                    source = LEAPSource.NordeDor

                Case Else
                    GoogleEventCategoryString = HostApplicationTypes.UnknownApplication
                    source = LEAPSource.Unknown
            End Select

            'Add User Info
            If AddUserInfoToDictionary(source, HitBuilder) Then Exit Sub

            'Add Automation Info
            AddAutomationInfoToDictionary(GoogleHitTypes.event, HitBuilder)

            'Add hit specific info
            HitBuilder.Add("ec", GoogleEventCategoryString)
            ' Spaces in the event action become underscores; for example "Save Document" is sent
            ' as "Save_Document".
            HitBuilder.Add("ea", eventName.Replace(" ", "_"))

            'Build and Send Hit
            BuildAndSendHit(HitBuilder)
        Catch ex As Exception
            _logger.Error(ex)
        Finally
            HitBuilder = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Works like CreateAutomationEventHit, except that the caller supplies the source instead of
    ''' having it derived from the host application.
    ''' </summary>
    Public Sub CreateManualAutomationEventHit(
        ByVal eventName As String,
        ByVal source As LEAPSource)

        _logger.AddMethodName("CreateManualAutomationEventHit").ForContext("Event", eventName).Debug("Creating automation event hit with source")

        Dim HitBuilder As New Dictionary(Of String, String)
        Dim GoogleEventCategoryString As String = String.Empty

        Try
            If Not IsTrackingEnabled Then Exit Sub
            If UserIsOnTestServer() Then Exit Sub

            Select Case My.AutomationSettings.HostApplication.Type
                Case HostApplicationTypes.MicrosoftWord
                    GoogleEventCategoryString = GoogleEventCategory.Word_Button_Click.ToString

                Case HostApplicationTypes.MicrosoftOutlook
                    GoogleEventCategoryString = GoogleEventCategory.Outlook_Button_Click.ToString

                Case HostApplicationTypes.MicrosoftExcel
                    GoogleEventCategoryString = GoogleEventCategory.Excel_Button_Click.ToString

                Case Else
                    GoogleEventCategoryString = HostApplicationTypes.UnknownApplication
            End Select

            'Add User Info
            If AddUserInfoToDictionary(source, HitBuilder) Then Exit Sub

            'Add Automation Info
            AddAutomationInfoToDictionary(GoogleHitTypes.event, HitBuilder)

            'Add hit specific info
            HitBuilder.Add("ec", GoogleEventCategoryString)
            HitBuilder.Add("ea", eventName.Replace(" ", "_"))

            'Build and Send Hit
            BuildAndSendHit(HitBuilder)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends a timing hit whose duration is the stopwatch's elapsed milliseconds. The hit always
    ''' goes to the desktop timing tracking ID and is skipped when that ID is inactive.
    ''' </summary>
    Public Sub CreateTimingEventHit(ByVal stopWatch As Stopwatch, actionName As String, ByVal source As LEAPSource)

        Dim HitBuilder As New Dictionary(Of String, String)
        actionName = actionName.Replace(" ", "_")
        Dim GoogleActionCategoryString As String
        Dim TimingTrackingID As String = UnknownServerTrackingID

        Try
            If stopWatch Is Nothing Then Exit Sub
            If Not IsTrackingEnabled Then Exit Sub
            If UserIsOnTestServer() Then Exit Sub

            'Retrieve the appropriate Action Category
            Select Case My.AutomationSettings.HostApplication.Type
                Case HostApplicationTypes.MicrosoftWord
                    GoogleActionCategoryString = GoogleActionCategory.Word_Action.ToString

                Case HostApplicationTypes.MicrosoftOutlook
                    GoogleActionCategoryString = GoogleActionCategory.Outlook_Action.ToString

                Case HostApplicationTypes.MicrosoftExcel
                    GoogleActionCategoryString = GoogleActionCategory.Excel_Action.ToString

                Case Else
                    GoogleActionCategoryString = GoogleActionCategory.Unknown_Action.ToString
            End Select

            TimingTrackingID = DesktopTimingTrackingID
            ' "tid" is added before AddUserInfoToDictionary runs, so that method sees the key
            ' already present and keeps it. This also means its DoNotSendHit result cannot be True
            ' here, which is why the result is not checked.
            If String.IsNullOrEmpty(TimingTrackingID) Then Exit Sub

            'Add Hit specific info
            HitBuilder.Add("tid", TimingTrackingID)
            HitBuilder.Add("utc", GoogleActionCategoryString)
            HitBuilder.Add("utv", actionName)
            ' For example, a stopwatch that ran for 1.25 seconds gives utt "1250".
            HitBuilder.Add("utt", stopWatch.ElapsedMilliseconds.ToString())

            'Add User Info
            AddUserInfoToDictionary(source, HitBuilder)

            'Add Automation Info
            AddAutomationInfoToDictionary(GoogleHitTypes.timing, HitBuilder)

            'Build and Send Hit
            BuildAndSendHit(HitBuilder)
        Catch ex As Exception
            _logger.Error(ex)
        Finally
            HitBuilder = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reports an exception to the test-exceptions ID when the user is on a test server, and
    ''' otherwise to the all-exceptions ID. Unlike the other hits, it is still sent on a test
    ''' server.
    ''' </summary>
    Public Sub CreateExceptionEventHit(ByVal exception As Exception)
        Dim HitBuilder As New Dictionary(Of String, String)
        Dim strException As String
        Dim strLocation As String
        Dim strSource As String
        Dim source As LEAPSource = LEAPSource.Unknown
        Dim hitSpecificTrackingID As String = String.Empty

        Try
            If exception Is Nothing OrElse
                Not IsTrackingEnabled Then Exit Sub

            'Determine Which ExceptionTrackingID to use and check not empty
            If UserIsOnTestServer() Then
                hitSpecificTrackingID = TestExceptionsTrackingID
            Else
                hitSpecificTrackingID = AllExceptionsTrackingID
            End If
            If String.IsNullOrEmpty(hitSpecificTrackingID) Then Exit Sub
            'Add hit specific info
            HitBuilder.Add("tid", hitSpecificTrackingID)
            source = GetWordSource()
            ' User details are added only when the active Word document reports a known source.
            ' Without them there is no "cid" key, so AddAutomationInfoToDictionary fills it with a
            ' random GUID.
            If source <> LEAPSource.Unknown Then
                'Add User Info
                AddUserInfoToDictionary(source, HitBuilder)
            End If

            strException = exception.Message
            strSource = exception.Source
            strLocation = GetVitalsFromStackTrace(exception.StackTrace)
            HitBuilder.Add("ec", String.Format("EXCEPTION {0}", My.AutomationSettings.Version.ToString))
            HitBuilder.Add("ea", strException)
            ' cd6 holds the shortened location taken from the stack trace, and cd7 holds the
            ' exception's Source.
            HitBuilder.Add("cd6", strLocation)
            HitBuilder.Add("cd7", strSource)

            'Add Automation Info
            AddAutomationInfoToDictionary(GoogleHitTypes.event, HitBuilder)

            'Build and Send Hit
            BuildAndSendHit(HitBuilder)

        Catch ex As Exception
            _logger.Error(ex)
        Finally
            exception = Nothing
            HitBuilder = Nothing
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Adds the user, server and firm dimensions, plus "tid" when the caller has not already set
    ''' it. It returns True only when no tracking ID can be found for the server, and callers treat
    ''' that result as "do not send".
    ''' </summary>
    Private Function AddUserInfoToDictionary(source As LEAPSource, ByRef hitBuilder As Dictionary(Of String, String)) As Boolean
        Dim UserGUID As String = Guid.NewGuid().ToString()
        Dim UserInstance As String = String.Empty
        Dim FirmGUID As String = String.Empty
        Dim serverName As String = String.Empty
        Dim TrackingID As String = UnknownServerTrackingID
        Dim TrackingIdAlreadySet As Boolean = False
        Dim DoNotSendHit As Boolean = False

        Try
            'Determine if the hitbuilder already has a tracking id
            TrackingIdAlreadySet = hitBuilder.ContainsKey("tid")
            'User Info
            UserInstance = My.UserInformation.InstanceGUID.ToString
            UserGUID = My.UserInformation.UserGUID.ToString
            FirmGUID = My.AutomationSettings.FirmGUID.ToString
            ' The server name is lowercased here. Only the fallback text on the next line keeps
            ' its capitals, and GetTrackingID lowercases it again, so it falls through to the
            ' unknown-server ID.
            serverName = Tools.ReturnEnumDescription(My.UserInformation.UserServer).ToLower()

            If serverName = String.Empty Then serverName = "Unable to determine Server"

            hitBuilder.Add("cd1", UserInstance)
            ' GetTrackingID receives the NordeDor source whatever source this method was given;
            ' the source parameter appears only in cd12.
            If Not TrackingIdAlreadySet Then TrackingID = GetTrackingID(LEAPSource.NordeDor, serverName)
            'Check that a tracking id is returned, else exit.
            If Not TrackingIdAlreadySet AndAlso String.IsNullOrEmpty(TrackingID) Then
                DoNotSendHit = True
                ' Exit Try skips the remaining keys. The partly filled dictionary is left as it
                ' is, and the caller stops because of the True return value.
                Exit Try
            End If
            'Add the tracking id if it is has not been set elsewhere
            If Not TrackingIdAlreadySet Then hitBuilder.Add("tid", TrackingID)
            hitBuilder.Add("cid", UserGUID) 'These two lines used to be UserInstance, however when setting up variable one in Google Analytics (to allow us to push user level data) it specifies that the Provided User ID must have low entropy, and instance guid's will have high entropy. For that reason they have been changed to user guid, which is low entropy.
            hitBuilder.Add("uid", UserGUID)
            'cd8 is server name
            hitBuilder.Add("cd8", serverName)
            'cd9 is UserID which is the same UserGUID above
            hitBuilder.Add("cd9", UserGUID)
            ' If an exception occurs anywhere above, the keys already added stay in the
            ' dictionary, the method returns False, and the caller goes on to send the hit.
            hitBuilder.Add("cd10", FirmGUID)
            hitBuilder.Add("cd12", source.ToString())
        Catch ex As Exception
            _logger.Error(ex)
        End Try
        Return DoNotSendHit
    End Function

    ''' <summary>
    ''' Adds the protocol version, hit type, application and Office dimensions. It must run after
    ''' AddUserInfoToDictionary, because it adds "cid" only when that method has not.
    ''' </summary>
    Private Sub AddAutomationInfoToDictionary(hitType As GoogleHitTypes, ByRef hitBuilder As Dictionary(Of String, String))
        Dim OfficeVersionPlusArchitecture As String = My.AutomationSettings.HostApplication.OfficeVersion.ToString() & " " & My.AutomationSettings.HostApplication.OfficeArchitecture.ToString
        ' The value is the current time's ticks at the moment the hit is built, not a value read
        ' from the installation.
        Dim ApplicationInstallDateTicks As String = Date.Now.Ticks.ToString()

        Try
            'The cd values below are custom dimensions set up in Google Analytics.
            'They are referenced as cd1, cd2, etc. rather than dimension1, etc.
            hitBuilder.Add("v", GoogleProtocolVersion)
            hitBuilder.Add("t", hitType.ToString())
            If Not hitBuilder.ContainsKey("cid") Then hitBuilder.Add("cid", Guid.NewGuid.ToString)
            hitBuilder.Add("cd2", My.AutomationSettings.HostApplication.Type.ToString)
            hitBuilder.Add("cd3", OfficeVersionPlusArchitecture)
            hitBuilder.Add("cd4", My.AutomationSettings.Version.ToString())
            hitBuilder.Add("av", My.AutomationSettings.Version.ToString())
            hitBuilder.Add("an", "ElriZa")
            hitBuilder.Add("cd11", My.AutomationSettings.OSFullName)
            hitBuilder.Add("cd13", ApplicationInstallDateTicks)
        Catch ex As Exception
            ' Failures are logged only at Debug level. The keys added before the failure stay in
            ' the dictionary, and the hit is still sent.
            _logger.Debug(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a server name, matched without regard to case, to a tracking ID. For example, "US AWS
    ''' Live" gives DesktopUSTrackingID, and any name not listed keeps UnknownServerTrackingID. The
    ''' result is empty when the matching suffix is inactive.
    ''' </summary>
    Function GetTrackingID(ByVal source As LEAPSource, ByVal server As String) As String
        Dim trackingID As String = UnknownServerTrackingID

        Try
            Select Case server.ToLower
                Case "aws test", "us aws test", "uk aws test"
                    trackingID = AllInternalTestID
                Case "live", "aws liveb"
                    trackingID = DesktopAUTrackingID
                Case "us aws live"
                    trackingID = DesktopUSTrackingID
                Case "uk aws live"
                    trackingID = DesktopUKTrackingID
            End Select

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return trackingID
    End Function

    ''' <summary>
    ''' Returns True when the lowercased description of the user's server contains "test"; for
    ''' example "UK AWS Test" returns True.
    ''' </summary>
    Private Function UserIsOnTestServer() As Boolean
        Dim serverName As String = Nothing
        Dim isOnTestServer As Boolean = False

        Try
            If Not String.IsNullOrEmpty(My.UserInformation.UserServer) Then
                serverName = Tools.ReturnEnumDescription(My.UserInformation.UserServer).ToLower()
            End If

            ' If UserServer is empty, serverName is still Nothing and Contains throws. The
            ' exception is logged, and the method returns False.
            If serverName.Contains("test") Then isOnTestServer = True
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return isOnTestServer

    End Function

    ''' <summary>
    ''' Returns the Source of the active Word document, or Unknown when there is no such document or
    ''' the lookup throws.
    ''' </summary>
    Private Function GetWordSource() As LEAPSource
        Dim ActiveDocumentAsTalveRexument As TalveRexument = Nothing
        Dim source As LEAPSource = LEAPSource.Unknown
        Try
            OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(ActiveDocumentAsTalveRexument, False)
            If ActiveDocumentAsTalveRexument IsNot Nothing Then
                source = ActiveDocumentAsTalveRexument.Source
            End If
        Catch ex As Exception
            _logger.Debug(ex)
        End Try
        Return source
    End Function

    ''' <summary>
    ''' With an Outlook item, the source is read from the wrapped mail or appointment, and tasks
    ''' always map to NordeDor. Without an item, only the task, availability-check and
    ''' contact-export types map to NordeDor. Every other case returns Unknown.
    ''' </summary>
    Private Function GetOutlookSource(ByVal outlookType As OutlookObjectType, outlookObject As Object) As LEAPSource
        Dim source As LEAPSource = LEAPSource.Unknown
        Try
            If Not outlookObject Is Nothing Then
                Select Case outlookType
                    Case OutlookObjectType.PelvaVik
                        Dim leapMail As PelvaVik = Nothing
                        OfficeApplications.Outlook.OutlookMiscellaneous.GetItemFromCollection(outlookObject, leapMail)
                        If Not leapMail Is Nothing Then source = leapMail.Source
                    Case OutlookObjectType.LEAPAppointment
                        Dim leapAppointment As LEAPAppointment = Nothing
                        OfficeApplications.Outlook.OutlookMiscellaneous.GetItemFromCollection(outlookObject, leapAppointment)
                        If Not leapAppointment Is Nothing Then source = leapAppointment.Source
                    Case OutlookObjectType.LEAPTask
                        source = LEAPSource.NordeDor
                End Select
            Else
                Select Case outlookType
                    Case OutlookObjectType.LEAPTask, OutlookObjectType.UniversalCheckAvailability, OutlookObjectType.UniversalContactExport
                        source = LEAPSource.NordeDor
                End Select
            End If
        Catch ex As Exception
            _logger.Debug(ex)
        End Try
        Return source
    End Function

    ''' <summary>
    ''' Excel actions are always attributed to the NordeDor source.
    ''' </summary>
    Private Function GetExcelSource() As LEAPSource
        Return LEAPSource.NordeDor
    End Function

    ''' <summary>
    ''' Keeps the part of the stack trace that starts at the last "in " (the file and line), or at
    ''' the last "at " when there is no " in ". If neither is found, LastIndexOf returns -1 and
    ''' Substring(0) keeps the whole trace.
    ''' </summary>
    Private Function GetVitalsFromStackTrace(ByVal stackTrace As String) As String
        Dim location As String = ""
        Try
            Dim inLocation As Integer = stackTrace.LastIndexOf(" in ")
            If inLocation <> -1 Then
                'VB Project
                location = stackTrace.Substring(inLocation + 1)
            Else
                'C# Project
                inLocation = stackTrace.LastIndexOf(" at ")
                location = stackTrace.Substring(inLocation + 1)
            End If
            'Shorten the string if it is longer than 150 characters
            Dim byteStr As Byte() = System.Text.Encoding.ASCII.GetBytes(location)
            If byteStr.Length > 150 Then
                ' Keeps the last 150 bytes, which is the end of the location that holds the line
                ' number. For example, a 200-byte location is copied from byte 50 through byte
                ' 199.
                Dim startByte As Integer = byteStr.Length - 150
                Dim newByteStr(149) As Byte
                Array.Copy(byteStr, startByte, newByteStr, 0, 150)
                location = System.Text.Encoding.ASCII.GetString(newByteStr)
            End If
        Catch ex As Exception
            ' A Nothing stack trace makes LastIndexOf throw; the error is logged and an empty
            ' string is returned.
            _logger.Error(ex)
        End Try

        Return location
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object. A string longer than 150 ASCII bytes
    ''' is cut to 150 bytes whose last two are dots; for example, a 200-character string becomes its
    ''' first 148 characters followed by "..".
    ''' </summary>
    Private Function TrimStringLength(ByVal aString As String)
        Try
            'Shorten the string if it is longer than 150 characters
            Dim byteStr As Byte() = System.Text.Encoding.ASCII.GetBytes(aString)
            If byteStr.Length > 150 Then
                Dim dotAscIIByte As Byte = 46
                byteStr(148) = dotAscIIByte
                byteStr(149) = dotAscIIByte
                ' Index 150 exists because the array is longer than 150 here. This dot is removed
                ' by the resize on the next line, so only the two dots at 148 and 149 remain.
                byteStr(150) = dotAscIIByte
                Array.Resize(byteStr, 150)
                aString = System.Text.Encoding.ASCII.GetString(byteStr)
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return aString
    End Function

    ''' <summary>
    ''' Joins the entries in the dictionary's enumeration order as key=value pairs separated by
    ''' "&amp;"; for example v=1 and t=event become "v=1&amp;t=event". Values are concatenated
    ''' exactly as stored.
    ''' </summary>
    Private Sub BuildAndSendHit(ByRef hitBuilder As Dictionary(Of String, String))
        Dim sHitPayLoad As String = ""

        Try
            For Each item As KeyValuePair(Of String, String) In hitBuilder
                sHitPayLoad = String.Concat(sHitPayLoad, item.Key, "=", item.Value, "&")
            Next

            'Remove the final ampersand
            sHitPayLoad = sHitPayLoad.Substring(0, sHitPayLoad.Length - 1)

            ' An empty dictionary would make the Substring call above throw, so nothing would be
            ' sent and only an error would be logged.
            SendGoogleAnalyticsHit(sHitPayLoad)
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the payload as a GET request to the Measurement Protocol collect endpoint.
    ''' HttpWebRequest throws a WebException for error statuses, and that exception is logged by the
    ''' Catch block instead of reaching the FAILED branch.
    ''' </summary>
    Private Sub SendGoogleAnalyticsHit(ByVal sHitPayLoad As String)
        Try
            Dim request As Net.HttpWebRequest = Net.WebRequest.Create(String.Concat("https://www.google-analytics.com/collect?", sHitPayLoad))
            request.Method = "GET"
            Dim response As Net.HttpWebResponse = request.GetResponse()
            If response.StatusCode = Net.HttpStatusCode.OK Then
                _logger.AddMethodName("SendGoogleAnalyticsHit").ForContext("Payload", sHitPayLoad).Debug("Successfully SENT")
            Else
                _logger.AddMethodName("SendGoogleAnalyticsHit").ForContext("Payload", sHitPayLoad).Debug("FAILED to send")
            End If
            response.Close()
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

End Module

#Region "GA Enumerators"

''' <summary>
''' Event categories sent as the "ec" value, using the member names as text.
''' </summary>
Public Enum GoogleEventCategory
    Word_Button_Click           'Word Action Button
    Word_Context_Menu_Click     'Word Action Started From Context Menu
    Word_Newsletter_Click       'Workflow Where Newsletters Are Generated
    Word_Learn                  'Word Learn Button
    Word_Specification_Search   'Specification Number Searched From Another App And Recognised
    Outlook_Button_Click        'Outlook Action Button
    Excel_Button_Click          'Excel Action Button
    Desktop_Panel_Icon_Used     'When The Left Panel Is Used
    Desktop_Panel_Action_Used   'Items Invoked From Left Panel
End Enum

''' <summary>
''' Labels for naming the function in an event; none of the hits built above send a label.
''' </summary>
Public Enum GoogleEventLabel
    Function_Name       'Name of function running
End Enum

''' <summary>
''' Timing categories sent as the "utc" value of timing hits, chosen from the host application type.
''' </summary>
Public Enum GoogleActionCategory
    Word_Action
    Outlook_Action
    Excel_Action
    Unknown_Action
End Enum

#End Region
