Imports System.ComponentModel
Imports System.IO
Imports HtmlAgilityPack
Imports ElriZa.Robin
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.SuperDiary
Imports ElriZa.Services.Utils
Imports ElriZa.Utilities
Imports BrilaTro.Modules
Imports BrilaTro.Modules.OfficeApplications.Outlook.OutlookSuperDiary.[Option]
Imports BrilaTro.OfficeApplications
Imports BrilaTro.OfficeApplications.Outlook.OutlookSuperDiary.[Option]
Imports BrilaTro.OfficeApplications.OutlookSuperDiary.[Option]
Imports BrilaTro.[Public]
Imports BrilaTro.SuperDiary
Imports BrilaTro.Tools
Imports BrilaTro.Tools.XML

Namespace OfficeApplications.Outlook.Appointments
Public Module OutlookAppointment

    Public Event EnableDisableToolbar()

    Public ZOOM_ONLINE_MEETING_KEYWORDS() As String = {".zoom", "//zoom"}

    Public TEAMS_ONLINE_MEETING_KEYWORD As String = "https://teams.microsoft.com/l/meetup-join"

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("OutlookAppointment")

    Private m_oActionsInProgress As AppointmentActions

    Public Enum AppointmentActions As Integer
        <Description("Ready")>
        None = 0
        AssignToMatter = 1
        SaveNewTimeEntry = 2
        RemoveFromMatter = 3
        ShowProperties = 4
        ShowContactsDialog = 5
        ShowSubscribersDialog = 6
        ShowAttachCorrespondenceDialog = 7
        ShowViewSubscribersAttendeesDialog = 8
        AddVideoAppointment = 9
        DeleteVideoAppointment = 10
        UpdateVideoAppointment = 11
        ChangeMatter = 12
        ToggleIsBillable = 13
        IsTimeRecordedMatter = 14
        SendToTeams = 15
    End Enum

    Public Enum AppointmentEvents As Integer
        Write = 0
        Send = 1
    End Enum

    Private Enum AppointmentInfo As Integer
        ButtonLabel = 0
        IsMatterBased = 1
        IsBeforePaste = 2
    End Enum

    Public Enum AppointmentResult As Integer
        OutlookAppointment = 0
        SuperdiaryAppointment = 1
    End Enum

    Friend Enum FrontEndActions As Integer
        OpenAppointment = 0
        DeleteAppointment = 1
    End Enum

    Public Function IsNewAppointment(oAppointmentItem As Object) As Boolean

        Dim oSuperDiaryAPIAppointment As SuperDiaryAPIAppointment = Nothing

        Try

            If oAppointmentItem IsNot Nothing AndAlso
               GetItemFromSuperDiaryApiCollection(oAppointmentItem, oSuperDiaryAPIAppointment) = LEAPFunctionResult.Success Then
                Return oSuperDiaryAPIAppointment.IsNew
            End If

        Catch ex As Exception
            _logger.Error(ex)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

        End Try

        Return False

    End Function

    Public Function IsCriticalDateAppointment(oAppointmentItem As Object) As Boolean

        Dim oSuperDiaryAPIAppointment As SuperDiaryAPIAppointment = Nothing

        Try

            If oAppointmentItem IsNot Nothing AndAlso
               GetItemFromSuperDiaryApiCollection(oAppointmentItem, oSuperDiaryAPIAppointment) = LEAPFunctionResult.Success Then

                Return oSuperDiaryAPIAppointment.IsCriticalDateAppointment
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

        End Try

        Return False
    End Function

    Public Property AppointmentActionInProgress(Optional bUpdateStatusText As Boolean = True) As AppointmentActions
        Get
            Return m_oActionsInProgress
        End Get
        Set(Value As AppointmentActions)
            m_oActionsInProgress = Value
            _logger.Debug("ActionInProgress: " & m_oActionsInProgress.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Processes the selected appointment action. (All user initiated actions, e.g. over the ribbon)
    ''' </summary>
    ''' <param name="oAppointmentItem"></param>
    ''' <param name="oAppointmentAction"></param>
    ''' <remarks></remarks>
    Private Sub AppointmentAction(oAppointmentItem As Object, oAppointmentAction As AppointmentActions)

        Try

            If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(oAppointmentItem) Then
                Dim oSuperDiaryAPIAppointment As SuperDiaryAPIAppointment = Nothing

                If TypeOf oAppointmentItem Is SuperDiaryAPIAppointment Then
                    oSuperDiaryAPIAppointment = oAppointmentItem
                Else
                    If oAppointmentItem Is Nothing OrElse
                       GetItemFromSuperDiaryApiCollection(oAppointmentItem, oSuperDiaryAPIAppointment) <> LEAPFunctionResult.Success Then
                        Exit Sub
                    End If
                End If

                ProcessSuperDiaryApiAppointmentAction(oSuperDiaryAPIAppointment, oAppointmentAction)

            Else

                Dim oLEAPAppointment As LEAPAppointment = Nothing
                If oAppointmentItem Is Nothing OrElse
                   GetItemFromCollection(oAppointmentItem, oLEAPAppointment) <> LEAPFunctionResult.Success Then
                    Exit Sub
                End If

                ProcessLeapAppointmentAction(oLEAPAppointment, oAppointmentAction)

            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    Private Sub ProcessSuperDiaryApiAppointmentAction(oSuperDiaryApiAppointment As Object, oAppointmentAction As AppointmentActions)
        Try
            Dim sdAppointment As SuperDiaryAPIAppointment = DirectCast(oSuperDiaryApiAppointment, SuperDiaryAPIAppointment)

            Select Case oAppointmentAction
                Case AppointmentActions.ShowSubscribersDialog
                    sdAppointment.ShowSubscribersDialog()

                Case AppointmentActions.ShowContactsDialog
                    sdAppointment.ShowContactDialog()

                Case AppointmentActions.ShowViewSubscribersAttendeesDialog
                    sdAppointment.ShowSubscribersAndAttendeesDialog()

                Case AppointmentActions.AddVideoAppointment
                    sdAppointment.AddOnlineMeeting()

                Case AppointmentActions.DeleteVideoAppointment
                    sdAppointment.DeleteOnlineMeeting()

                Case AppointmentActions.UpdateVideoAppointment
                    sdAppointment.UpdateOnlineMeeting()

                Case AppointmentActions.RemoveFromMatter
                    sdAppointment.RemoveFromMatter()

                Case AppointmentActions.SaveNewTimeEntry
                    sdAppointment.SaveNewTimeEntry()

                Case AppointmentActions.ToggleIsBillable
                    sdAppointment.ToggleBillable()

                Case AppointmentActions.SendToTeams
                    sdAppointment.SendToTeams()

                Case Else
            End Select

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub ProcessLeapAppointmentAction(oLEAPAppointment As Object, oAppointmentAction As AppointmentActions)
        Try
            Select Case oAppointmentAction
                Case AppointmentActions.AssignToMatter
                    oLEAPAppointment.AssignToMatter()

                Case AppointmentActions.SaveNewTimeEntry
                    oLEAPAppointment.SaveNewTimeEntry()

                Case AppointmentActions.RemoveFromMatter
                    oLEAPAppointment.RemoveFromMatter()

                Case AppointmentActions.ShowProperties
                    ShowObjectProperties(oLEAPAppointment)

                Case AppointmentActions.ShowContactsDialog
                    oLEAPAppointment.ShowContactDialog()

                Case AppointmentActions.AddVideoAppointment
                    oLEAPAppointment.AddOnlineMeeting()

                Case AppointmentActions.DeleteVideoAppointment
                    oLEAPAppointment.DeleteOnlineMeeting()

                Case AppointmentActions.UpdateVideoAppointment
                    oLEAPAppointment.UpdateOnlineMeeting()

                Case AppointmentActions.ToggleIsBillable
                    oLEAPAppointment.ToggleBillable()

                Case AppointmentActions.SendToTeams
                    oLEAPAppointment.SendToTeams()
                Case Else
            End Select

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    ''' Processes the selected appointment action. (All Outlook initiated events, e.g.opening, closing, etc.)
    ''' </summary>
    ''' <param name="oAppointmentItem"></param>
    ''' <param name="oAppointmentEvent"></param>
    ''' <remarks></remarks>
    Private Sub OutlookAppointmentEvent(oAppointmentItem As Object, oAppointmentEvent As OutlookAppointment.AppointmentEvents, Optional ByRef bCancel As Boolean = False)

        Dim oAppointment As LEAPAppointment = Nothing

        Try

            If GetItemFromCollection(oAppointmentItem, oAppointment) <> LEAPFunctionResult.Success Then
                Exit Try
            End If

            Select Case oAppointmentEvent
                'make zoom event appointment update, delete or create
                Case OutlookAppointment.AppointmentEvents.Write
                    UpdateorDeleteZoomAppointment(oAppointment)

                    'Donot save appointment again if changes already saved individually e.g via Assign to matter action.
                    If oAppointment.ByPassWriteEvent(bCancel) = LEAPFunctionResult.Success Then
                        oAppointment.SaveAppointment()
                    End If

                    If oAppointment.AppointmentBeforePaste = True Then
                        oAppointment.CloseAppointment()
                        Outlook.LEAPAppointmentCollection.Remove(oAppointment.AppointmentGUID)
                    End If

                Case Else
            End Select

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    Private Sub AddAppointmentCategory(appt As Microsoft.Office.Interop.Outlook.AppointmentItem, category As String)
        If String.IsNullOrEmpty(appt.Categories) Then
            appt.Categories = category

        ElseIf Not appt.Categories.Contains(category) Then
            appt.Categories = String.Format("{0}, {1}", appt.Categories, category)
        End If
    End Sub

    ''' <summary>
    ''' Handles Superdiary appointment events.
    ''' </summary>
    ''' <param name="oAppointmentItem"></param>
    ''' <param name="oAppointmentEvent"></param>
    ''' <param name="bCancel"></param>
    ''' <remarks>
    '''(declining / saving to matter the appt (do we want both from a feedback perspective?), 
    '''Re schedule sent out, Re schedule received, 
    '''Appointment Removed from Matter (user initiated or RMS initiated))
    '''</remarks>
    Private Sub SuperdiaryAppointmentEvent(oAppointmentItem As Object, oAppointmentEvent As OutlookAppointment.AppointmentEvents, Optional ByRef bCancel As Boolean = False)
        Dim oSuperDiaryAPIAppointment As SuperDiaryAPIAppointment = Nothing

        Try

            If oAppointmentItem Is Nothing OrElse
               GetItemFromSuperDiaryApiCollection(oAppointmentItem, oSuperDiaryAPIAppointment) <> LEAPFunctionResult.Success Then
                Exit Try
            End If

            If oAppointmentItem.MeetingStatus = Microsoft.Office.Interop.Outlook.OlMeetingStatus.olMeetingCanceled Then
                Outlook.SuperDiaryAPIAppointmentCollection.Remove(GetAppointmentCollectionKey(oSuperDiaryAPIAppointment.AppointmentItem))

                Exit Sub
            End If

            If oSuperDiaryAPIAppointment.IsSavedToMatter Or (oSuperDiaryAPIAppointment.IsNew AndAlso Not String.IsNullOrEmpty(oSuperDiaryAPIAppointment.CalendarName)) Then
                TryAssigningSharedAppointmentToMatter(oAppointmentItem, oSuperDiaryAPIAppointment)
            End If

            If oSuperDiaryAPIAppointment.IsRemoved Then
                TryRemoveFromMatter(oSuperDiaryAPIAppointment)
            End If

        Catch ex As Exception
            _logger.Error(ex)
            bCancel = True
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub TryAssigningSharedAppointmentToMatter(appointmentItem As Object, superDiaryAPIAppointment As SuperDiaryAPIAppointment)

        Try
            If String.IsNullOrEmpty(superDiaryAPIAppointment.CalendarName) Then
                Dim calendarName As String = GetSharedCalendarName(appointmentItem)
                If Not calendarName Is String.Empty Then
                    superDiaryAPIAppointment.CalendarName = calendarName
                End If

            End If

            If Not String.IsNullOrEmpty(superDiaryAPIAppointment.CalendarName) Then
                Dim email As String = BrilaTro.SuperDiary.SuperDiary.GetEmail(appointmentItem.GetOrganizer)

                If Not String.IsNullOrEmpty(superDiaryAPIAppointment.AppointmentItem.Location) Then
                    superDiaryAPIAppointment.SetMeetingIdIfTeamsMeeting(superDiaryAPIAppointment.AppointmentItem)
                End If

                BrilaTro.SuperDiary.SuperDiary.PreSaveAppointmentToMatter(
                            email,
                            superDiaryAPIAppointment.CalendarName,
                            appointmentItem.GlobalAppointmentID,
                            superDiaryAPIAppointment.MatterGUID.ToString,
                            superDiaryAPIAppointment.MatterNum,
                            superDiaryAPIAppointment.AppointmentGuid.ToString,
                            superDiaryAPIAppointment.AppointmentTimeZone,
                            appointmentItem.Subject,
                            appointmentItem.StartUTC,
                            appointmentItem.EndUTC,
                            superDiaryAPIAppointment.CriticalDateId,
                            superDiaryAPIAppointment.IsBillable,
                            superDiaryAPIAppointment.OnlineProviderMeetingID)
            End If
        Catch ex As BrilaTroUnableToResolveServerException
            _logger.Error(ex)

            superDiaryAPIAppointment.SendAppointmentXMLToGalnelia(ElriZaActions.AssignAppointmentToMatter)
        End Try

        AddAppointmentCategory(superDiaryAPIAppointment.AppointmentItem, PublicInformation.ApplicationName)

        superDiaryAPIAppointment.RemoveProperty("SD_IsSavedToMatter")

        superDiaryAPIAppointment.SendAddToAppointmentListMessage(ElriZaActions.CreateAppointment)

    End Sub

    Private Sub TryRemoveFromMatter(superDiaryApiAppointment As SuperDiaryAPIAppointment)
        Try
            BrilaTro.SuperDiary.SuperDiary.RemoveAppointmentFromMatter(superDiaryApiAppointment.AppointmentGuid.ToString)
        Catch ex As BrilaTroUnableToResolveServerException
            superDiaryApiAppointment.SendAppointmentXMLToGalnelia(ElriZaActions.RemoveFromMatter)

        Catch ex As BrilaTroNotFoundException
            _logger.Error(ex)
        End Try

        RemoveAppointmentCategory(superDiaryApiAppointment.AppointmentItem, PublicInformation.ApplicationName)
        superDiaryApiAppointment.RemoveProperty("SD_IsRemoved")
        superDiaryApiAppointment.SendAddToAppointmentListMessage(ElriZaActions.RemoveFromMatter)


    End Sub
    ''' <summary>
    ''' Method to update or delete zoom appointment
    ''' </summary>
    ''' <param name="oAppointmentItem"></param>
    ''' <remarks></remarks>
    Private Sub UpdateorDeleteZoomAppointment(oAppointmentItem As Object)

        If Not String.IsNullOrEmpty(CStr(oAppointmentItem.OnlineMeetingID)) Then
            Dim bisZoomAppointmentExisting As Boolean = False
            If Not String.IsNullOrEmpty(oAppointmentItem.AppointmentItem.Location.ToString()) AndAlso
              IsLocationaZoomMeeting(oAppointmentItem.AppointmentItem.Location.ToString()) Then

                bisZoomAppointmentExisting = True
            End If
            If bisZoomAppointmentExisting Then
                'update & re-create
                AppointmentAction(oAppointmentItem.AppointmentItem, AppointmentActions.UpdateVideoAppointment)
            Else
                'delete
                AppointmentAction(oAppointmentItem.AppointmentItem, AppointmentActions.DeleteVideoAppointment)
            End If
        End If
    End Sub
    Public Function AppointmentEvent(oAppointmentItem As Object, oAppointmentEvent As AppointmentEvents, ByRef bCancel As Boolean) As AppointmentResult


        If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(oAppointmentItem) Then
            SuperdiaryAppointmentEvent(oAppointmentItem, AppointmentEvents.Write, bCancel)
        Else
            OutlookAppointmentEvent(oAppointmentItem, AppointmentEvents.Write, bCancel)

        End If

        Return AppointmentResult.OutlookAppointment

    End Function

    Public Sub AddTimeEntry(oAppointmentItem As Object)
        If oAppointmentItem.IsRecurring = True Then
            MsgBox(My.Resources.MessageCannotAssignRecurringAppointments, MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
        Else

            AppointmentAction(oAppointmentItem, AppointmentActions.SaveNewTimeEntry)
        End If
    End Sub

    Public Sub CreateAppointment(oXML As XElement, Optional isMeeting As Boolean = False)

        Try

            If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryXML(oXML) Then
                CreateSDAppointment(oXML, isMeeting)
            Else
                CreateLeapAppointment(oXML, isMeeting)
            End If

        Catch ex As BrilaTroException
            _logger.Error(ex)

            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

    End Sub
    Public Sub CreateAndSaveSDAppointment(oXML As XElement)
        CreateSDAppointment(oXML, isMeeting:=False, saveBeforeOpen:=True)
    End Sub
    Private Sub CreateLeapAppointment(oXML As XElement, Optional isMeeting As Boolean = False)
        Dim bCreateTeamsMeeting As Boolean = False
        Try

            '----------------------------------------------------
            'Create a new appointment item
            Dim oLEAPAppointment As New LEAPAppointment(oXML)

            oLEAPAppointment.IsBillable = TimeTracking.GetAppointmentBillableDefault(oXML)
            oLEAPAppointment.IsTimeTrackerOverridden = oXML.<TimeTrackerOverride>.Value.ToBoolean

            Dim sHTMLBody As String = oXML.<AppointmentInformation>.<Appointment_Body>.Value


            Dim CreateEventFunctionName As String = ElriZaActions.CreateAppointment.ToString() & "FromXML"


            'Set Matter info
            If oXML.<MatterId>.Value.ToGUID <> Guid.Empty Then
                oLEAPAppointment.SetMatterBasedDetail(oXML.<MatterId>.Value.ToGUID)
            End If

            'Once Saved Change the Properties
            For Each oPropertyXML As XElement In oXML.<AppointmentInformation>.Elements()
                If Not String.IsNullOrEmpty(oPropertyXML.Value) Then
                    Select Case UCase(oPropertyXML.Name.ToString)

                        Case UCase("All_Day_Event") ' return string as bool
                            oLEAPAppointment.AppointmentItem.AllDayEvent = oPropertyXML.Value.ToBoolean


                        Case UCase("Busy_Status")
                            oLEAPAppointment.AppointmentItem.BusyStatus = oPropertyXML.Value

                        Case UCase("End_DateTime") ' return string as date time object

                            If Not DateTime.TryParse(oPropertyXML.Value, oLEAPAppointment.AppointmentItem.End) Then
                                'Just set a Date so PLS can be validated (created empty for use with microsoft office)
                                oLEAPAppointment.AppointmentItem.End = Date.Now
                            End If
                        Case UCase("Location")
                            oLEAPAppointment.AppointmentItem.Location = oPropertyXML.Value

                        Case UCase("Reminder_Minutes")
                            oLEAPAppointment.AppointmentItem.ReminderMinutesBeforeStart = oPropertyXML.Value

                        Case UCase("Start_DateTime") ' return string as date time object

                            If Not DateTime.TryParse(oPropertyXML.Value, oLEAPAppointment.AppointmentItem.Start) Then
                                'Just set a Date so PLS can be validated (created empty for use with microsoft office)
                                oLEAPAppointment.AppointmentItem.Start = Date.Now
                            End If
                        Case UCase("Subject")

                            If My.OutlookSettings.IncludeClientNameInSubject AndAlso
                               Not IsNothing(oXML.<AppointmentInformation>.<Client_Name>.FirstOrDefault()) Then
                                oLEAPAppointment.AppointmentItem.Subject =
                                        GetSubjectIncludingClientName(oPropertyXML.Value,
                                                                      oXML.<AppointmentInformation>.<Client_Name>.Value)
                            Else
                                oLEAPAppointment.AppointmentItem.Subject = oPropertyXML.Value

                            End If

                        Case UCase("IsOnline")

                            If oPropertyXML.Value Then
                                If Outlook.OutlookApplication.COMAddIns("TeamsAddin.FastConnect") IsNot Nothing Then
                                    bCreateTeamsMeeting = True
                                Else
                                    System.Windows.Forms.MessageBox.Show("Please install the Microsoft Teams Meeting Add-in.")
                                End If
                            End If
                    End Select
                End If
            Next

            If oXML.<Add_Meeting>.Value IsNot Nothing Then
                If oXML.<Add_Meeting>.Value = "true" Then
                    oLEAPAppointment.AddMeeting = True
                End If
            End If

            If isMeeting Then
                oLEAPAppointment.AppointmentItem.MeetingStatus = Microsoft.Office.Interop.Outlook.OlMeetingStatus.olMeeting

            End If

            DisplayAppointment(oLEAPAppointment, sHTMLBody, bCreateTeamsMeeting)
            CreateEventFunctionName.SendEventUsingSourceToGoogle(oLEAPAppointment.Source)

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    Private Function CreateAppointmentFromNonDefaultCalendar(calendarName As String, ownerEmail As String) As Microsoft.Office.Interop.Outlook.AppointmentItem

        Return ExecuteSharedCalendarFunction(Function(navigationGroup As Microsoft.Office.Interop.Outlook.NavigationGroup) As Microsoft.Office.Interop.Outlook.AppointmentItem

                                                 Dim apptItem As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing

                                                 Dim oNavigationFolders As Microsoft.Office.Interop.Outlook.NavigationFolders = navigationGroup.NavigationFolders()
                                                 For index = 1 To oNavigationFolders.Count
                                                     Dim mapiFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
                                                     Try
                                                         mapiFolder = oNavigationFolders(index).Folder
                                                         If mapiFolder.Name = calendarName Then

                                                             'add new appointment item to folder
                                                             apptItem = mapiFolder.Items.Add(Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem)

                                                             'check if email linked is matched
                                                             Dim emailAddress = Outlook.GetEmailFromAddressEntry(apptItem.GetOrganizer, True)
                                                             If ownerEmail = emailAddress Then
                                                                 Exit For
                                                             Else
                                                                 ElriZa.Services.Utils.ComObjects.Release(apptItem)
                                                                 apptItem = Nothing
                                                             End If
                                                         End If
                                                     Catch ex As Exception
                                                         _logger.Error(ex)
                                                     Finally
                                                         If mapiFolder IsNot Nothing Then
                                                             ElriZa.Services.Utils.ComObjects.Release(mapiFolder)
                                                         End If

                                                     End Try
                                                 Next
                                                 ElriZa.Services.Utils.ComObjects.Release(oNavigationFolders)

                                                 Return apptItem

                                             End Function)


    End Function

    Private Function IsCriticalDateAlreadyAssigned(apptItem As Object, matterId As String, criticalDateId As String) As Boolean

        Dim isAlreadyAssigned As Boolean = False
        Dim matterGuid As New Guid(matterId)

        Try
            If Not String.IsNullOrEmpty(criticalDateId) Then
                If Outlook.OpenCriticalDateAppointments.Count > 0 Then
                    Dim openedCriticalDateAppointment As OpenedCriticalDateAppointment? =
                        (From opencdAppointments In Outlook.OpenCriticalDateAppointments.Values
                         Where opencdAppointments.CriticalDateId = criticalDateId And opencdAppointments.MatterGUID = matterGuid).FirstOrDefault()
                    If openedCriticalDateAppointment IsNot Nothing Then
                        If Not openedCriticalDateAppointment.Value.CriticalDateId Is Nothing Then
                            isAlreadyAssigned = True
                        End If
                    End If
                End If

                If Not isAlreadyAssigned Then
                    Outlook.OpenCriticalDateAppointments.Add(GetAppointmentCollectionKey(apptItem),
                                                             New OpenedCriticalDateAppointment() With {.CriticalDateId = criticalDateId, .MatterGUID = matterGuid})
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex)

        End Try

        Return isAlreadyAssigned

    End Function


    Private Sub CreateSDAppointment(oXML As XElement, Optional isMeeting As Boolean = False, Optional saveBeforeOpen As Boolean = False)
        Dim sOrganiserEmail As String = oXML.<AppointmentInformation>.<Organiser>.<Address>.Value
        Dim sOrganiserName As String = oXML.<AppointmentInformation>.<Organiser>.<Name>.Value
        Dim sCalendarName As String = oXML.<AppointmentInformation>.<CalendarName>.Value
        Dim sCalendarOwnerEmail As String = oXML.<AppointmentInformation>.<CalendarOwnerEmail>.Value
        Dim sHTMLBody As String = oXML.<AppointmentInformation>.<Body>.Value

        If Not String.IsNullOrEmpty(sCalendarName) OrElse BrilaTro.SuperDiary.SuperDiary.IsDefaultMailboxAndLinkedEmailTheSame(sOrganiserEmail, 9) Then
            If BrilaTro.SuperDiary.SuperDiary.SubscribeToNotifications(BrilaTro.SuperDiary.SuperDiary.NotificationSubscriptionType.Event) Then
                Dim bCreateTeamsMeeting As Boolean = False

                Dim oAppointmentItem As Microsoft.Office.Interop.Outlook.AppointmentItem
                If String.IsNullOrEmpty(sCalendarName) Then
                    oAppointmentItem = Outlook.OutlookApplication.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem)
                Else
                    oAppointmentItem = CreateAppointmentFromNonDefaultCalendar(sCalendarName, sCalendarOwnerEmail)
                End If

                If oAppointmentItem Is Nothing Then
                    MsgBox("An error was encountered when trying to create an appointment.", MsgBoxStyle.OkOnly, "Lawdesk")
                    Exit Sub
                End If
                'Normally Back end prevents it from going to Outlook when Crit Date is repeatedly used. But a bug with Outlook intercept triggers occasinally results in
                'folks going to Addappointment function multiple times during server load etc.
                'So to add safety to the system , adding checks in Outlook users will only see an error message if they try to exploit this issue ,
                '.ie use try to use an already assigned CritdateID.
                If IsCriticalDateAlreadyAssigned(oAppointmentItem, oXML.<MatterId>.Value,
                                                 oXML.<CriticalDateId>.Value) Then
                    Outlook.OutlookApplication.ActiveExplorer.Activate()
                    MsgBox("Critical date is already assigned to an appointment.", MsgBoxStyle.OkOnly, "Lawdesk")
                    Exit Sub

                End If

                Dim sdAppointment =
                        New SuperDiaryAPIAppointment(oAppointmentItem,
                                                     oXML.<MatterId>.Value,
                                                     oXML.<MatterNo>.Value,
                                                     oXML.<CriticalDateId>.Value) With {.IsNew = True,
                                                                                        .AppointmentGuid = New Guid(oXML.<AppointmentId>.Value),
                                                                                        .OrganiserStaffId = oXML.<AppointmentInformation>.<Organiser>.<StaffId>.Value}

                sdAppointment.OrganiserName = sOrganiserName

                sdAppointment.OrganiserEmail = sOrganiserEmail

                If (Not String.IsNullOrEmpty(sCalendarName)) Then
                    sdAppointment.CalendarName = sCalendarName
                End If


                sdAppointment.IsBillable = TimeTracking.GetAppointmentBillableDefault(oXML)
                sdAppointment.IsTimeTrackerOverridden = oXML.<TimeTrackerOverride>.Value.ToBoolean


                PopulateSubscribersAndAttendeesListFromFrontend(oXML, sdAppointment)

                PopulateAppointmentWithDataFromFrontend(oXML, sdAppointment, bCreateTeamsMeeting)

                If oXML.<Add_Meeting>.Value IsNot Nothing Then
                    If oXML.<Add_Meeting>.Value = "true" Then
                        sdAppointment.AddMeeting = True
                    End If
                End If

                If Not String.IsNullOrEmpty(oXML.<InstanceGuid>.Value) Then
                    sdAppointment.InstanceGuid = oXML.<InstanceGuid>.Value
                End If

                If isMeeting Or
                   Not String.IsNullOrEmpty(oXML.<RequiredAttendees>.Value) Or
                   IsASuperdiaryMeeting(oXML, sOrganiserName, sOrganiserEmail) Then
                    sdAppointment.AppointmentItem.MeetingStatus = Microsoft.Office.Interop.Outlook.OlMeetingStatus.olMeeting

                End If

                Outlook.SuperDiaryAPIAppointmentCollection.Add(GetAppointmentCollectionKey(sdAppointment.AppointmentItem), sdAppointment)
                If saveBeforeOpen Then
                    sdAppointment._appointmentItem.Save()
                End If

                DisplayAppointment(sdAppointment, sHTMLBody, bCreateTeamsMeeting)
            End If
        End If
    End Sub

    Private Function IsASuperdiaryMeeting(oXML As XElement, ownerName As String, ownerEmail As String) As Boolean
        Dim requiredAttendees = oXML.<AppointmentInformation>?.<RequiredAttendees>.Value

        If String.IsNullOrEmpty(requiredAttendees) Then
            Return False

        End If

        Return requiredAttendees.Contains(",") OrElse Not (requiredAttendees = ownerName Or requiredAttendees = ownerEmail)

    End Function

    Private Sub DisplayAppointment(oLEAPAppointment As Object, htmlBody As String, Optional createTeamsMeeting As Boolean = False)
        On Error Resume Next
        oLEAPAppointment.AppointmentItem.Display()
        oLEAPAppointment.DateOpened = Date.Now
        If createTeamsMeeting Then
            ExecuteAddIn("Teams Meeting")
        End If
        If oLEAPAppointment.AddMeeting Then
            oLEAPAppointment.AddOnlineMeeting()
            RaiseEvent EnableDisableToolbar()
        End If
        SetBody(htmlBody, oLEAPAppointment.AppointmentItem)

    End Sub
    Public Sub SetBody(htmlBody As String, appointmentItem As Microsoft.Office.Interop.Outlook.AppointmentItem)
        Dim imageContentId As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001E"
        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem
        If Not String.IsNullOrEmpty(htmlBody) Then
            Dim htmlAgiliyDocument = New HtmlDocument
            htmlAgiliyDocument.LoadHtml(htmlBody)
            oMailItem = Outlook.OutlookApplication.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            Try
                oMailItem.BodyFormat = Microsoft.Office.Interop.Outlook.OlBodyFormat.olFormatHTML

                Dim images As HtmlNodeCollection = htmlAgiliyDocument.DocumentNode.SelectNodes("//*[@data-imagetype='AttachmentByCid']")

                If Not images Is Nothing Then
                    StatusForm.StatusFormShow("Loading content...Please wait.")

                    Dim attachmentCount As Integer = 1
                    For Each image As HtmlNode In images
                        Dim imageSrcString As String
                        imageSrcString = image.Attributes("src").Value
                        Dim contentId As String = image.Attributes("id").Value
                        If imageSrcString.Contains(",") Then
                            Dim base64 As String = imageSrcString.Split(","c)(1)
                            image.Attributes("src").Value = String.Format("cid:{0}", contentId)
                            image.Attributes.Remove(image.Attributes("originalSrc"))
                            image.Attributes.Remove(image.Attributes("data-imagetype"))
                            Dim theImage = ConvertBase64ToImage(base64)
                            Dim filePath As String = Path.GetTempPath()
                            filePath = Path.Combine(filePath, Path.GetFileName(contentId) + ".jpg")
                            theImage.Save(filePath)
                            oMailItem.Attachments.Add(filePath, Microsoft.Office.Interop.Outlook.OlAttachmentType.olByValue, 0, Type.Missing)
                            oMailItem.Attachments.Item(attachmentCount).PropertyAccessor.SetProperty(imageContentId, contentId)

                        End If
                        attachmentCount += 1
                    Next

                    oMailItem.HTMLBody = htmlAgiliyDocument.DocumentNode.OuterHtml
                Else
                    oMailItem.HTMLBody = htmlBody
                End If

                oMailItem.GetInspector.WordEditor.Range().FormattedText.Copy()
                appointmentItem.GetInspector.WordEditor.Range().FormattedText.Paste()
            Catch ex As Exception
                _logger.Error(ex)

                oMailItem.HTMLBody = htmlBody
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            Finally
                StatusForm.StatusFormHide()
                ElriZa.Services.Utils.ComObjects.Release(oMailItem)


            End Try
        End If

    End Sub

    Public Function ConvertBase64ToImage(base64 As String) As Image
        Dim converter As ImageConverter = New ImageConverter()

        Return DirectCast(converter.ConvertFrom(Convert.FromBase64String(base64)), Bitmap)
    End Function
    Private Sub SaveByteArrayAsImage(fullOutputPath As String, base64String As String)

        Dim bytes As Byte() = Convert.FromBase64String(base64String)

        Dim image1 As Image
        Using ms As New MemoryStream(bytes)
            image1 = Image.FromStream(ms)
        End Using

        ' Save image to fullOutputPath: e.g. "C:\Images\output.gif"
        image1.Save(fullOutputPath, Imaging.ImageFormat.Png)

    End Sub
    Friend Sub DeleteAppointment(oXML As XElement)

        FrontEndAction(oXML, FrontEndActions.DeleteAppointment)

    End Sub

    Friend Sub FrontEndAction(oXML As XElement, oAction As FrontEndActions)
        Dim oAppointment As Object = Nothing

        Try
            If CaptureAppointment(oXML, oAppointment) = LEAPFunctionResult.Failure Then
                If BrilaTro.SuperDiary.SuperDiary.IsFirmUsingSuperDiary() Then
                    ConvertToSuperDiary(oXML)
                End If

                Exit Try

            End If

            Select Case oAction

                '-------------------------------------------------------
                Case FrontEndActions.OpenAppointment

                    oAppointment.Display()

                    '-------------------------------------------------------
                Case FrontEndActions.DeleteAppointment

                    oAppointment.Delete()
                    '-------------------------------------------------------

            End Select

        Catch ex As Exception
            _logger.Error(ex)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try


    End Sub

    Private Sub ConvertToSuperDiary(oXML As XElement)

        Dim sCurrentStaffId As String = My.AutomationSettings.UserGuid.ToString
        Dim sLinkedOwnerStaffId As String = oXML.<LinkedOwner>?.<UserId>?.Value


        If sCurrentStaffId = sLinkedOwnerStaffId Then

            Dim windowWrapper As New Win32Window(Outlook.OutlookApplication.ActiveExplorer)
            With Outlook.OutlookApplication.ActiveExplorer
                Outlook.OutlookApplication.ActiveExplorer.Activate()
            End With

            Dim iResult As Integer = MessageBox.Show(windowWrapper, "This appointment could not be found. Would you like to create it now?", My.AutomationSettings.ApplicationName, MessageBoxButtons.YesNo, MessageBoxIcon.Information)

            If iResult = DialogResult.Yes Then

                CreateAndSaveSDAppointment(OutlookLeapMarkup.OpenAndSaveAppointmentXML(oXML))

            End If

        End If

    End Sub

    Private Function CaptureAppointment(oXML As XElement, ByRef oAppointment As Object) As LEAPFunctionResult

        Dim oFunctionReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
        oAppointment = Nothing

        If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryXML(oXML) Then
            Return LEAPFunctionResult.Failure
        End If

        Dim oLEAPAppointment As LEAPAppointment

        Dim oApplication As Object = Nothing
        Dim oCurrentCalendarFolder As Object

        Dim bFoundFieldWithCalendarGUID As Boolean = False

        Try

            '----------------------------------------------------
            'Lets try to capture the appointment 
            If String.IsNullOrEmpty(oXML.<Appointment_Outlook_GUID>.Value) Or
               String.IsNullOrEmpty(oXML.<Appointment_Calendar_GUID>.Value) Then
                Throw New BrilaTroException("No Outlook ID has been passed which means we can't complete the action.")

            End If

            oApplication = Outlook.OutlookApplication.Session


            For Each oCurrentCalendarFolder In oApplication.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar).Parent.Folders

                If oXML.<Appointment_Calendar_GUID>.Value = oCurrentCalendarFolder.EntryID.ToString Then
                    bFoundFieldWithCalendarGUID = True

                    Exit For

                End If

            Next
            Try
                oAppointment = oApplication.GetItemFromID(oXML.<Appointment_Outlook_GUID>.Value)
            Catch ex As Exception When ex.HResult <> -2147221233 'appointment not found goes to the handling below
                _logger.Error(ex)

            End Try
            '----------------------------------------------------
            If Not IsNothing(oAppointment) Then
                oLEAPAppointment = New LEAPAppointment(oAppointment)

                'Save a Callback item for later
                If Not IsNothing(oXML.<CallBack>.FirstOrDefault) Then
                    oLEAPAppointment.CallBack = oXML.<CallBack>.FirstOrDefault
                End If

                oLEAPAppointment = Nothing
                oFunctionReturn = LEAPFunctionResult.Success

            End If
        Catch ex As System.Runtime.InteropServices.COMException
            _logger.Error(ex)

            If ex.ErrorCode = -2147221233 Then 'appointment not found
                If bFoundFieldWithCalendarGUID Then
                    OutlookLeapMarkup.WriteAppointmentNotFoundXML(oXML)
                End If
            Else
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oApplication = Nothing
        End Try

        Return oFunctionReturn

    End Function

    Private Sub OpenSuperDiaryAppointmentFromFrontEnd(oXML As XElement)

        Dim oAppointment As Object = Nothing

        Try

            oAppointment = CaptureAppointmentViaRedemption(oXML)
            If IsNothing(oAppointment) Then Exit Try

            Dim sdAppointment As New SuperDiaryAPIAppointment(oAppointment, oXML.<MatterId>.Value,
                oXML.<MatterNo>.Value, oXML.<CriticalDateId>.Value)

            If Outlook.SuperDiaryAPIAppointmentCollection.ContainsKey(sdAppointment._appointmentItem.GlobalAppointmentID) Then
                Outlook.SuperDiaryAPIAppointmentCollection.Item(sdAppointment._appointmentItem.GlobalAppointmentID) = sdAppointment
            Else
                Outlook.SuperDiaryAPIAppointmentCollection.Add(sdAppointment._appointmentItem.GlobalAppointmentID, sdAppointment)
            End If

            sdAppointment.IsNew = False

            sdAppointment.MatterGUID = New Guid(oXML.<Appointment>.<MatterId>.Value)
            sdAppointment.AppointmentGuid = New Guid(oXML.<AppointmentId>.Value)
            sdAppointment.OrganiserStaffId = oXML.<Appointment>.<Organiser>.<StaffId>.Value

            'reset the save using super diary flag so that save to matter commandbutton becomes visible (in superdiary form) 'metasd-4147
            sdAppointment.SaveUsingSuperDiary = True

            If Not String.IsNullOrEmpty(oXML.<AppointmentInformation>.<CalendarName>.Value) Then
                sdAppointment.CalendarName = oXML.<AppointmentInformation>.<CalendarName>.Value
            End If

            PopulateSubscribersAndAttendeesListFromFrontend(oXML, sdAppointment)

            oAppointment.Display()

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    Private Function PopulateSubscribersAndAttendeesListFromFrontend(oXML As XElement, ByRef sdAppointment As SuperDiaryAPIAppointment)

        If oXML.<AppointmentInformation>.<Attendees>.Nodes.Any Then
            For Each oSubscriberXML In oXML.<AppointmentInformation>.<Attendees>.Elements()
                If String.IsNullOrEmpty(oSubscriberXML.<StaffId>.Value) Then 'attendee
                    Dim oAttendee As New ElriZa.Services.SuperDiary.EmailAddress
                    oAttendee.StaffId = oSubscriberXML.<StaffId>.Value
                    oAttendee.Name = oSubscriberXML.<Name>.Value
                    oAttendee.Address = oSubscriberXML.<UserId>.Value
                    sdAppointment.Attendees.Add(oAttendee)
                Else 'subscriber
                    Dim oSubscriber As New ElriZa.Services.SuperDiary.EmailAddress
                    oSubscriber.StaffId = oSubscriberXML.<StaffId>.Value
                    oSubscriber.Name = oSubscriberXML.<Name>.Value
                    oSubscriber.Address = oSubscriberXML.<UserId>.Value
                    sdAppointment.Subscribers.Add(oSubscriber)
                End If
            Next
        End If


    End Function

    Private Sub PopulateAppointmentWithDataFromFrontend(oXML As XElement, ByRef sdAppointment As SuperDiaryAPIAppointment, ByRef createTeamsMeeting As Boolean)

        Dim oAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem = sdAppointment._appointmentItem
        Dim oTimeZones As Microsoft.Office.Interop.Outlook.TimeZones = Outlook.OutlookApplication.TimeZones
        'Once Saved Change the Properties
        If oXML.<AppointmentInformation>.Nodes.Any Then
            For Each oPropertyXML In oXML.<AppointmentInformation>.Descendants()
                If Not String.IsNullOrEmpty(oPropertyXML.Value) Then
                    Select Case oPropertyXML.Name
                        Case "Subject"
                            oAppointment.Subject = oPropertyXML.Value
                        Case "Location"
                            If oPropertyXML.Value Is Nothing Then
                                oAppointment.Location = ""
                            Else
                                oAppointment.Location = oPropertyXML.Value
                            End If
                        Case "Reminder"
                            Dim iReminder As Integer = Convert.ToInt32(oPropertyXML.Value)
                            If iReminder > 0 Then
                                oAppointment.ReminderMinutesBeforeStart = iReminder
                                oAppointment.ReminderSet = True
                            Else
                                oAppointment.ReminderSet = False
                            End If
                        Case "AllDayEvent"
                            oAppointment.AllDayEvent = oPropertyXML.Value
                        Case "Timezone"
                            Dim newTimeZone = oTimeZones.Item(oPropertyXML.Value)
                            oAppointment.StartTimeZone = newTimeZone
                            oAppointment.EndTimeZone = newTimeZone
                        Case "Importance"
                            oAppointment.Importance = Convert.ToInt32(oPropertyXML.Value)
                        Case "StartDate", "Start_DateTime" ' These values should come in UTC from Firms 
                            oAppointment.Start = Convert.ToDateTime(oPropertyXML.Value)

                        Case "EndDate", "End_DateTime"
                            oAppointment.End = Convert.ToDateTime(oPropertyXML.Value)
                        Case "Attachments" ' Attachements through Front end - 
                            AddAttachmentsFromFrontEnd(oPropertyXML, oAppointment)
                        Case "InstanceGuid"
                            sdAppointment.InstanceGuid = oPropertyXML.Value
                        Case "IsOnline"
                            If oPropertyXML.Value Then
                                If Outlook.OutlookApplication.COMAddIns("TeamsAddin.FastConnect") IsNot Nothing Then
                                    createTeamsMeeting = True
                                Else
                                    System.Windows.Forms.MessageBox.Show("Please install the Microsoft Teams Meeting Add-in.")
                                End If
                            End If
                        Case "RequiredAttendees"  '' prioritize front end data for appointment has been created from
                            oAppointment.RequiredAttendees = GetAttendeeString(oPropertyXML.Value)
                        Case "OptionalAttendees"
                            oAppointment.OptionalAttendees = GetAttendeeString(oPropertyXML.Value)
                    End Select
                End If
            Next
        End If

        If String.IsNullOrEmpty(oXML.<AppointmentInformation>.<End_DateTime>.Value) AndAlso
            Not String.IsNullOrEmpty(oXML.<AppointmentInformation>.<AllDayEvent>.Value) AndAlso
            oXML.<AppointmentInformation>.<AllDayEvent>.Value = "true" Then

            Dim startDate As DateTime = oAppointment.Start.Date
            Dim endDate As DateTime = startDate.AddHours(23).AddMinutes(59)
            oAppointment.Start = startDate
            oAppointment.End = endDate

        End If

        ' This should only be done for Webapp superdiary appointments
        ' As we are not using AutoCAT in some cases (text contacts list) , there is risk of duplicate IDs. Therefore,
        ' not sending isrequired=true will not update the New appts recipients list from front end
        If sdAppointment.IsNew Then
            For Each subscriber In sdAppointment.Attendees
                oAppointment.Recipients.Add(subscriber.Address)
            Next
        End If

    End Sub

    Private Function GetAttendeeString(attendees As String) As String
        Dim attendeeArray() As String = attendees.Split(","c)

        Dim validEmails As New List(Of String)()

        For Each email As String In attendeeArray

            If IsValidEmail(email) Then
                validEmails.Add(email)
            End If
        Next

        If validEmails.Count <= 0 Then
            Return Nothing
        End If

        Return String.Join(";", validEmails)
    End Function

    Private Function IsValidEmail(email As String) As Boolean
        Dim processedEmail = email.Trim()

        If processedEmail.EndsWith(".") Then
            Return False
        End If
        Try
            Dim address As New System.Net.Mail.MailAddress(email)
            Return address.Address = processedEmail
        Catch ex As Exception
            _logger.Error(ex)

            Return False
        End Try
    End Function

    Private Function AddAttachmentsFromFrontEnd(oXML As XElement, ByRef oAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem)

        ' - Process for front end attachments
        ' - XML file contains file path and 'R' and 'A' Rows. 'R' row is for delete and 'A' row is to add. 
        ' sample XML row below
        '<File><FilePath>c:\DBase\logo.gif</FilePath><Action>A</Action><ID>0</ID><Name>logo.gif</Name></File>
        For Each fileXml As XElement In oXML.Elements()

            If Not (fileXml.<FilePath>.Value = "") Then
                oAppointment.Attachments.Add(fileXml.<FilePath>.Value,,, fileXml.<Name>.Value)
            End If

        Next

    End Function

    Private Function GetRdoAppointmentFromSharedCalendar(globalAppointmentID As String, sharedCalendarName As String) As Object
        Return ExecuteSharedCalendarFunction(Function(navigationGroup As Microsoft.Office.Interop.Outlook.NavigationGroup) As Object

                                                 Dim rdoAppointments As Object = Nothing

                                                 Dim navigationFolders As Microsoft.Office.Interop.Outlook.NavigationFolders = navigationGroup.NavigationFolders()
                                                 For index = 1 To navigationFolders.Count
                                                     Dim mapiFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
                                                     Try
                                                         mapiFolder = navigationFolders(index).Folder
                                                         If mapiFolder.Name = sharedCalendarName Then

                                                             rdoAppointments = Outlook.RDOSession.GetRDOObjectFromOutlookObject(mapiFolder).Items.Find(String.Format("SELECT EntryID FROM Folder WHERE GlobalAppointmentID = '{0}'", If(globalAppointmentID, String.Empty).Replace("'", "''")))

                                                         End If
                                                     Catch ex As Exception
                                                         _logger.Error(ex)
                                                     Finally
                                                         If mapiFolder IsNot Nothing Then
                                                             ElriZa.Services.Utils.ComObjects.Release(mapiFolder)
                                                         End If
                                                     End Try
                                                 Next
                                                 ElriZa.Services.Utils.ComObjects.Release(navigationFolders)

                                                 Return rdoAppointments

                                             End Function)
    End Function

    Private Function GetRdoAppointmentFromDefaultCalendar(globalAppointmentID As String) As Object
        Return Outlook.RDOSession.GetDefaultFolder(olFolderCalendar).Items.Find(String.Format("SELECT EntryID FROM Folder WHERE GlobalAppointmentID = '{0}'", If(globalAppointmentID, String.Empty).Replace("'", "''")))
    End Function

    Public Function CaptureAppointmentViaRedemption(oXML As XElement) As Microsoft.Office.Interop.Outlook.AppointmentItem

        Dim elapsedTime As Single
        Dim outlookGlobalID = String.Empty
        Dim entryId = String.Empty
        Dim oAppointmentItem = Nothing

        Try

            If String.IsNullOrEmpty(oXML.<GlobalAppointmentID>.Value) Then
                _logger.Debug("No GlobalAppointmentId provided from Front end")
                Throw New BrilaTroException("The appointment cannot be opened, no Outlook Appointment ID has been provided")

            End If
            Dim start As DateTime = Now

            Do
                outlookGlobalID = oXML.<GlobalAppointmentID>.Value
                ' Try retrieving rdoAppintment from shared calendar if sharedCalendarName exist in the xml otherwise check default calendar 
                Dim sharedCalenarName = oXML.<Appointment>.<Calendar>.<CalendarName>.Value
                Dim rdoAppointment = Nothing
                If Not String.IsNullOrEmpty(sharedCalenarName) Then
                    rdoAppointment = GetRdoAppointmentFromSharedCalendar(outlookGlobalID, sharedCalenarName)
                Else
                    rdoAppointment = GetRdoAppointmentFromDefaultCalendar(outlookGlobalID)
                End If

                If IsNothing(rdoAppointment) Then
                    elapsedTime = DateDiff("s", start, Now)
                    If elapsedTime > 20 Then
                        Exit Do
                    End If
                Else

                    'we are trying to get the entryId of the recurrence appointment from globalAppointmentID as RDO uses entryIds
                    'as identifier to get the Occurence
                    entryId = rdoAppointment.EntryID
                    'Using this entryId, get the recurring appointment occurence using Interop
                    oAppointmentItem = Outlook.OutlookApplication.Session.GetItemFromID(entryId)

                    If IsNothing(oAppointmentItem) Then
                        elapsedTime = DateDiff("s", start, Now)
                        If elapsedTime > 20 Then
                            Exit Do
                        End If
                    Else
                        _logger.Debug($"Time taken to retrieve appointment: {elapsedTime}")
                        Exit Do
                    End If
                End If


                Threading.Thread.Sleep(500)

            Loop

            If IsNothing(oAppointmentItem) Then
                _logger.Debug($"The AppointmentItem was not found using Interop for EntryId: {entryId}")
                MessageBox.Show("The appointment cannot be found in the default outlook calendar.", PublicInformation.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Exit Try
            End If
            _logger.Debug($"Successfully found the AppointmentItem with EntryId: {entryId}")

        Catch ex As System.Runtime.InteropServices.COMException
            _logger.Error(ex)

            If ex.ErrorCode = -2147221233 Then 'appointment not found
                OutlookLeapMarkup.WriteAppointmentNotFoundXML(oXML)
            Else
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End If
        Catch ex As BrilaTroException
            _logger.Error(ex)
            ErrorHandlerUtils.ShowExpectedError(ex, PublicInformation.ApplicationName)

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return oAppointmentItem

    End Function
    Public Function GetAppointmentButtonLabel(oAppointmentItem As Object,
                                              isSuperDiaryItem As Boolean,
                                              resourceSet As System.Resources.ResourceSet,
                                              defaultResourceSet As System.Resources.ResourceSet) As String

        Dim toReturn As String
        Dim defaultButtonLabel = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("DefaultSaveToMatter_Label", resourceSet, defaultResourceSet)
        If isSuperDiaryItem Then
            toReturn = GetSuperdiaryAppointmentInfo(oAppointmentItem, AppointmentInfo.ButtonLabel, defaultButtonLabel, resourceSet, defaultResourceSet)
        Else
            toReturn = GetAppointmentInfo(oAppointmentItem, AppointmentInfo.ButtonLabel, defaultButtonLabel, resourceSet, defaultResourceSet)

        End If

        Return toReturn

    End Function
    Private Function GetAppointmentInfo(oAppointmentItem As Object, oInfoRequested As AppointmentInfo, oDefaultResult As Object, Optional resourceSet As System.Resources.ResourceSet = Nothing, Optional defaultResourceSet As System.Resources.ResourceSet = Nothing) As Object

        Dim oLEAPAppointment As LEAPAppointment = Nothing
        Dim oReturnVariant As Object

        oReturnVariant = oDefaultResult

        Try

            If GetItemFromCollection(oAppointmentItem, oLEAPAppointment) <> LEAPFunctionResult.Success Then

                Exit Try
            End If

            With oLEAPAppointment

                Select Case oInfoRequested
                    Case AppointmentInfo.ButtonLabel
                        'Add Label based on Appointment Matter Status

                        oReturnVariant = BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.GetAssignToMatterButtonLabel(resourceSet, defaultResourceSet, .IsMatterBased, .MatterFileNumber)

                    Case AppointmentInfo.IsMatterBased
                        oReturnVariant = .IsMatterBased


                    Case AppointmentInfo.IsBeforePaste
                        oReturnVariant = .AppointmentBeforePaste
                End Select

            End With



        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return oReturnVariant

    End Function
    Public Function IsAppointmentBeforePaste(oAppointmentItem As Object) As Boolean
        Return GetAppointmentInfo(oAppointmentItem, AppointmentInfo.IsBeforePaste, False)

    End Function
    Public Function IsAppointmentMatterBased(oAppointmentItem As Object) As Boolean
        Dim toReturn As Boolean
        If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(oAppointmentItem) Then
            toReturn = GetSuperdiaryAppointmentInfo(oAppointmentItem, AppointmentInfo.IsMatterBased, False)
        Else
            toReturn = GetAppointmentInfo(oAppointmentItem, AppointmentInfo.IsMatterBased, False)


        End If

        Return toReturn

    End Function

    Private m_bIsTeamsEnabled As Boolean = False

    Public Property IsTeamsEnabled As Boolean
        Get
            Return m_bIsTeamsEnabled
        End Get
        Set(value As Boolean)
            m_bIsTeamsEnabled = value
        End Set
    End Property

    Public Sub OpenAppointment(oXML As XElement)
        If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryXML(oXML) Then
            OpenSuperDiaryAppointmentFromFrontEnd(oXML)
        Else
            FrontEndAction(oXML, FrontEndActions.OpenAppointment)
        End If
        IsTeamsEnabled = ReturnValueFromNode(oXML, "MicrosoftTeamsEnabled", "").ToBoolean()

    End Sub
    Public Sub RefreshAppointments(oXML As XElement)

        Dim oAppointment As Object = Nothing

        Try

            For Each oAppointmentXML As XElement In oXML.<Appointments>.<Appointment>
                If CaptureAppointment(oAppointmentXML, oAppointment) <> LEAPFunctionResult.Failure Then

                    If oAppointmentXML.<Last_Modification_Time>.Value <> oAppointment.LastModificationTime.ToString Then
                        PerformSave(oAppointmentXML, oAppointment, True)
                    End If

                End If

            Next


        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try


    End Sub

    Private Sub PerformSave(oXml As XElement, Optional oAppointment As Object = Nothing, Optional bSaveAppointmentItem As Boolean = False)

        Dim oAppointment2 As LEAPAppointment = Nothing

        Try

            oAppointment2 = New LEAPAppointment(oAppointment)

            'Save a Callback item for later
            If Not IsNothing(oXml.<CallBack>.FirstOrDefault) Then
                oAppointment2.CallBack = oXml.<CallBack>.FirstOrDefault
            End If

            oAppointment2.SaveAppointment(bSaveAppointmentItem)

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oAppointment2 = Nothing

        End Try

    End Sub


    Public Sub ChangeAppointment(oXML As XElement)

        If Not BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryXML(oXML) Then
            Dim oAppointment As Object = Nothing

            Dim oAppointment2 As LEAPAppointment = Nothing

            Try

                If (Not CaptureAppointment(oXML, oAppointment) = LEAPFunctionResult.Failure) Then

                    oAppointment2 = New LEAPAppointment(oAppointment)

                    SendEventUsingSourceToGoogle("ChangeAppointmetFromXML", oAppointment2.Source)

                    oAppointment2.CallBack = Nothing

                    If oXML.<CriticalDateId>.Count = 1 Then
                        If oXML.<CriticalDateId>.Value.ToString = "0" Then
                            oAppointment2.CriticalDateID = String.Empty

                            oAppointment2 = Nothing

                        End If

                    Else
                        oAppointment.Start = _
                        FormatDateTime(oXML.<AppointmentInformation>.<Start_DateTime>.Value, DateFormat.ShortDate) & " " &
                        FormatDateTime(oXML.<AppointmentInformation>.<Start_DateTime>.Value, DateFormat.ShortTime)

                        oAppointment.End = _
                        FormatDateTime(oXML.<AppointmentInformation>.<End_DateTime>.Value, DateFormat.ShortDate) & " " &
                        FormatDateTime(oXML.<AppointmentInformation>.<End_DateTime>.Value, DateFormat.ShortTime)

                    End If

                    PerformSave(oXML, oAppointment, True)

                    If oAppointment.MeetingStatus = Microsoft.Office.Interop.Outlook.OlMeetingStatus.olMeeting Then
                        oAppointment.Send()

                    End If

                End If


            Catch ex As Exception
                Outlook.OutlookApplication.ActiveExplorer.Activate()

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            Finally
                oAppointment2 = Nothing
            End Try

        End If

    End Sub

    Public Sub RemoveFromMatter(oAppointmentItem As Object)
        AppointmentAction(oAppointmentItem, AppointmentActions.RemoveFromMatter)

    End Sub

    Public Sub ShowAppointmentProperties(oAppointmentItem As Object)
        AppointmentAction(oAppointmentItem, AppointmentActions.ShowProperties)

    End Sub

    Public Sub ShowMatterContactsInDialog(oAppointmentItem As Object)
        AppointmentAction(oAppointmentItem, AppointmentActions.ShowContactsDialog)
    End Sub

    Public Sub ShowSubscribersDialog(oAppointmentItem As Object)
        AppointmentAction(oAppointmentItem, AppointmentActions.ShowSubscribersDialog)
    End Sub

    Public Sub ShowAttachmentCorrespondenceDialog(oAppointmentItem As Object)
        AppointmentAction(oAppointmentItem, AppointmentActions.ShowAttachCorrespondenceDialog)
    End Sub

    Public Sub ShowViewSubscribersAttendeesDialog(oAppointmentItem As Object)
        AppointmentAction(oAppointmentItem, AppointmentActions.ShowViewSubscribersAttendeesDialog)
    End Sub

    Public Sub AddVideoAppointment(oAppointmentItem As Object)
        If oAppointmentItem.IsRecurring = True Then
            MsgBox(My.Resources.MessageCannotAssignRecurringAppointments, MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
        Else
            AppointmentAction(oAppointmentItem, AppointmentActions.AddVideoAppointment)
        End If
    End Sub

    Public Sub CreateMeeting(oXML As XElement)
        CreateAppointment(oXML, True)
    End Sub

    Public Sub DeleteVideoAppointment(oAppointmentItem As Object)
        If oAppointmentItem.IsRecurring = True Then
            MsgBox(My.Resources.MessageCannotAssignRecurringAppointments, MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
        Else
            AppointmentAction(oAppointmentItem, AppointmentActions.DeleteVideoAppointment)
        End If
    End Sub

    Private Function IsAppointmentMeetingInfoExisting(oAppointmentItem As Object) As Boolean

        Return Not String.IsNullOrEmpty(CStr(oAppointmentItem.Location)) AndAlso
              IsLocationaZoomMeeting(oAppointmentItem.Location.ToString())

    End Function

    Public Function IsAppointmentMeetingCreated(oAppointmentItem As Object) As Boolean
        Return IsAppointmentMeetingInfoExisting(oAppointmentItem)
    End Function

    Public Function IsMeetingCreating(oAppointmentItem As Object) As Boolean

        Return Nothing
    End Function

    Public Function IsMeetingDeleting(oAppointmentItem As Object) As Boolean

    End Function
    Friend Sub RaiseEventRequestSent(sStatusTextMessage As String)
        _logger.Debug(sStatusTextMessage)
        RaiseEvent EnableDisableToolbar()
    End Sub
    Public Function IsZoomAccessEnabledForUser() As Boolean
        Try
            Return My.AutomationSettings.IsZoomAccessEnabledForUser
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
        Return True
    End Function
    Public Sub ExecuteAddIn(controlName As String)
        Try


            Dim inspector = Nothing
            inspector = CreateObject("LEAPRedemption.LEAPSafeInspector")
            inspector.Item = Outlook.OutlookApplication.ActiveInspector
            Dim ribbon As Object = inspector.Ribbon
            For Each x In ribbon.Controls
                If x.Name = controlName Then
                    x.Execute()
                    Exit For
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    Public Function IsLocationaZoomMeeting(location As String) As Boolean

        Dim possibleLocations As String() = location.Split(";"c)

        For Each possibleLocation As String In possibleLocations
            Dim zoomKeyword As String = ZOOM_ONLINE_MEETING_KEYWORDS.Where(Function(n) possibleLocation.Contains(n)).FirstOrDefault()
            If possibleLocation.Trim().StartsWith("https:") AndAlso
            Not String.IsNullOrEmpty(zoomKeyword) Then
                Return True
            End If
        Next

        Return False

    End Function
    Public Function IsLocationaTeamsMeeting(location As String) As Boolean
        If location.Contains(TEAMS_ONLINE_MEETING_KEYWORD) Then
            Return True
        End If
        Return False
    End Function
    Public Function IsSuperdiaryAppontmentMatterBased(oAppointmentItem As Object) As Boolean
        Return GetSuperdiaryAppointmentInfo(oAppointmentItem, AppointmentInfo.IsMatterBased, False)
    End Function
    ''' <summary>
    ''' Method to call webapp event for sending the appointment details to teams
    ''' </summary>
    ''' <param name="oAppointmentItem"></param>
    ''' <remarks></remarks>
    Public Sub SendToTeams(oAppointmentItem As Object)
        AppointmentAction(oAppointmentItem, AppointmentActions.SendToTeams)
    End Sub
    Private Function GetSuperdiaryAppointmentInfo(oAppointmentItem As Object, oInfoRequested As AppointmentInfo, oDefaultResult As Object, Optional resourceSet As System.Resources.ResourceSet = Nothing, Optional defaultResourceSet As System.Resources.ResourceSet = Nothing) As Object

        Dim oSuperdiaryAppointment As SuperDiaryAPIAppointment = Nothing

        Dim oReturnVariant As Object

        oReturnVariant = oDefaultResult

        Try

            If GetItemFromSuperDiaryApiCollection(oAppointmentItem, oSuperdiaryAppointment) <> LEAPFunctionResult.Success Then

                Exit Try
            End If

            With oSuperdiaryAppointment

                Select Case oInfoRequested
                    Case AppointmentInfo.ButtonLabel
                        'Add Label based on Appointment Matter Status

                        oReturnVariant = BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.GetAssignToMatterButtonLabel(resourceSet, defaultResourceSet, .IsMatterBased, .MatterFileNumber)

                    Case AppointmentInfo.IsMatterBased
                        oReturnVariant = .IsMatterBased

                End Select

            End With



        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return oReturnVariant

    End Function
    Private Sub RemoveAppointmentCategory(appt As Microsoft.Office.Interop.Outlook.AppointmentItem, category As String)
        If Not String.IsNullOrEmpty(appt.Categories) AndAlso appt.Categories.Contains(category) Then
            appt.Categories = appt.Categories.Replace($", {category}", "")
            appt.Categories = appt.Categories.Replace(category, "")
        End If
    End Sub
    Private Function GetLEAPAppointment(oAppointmentItem As Object, isSuperdiaryItem As Boolean) As Object
        Try
            If isSuperdiaryItem Then
                Dim sdAppointment As SuperDiaryAPIAppointment = Nothing
                If TypeOf oAppointmentItem Is SuperDiaryAPIAppointment Then
                    sdAppointment = oAppointmentItem
                ElseIf Not oAppointmentItem Is Nothing AndAlso
                       GetItemFromSuperDiaryApiCollection(oAppointmentItem, sdAppointment) = LEAPFunctionResult.Success Then

                Else
                    Return Nothing
                End If

                Return sdAppointment

            Else
                Dim oLEAPAppointment As LEAPAppointment = Nothing
                If oAppointmentItem Is Nothing OrElse
                   GetItemFromCollection(oAppointmentItem, oLEAPAppointment) <> LEAPFunctionResult.Success Then
                    Return Nothing
                End If

                Return oLEAPAppointment
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return Nothing
    End Function
    Public Function IsBillable(oAppointmentItem As Object, isSuperdiaryItem As Boolean) As Boolean
        Try
            Dim oBaseAppointment = GetLEAPAppointment(oAppointmentItem, isSuperdiaryItem)
            If Not oBaseAppointment Is Nothing Then
                Return oBaseAppointment.IsBillable
            Else
                Return False
            End If
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try

    End Function

    Public Function IsTimeRecordedMatter(oAppointmentItem As Object) As Boolean
        Try
            Dim isSuperDiaryItem As Boolean = BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(oAppointmentItem)
            Dim oBaseAppointment = GetLEAPAppointment(oAppointmentItem, isSuperDiaryItem)
            If Not oBaseAppointment Is Nothing Then
                Return oBaseAppointment.IsTimeRecordedMatter
            Else
                Return False
            End If
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    Public Function GetBillableLabel(oAppointmentItem As Object,
                isSuperDiaryItem As Boolean, resourceManager As System.Resources.ResourceManager) As String
        Try
            Return LabelUtils.GetBillableTextFromResourceFile(IsBillable(oAppointmentItem, isSuperDiaryItem), HostApplicationTypes.MicrosoftOutlook, resourceManager)
        Catch ex As Exception
            _logger.Error(ex)
            Return LabelUtils.GetBillableTextFromResourceFile(False, HostApplicationTypes.MicrosoftOutlook, resourceManager)
        End Try

    End Function

    Public Sub ToggleBillable(oAppointmentItem As Object)
        AppointmentAction(oAppointmentItem, AppointmentActions.ToggleIsBillable)
    End Sub


    Public Sub AssignToMatter(oAppointmentItem As Object, assignToMatterValues As ElriZa.Robin.AssignToMatter.AssignToMatterOutput, isSuperdiaryItem As Boolean)
        Try
            If oAppointmentItem.IsRecurring = True Then
                MsgBox(My.Resources.MessageCannotAssignRecurringAppointments, MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                Return
            End If
            Dim oBaseAppointment = GetLEAPAppointment(oAppointmentItem, isSuperdiaryItem)
            If oBaseAppointment Is Nothing Then
                oBaseAppointment = New SuperDiaryAPIAppointment(oAppointmentItem, "", "", "")
                Dim appointmentCollectionKey = GetAppointmentCollectionKey(oAppointmentItem)
                Outlook.SuperDiaryAPIAppointmentCollection.Add(appointmentCollectionKey, oBaseAppointment)
            End If
            If Not oBaseAppointment Is Nothing Then
                If TypeOf (oBaseAppointment) Is LEAPAppointment Then
                    CType(oBaseAppointment, LEAPAppointment).SetMatterBasedDetail(New Guid(assignToMatterValues.MatterId))
                ElseIf TypeOf (oBaseAppointment) Is SuperDiaryAPIAppointment Then

                    Dim authUserInfo = BrilaTro.Modules.Auth.LeapAuth.GetUserInfo(BrilaTro.Modules.Auth.LeapAuth.GetAuthToken)
                    If Not authUserInfo?.ExternalUser Is Nothing Then
                        Dim email As String = authUserInfo.ExternalUser.Email

                        Dim appointmentOwnerEmail As String = BrilaTro.SuperDiary.SuperDiary.GetEmail(oAppointmentItem.GetOrganizer())
                        If appointmentOwnerEmail.ToLower() = email.ToLower() _
                            OrElse IsLinkedToSuperDiary(appointmentOwnerEmail) Then

                            Dim oSuperDiaryAppointment As SuperDiaryAPIAppointment = oBaseAppointment
                            oSuperDiaryAppointment.IsBillable = assignToMatterValues.IsBillable

                            Dim sharedCalendarName As String = GetSharedCalendarName(oAppointmentItem)
                            If Not sharedCalendarName Is String.Empty Then
                                oSuperDiaryAppointment.CalendarName = sharedCalendarName
                            End If

                            oSuperDiaryAppointment.SetMatterBasedDetail(New Guid(assignToMatterValues.MatterId), assignToMatterValues.MatterFileNumber)
                        Else
                            Throw New Exception($"The email linked to your account ({email}) does not match this appointment's owner ({appointmentOwnerEmail}) or {appointmentOwnerEmail} is not linked to superdiary.")
                        End If
                    Else
                        Throw New Exception("Unable to get leapAuth User Information for this user.")
                    End If
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Function IsLinkedToSuperDiary(email As String) As Object
        Try
            Dim superDiaryApiService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            Dim superdiaryURL As String = ApiTools.GetSuperDiaryApiURLFromConfig()
            Dim superDiaryToken = BrilaTro.Modules.Auth.LeapAuth.GetAuthToken()
            Return superDiaryApiService.GetSuperdiaryLinkStatus(superdiaryURL, email, superDiaryToken).Linked
        Catch ex As Exception
            _logger.Error(ex)
        End Try
        Return False
    End Function

    Private Function GetSharedCalendarName(ap As Microsoft.Office.Interop.Outlook.AppointmentItem) As String

        If My.AutomationSettings.SharedCalendarEnabled Then
            Dim fld As Object
            Dim ent As Object
            Dim fldEntryId As Object
            fld = ap.Parent
            ent = Outlook.OutlookApplication.Session.GetDefaultFolder(olFolderCalendar)
            fldEntryId = fld.EntryID
            If ent.EntryID <> fldEntryId AndAlso IsSharedCalendar(fld.EntryID) Then
                Return fld.Name
            End If
        End If
        Return String.Empty
    End Function

    Private Function IsSharedCalendar(entryId As String) As Boolean

        Dim isShared = ExecuteSharedCalendarFunction(Function(navigationGroup As Microsoft.Office.Interop.Outlook.NavigationGroup) As Boolean?

                                                         Dim _isShared As Boolean? = Nothing

                                                         If navigationGroup.Name.ToLower() = "shared calendars" Then

                                                             Dim navigationFolders As Microsoft.Office.Interop.Outlook.NavigationFolders = navigationGroup.NavigationFolders()
                                                             For index = 1 To navigationFolders.Count
                                                                 Dim mapiFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
                                                                 Try
                                                                     mapiFolder = navigationFolders(index).Folder
                                                                     If mapiFolder.EntryID = entryId Then
                                                                         _isShared = True

                                                                         Exit For

                                                                     End If
                                                                 Catch ex As Exception
                                                                     _logger.Error(ex)
                                                                 Finally
                                                                     If mapiFolder IsNot Nothing Then
                                                                         ElriZa.Services.Utils.ComObjects.Release(mapiFolder)
                                                                     End If
                                                                 End Try
                                                             Next
                                                             ElriZa.Services.Utils.ComObjects.Release(navigationFolders)

                                                         End If

                                                         Return _isShared

                                                     End Function)


        Return IIf(isShared Is Nothing, False, isShared)

    End Function

    Private Function ExecuteSharedCalendarFunction(Of T)(f As Func(Of Microsoft.Office.Interop.Outlook.NavigationGroup, T)) As T


        Dim oActiveExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        Dim oNavPane As Microsoft.Office.Interop.Outlook.NavigationPane = Nothing
        Dim oNavModules As Microsoft.Office.Interop.Outlook.NavigationModules = Nothing
        Dim oNavModule As Microsoft.Office.Interop.Outlook.NavigationModule = Nothing
        Dim oNavGroups As Microsoft.Office.Interop.Outlook.NavigationGroups = Nothing
        Dim isShared As T = Nothing

        Try
            oActiveExplorer = Outlook.OutlookApplication.ActiveExplorer
            oNavPane = oActiveExplorer.NavigationPane
            oNavModules = oNavPane.Modules
            oNavModule = oNavModules.GetNavigationModule(Microsoft.Office.Interop.Outlook.OlNavigationModuleType.olModuleCalendar)
            oNavGroups = CObj(oNavModule).NavigationGroups

            Dim iCountGroups As Integer = oNavGroups.Count

            For iGroup = 1 To iCountGroups

                isShared = f(oNavGroups(iGroup))
                If isShared IsNot Nothing Then Exit For

            Next
        Catch ex As Exception
            _logger.Error(ex)
        Finally
            If Not oActiveExplorer Is Nothing Then
                ElriZa.Services.Utils.ComObjects.Release(oActiveExplorer)
            End If
            If Not oNavPane Is Nothing Then
                ElriZa.Services.Utils.ComObjects.Release(oNavPane)
            End If
            If Not oNavModules Is Nothing Then
                ElriZa.Services.Utils.ComObjects.Release(oNavModules)
            End If
            If Not oNavGroups Is Nothing Then
                ElriZa.Services.Utils.ComObjects.Release(oNavGroups)
            End If
            If Not oNavModule Is Nothing Then
                ElriZa.Services.Utils.ComObjects.Release(oNavModule)
            End If

        End Try

        Return isShared
    End Function


End Module

End Namespace
