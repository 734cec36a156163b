' Wraps an Outlook appointment item and keeps its matter metadata (document, matter and firm
' GUIDs, source, callback XML, critical-date ID and creation flags) as custom properties on
' m_oLEAPProperty, returning defaults in several getters when that holder is absent. An instance
' either adopts an existing item or builds a new one from an XML request, which goes in the
' owner's shared calendar when an owner is named. SetMatterBasedDetail links or unlinks a matter,
' and SaveAppointment saves the item and writes a save message. Both write to the automation
' output file. The time entry is started by the constructors and stopped by CloseAppointment.
Imports System.ComponentModel
Imports System.Xml.Linq
Imports ElriZa.Services.Communication
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Contracts.PipeCommunication
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.SuperDiary
Imports ElriZa.Services.Utils
Imports BrilaTro.OfficeApplications.Outlook
Imports Newtonsoft.Json.Linq

Public Class LEAPAppointment
    Inherits AppointmentBase

    Public Property SuperdiaryAttendees As List(Of EmailAddress)
    Public Overrides Property LEAPContacts As LEAPAddressBook
    ''' <summary>
    ''' Declared without a type, so the logger is used late-bound.
    ''' </summary>
    Private _logger = LoggerFactory.Create("LEAPAppointment")

    Public Overrides Property Source As LEAPSource
        Get
            ' A stored value that maps to zero counts as absent and falls back to NordeDor.
            If Not IsNothing(m_oLEAPProperty) AndAlso
               Tools.Toolbox.ReturnEnum(GetType(LEAPSource), m_oLEAPProperty.GetCustomPropertyValue("LEAP Source")) <> 0 Then

                Return CType(Tools.Toolbox.ReturnEnum(GetType(LEAPSource),
                                        m_oLEAPProperty.GetCustomPropertyValue("LEAP Source")),
                             LEAPSource)
            End If

            Return LEAPSource.NordeDor
        End Get
        Set(value As LEAPSource)
            ' Unlike the getter, the setter assumes m_oLEAPProperty is set, and stores the enum
            ' member name as text.
            m_oLEAPProperty.SetValue("LEAP Source", value.ToString)
        End Set
    End Property
    <Description("The LEAP Document GUID"), Category("Front End")>
    Public Property AppointmentGUID As Guid
        Get
            ' Every GUID getter here reads a stored string and returns Guid.Empty when there is no
            ' property holder, so "no value" and "no holder" look the same to callers.
            If Not IsNothing(m_oLEAPProperty) Then Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Document GUID").ToGUID
            Return Guid.Empty
        End Get
        Set(value As Guid)
            m_oLEAPProperty.SetValue("LEAP Document GUID", value.ToString)
        End Set
    End Property
    <Description("To return the appropriate label for the button"), Category("General")>
    Public ReadOnly Property ButtonLabel As String
        Get
            ' IIf evaluates both branches, so MatterFileNumber, and with it the matter lookup,
            ' runs even when the appointment is not matter-based.
            Return IIf(IsMatterBased, "Matter #" & MatterFileNumber, "Save to Matter")
        End Get
    End Property
    <Description("Flag to determine if this is a Appointment based email"), Category("Front End")>
    Public ReadOnly Overrides Property IsMatterBased As Boolean
        Get
            ' Matter-based exactly when a non-empty matter GUID is stored; RemoveFromMatter makes
            ' this False by storing Guid.Empty.
            If Not IsNothing(m_oLEAPProperty) Then Return Not MatterGUID = Guid.Empty
            Return False
        End Get
    End Property
    <Description("The LEAP Matter File Number"), Category("Front End")>
    Public Overrides Property MatterFileNumber As String
        Get
            ' Looked up from MatterGUID on every read; the setter throws, so the number only
            ' changes by changing MatterGUID.
            Return My.Matters.MatterInformation.GetMatterFileNumber(MatterGUID)
        End Get
        Set(value As String)
            Throw New NotSupportedException
        End Set
    End Property
    <Description("The LEAP Matter "), Category("Front End")>
    Public Overrides Property MatterGUID As Guid
        Get
            If Not IsNothing(m_oLEAPProperty) Then Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Matter GUID").ToGUID
            Return Guid.Empty
        End Get
        Set(value As Guid)
            m_oLEAPProperty.SetValue("LEAP Matter GUID", value.ToString)
        End Set
    End Property
    <Description("The GUID for the firm for which the appointment is assigned"), Category("Front End")>
    Public Overrides Property FirmGUID As Guid
        Get
            If Not IsNothing(m_oLEAPProperty) Then Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Firm GUID").ToGUID
            Return Guid.Empty
        End Get
        Set(value As Guid)
            m_oLEAPProperty.SetValue("LEAP Firm GUID", value.ToString)
        End Set
    End Property

    Public Property CallBack As XElement
        Get
            ' A missing holder or empty text both mean no callback; stored text must be
            ' well-formed XML or XElement.Parse throws.
            If IsNothing(m_oLEAPProperty) OrElse (String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("LEAP CallBack"))) Then
                Return Nothing
            Else
                Return XElement.Parse(m_oLEAPProperty.GetCustomPropertyValue("LEAP CallBack"))
            End If
        End Get
        Set(value As XElement)
            Dim sCallBack As String = String.Empty
            ' Nothing is stored as an empty string, which the getter reads back as Nothing.
            If Not IsNothing(value) Then
                sCallBack = value.ToString
            End If
            m_oLEAPProperty.SetValue("LEAP CallBack", sCallBack)
        End Set
    End Property
    Public Property CriticalDateID As String
        Get
            ' The stored key is spelled "Crtical"; changing the spelling here would stop reading
            ' values already saved on items.
            Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Crtical Date ID")
        End Get
        Set(value As String)
            m_oLEAPProperty.SetValue("LEAP Crtical Date ID", value.ToString)
        End Set
    End Property
    Public Property FrontEndCreated As Boolean
        Get
            If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("LEAP Front End Created")) Then
                Return False
            Else
                ' The stored text, written by the setter as Boolean.ToString, is converted
                ' implicitly to Boolean on return.
                Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Front End Created")
            End If
        End Get
        Set(value As Boolean)
            m_oLEAPProperty.SetValue("LEAP Front End Created", value.ToString)
        End Set
    End Property
    Public Property TimeCreated As DateTime
        Get
            ' Round-trips only text written by the setter, in the current culture;
            ' ByPassWriteEvent reads it only after FrontEndCreated is True, and both are set
            ' together in the XML constructor.
            Return DateTime.Parse(m_oLEAPProperty.GetCustomPropertyValue("Time Created").ToString)
        End Get
        Set(value As DateTime)
            m_oLEAPProperty.SetValue("Time Created", value.ToString)
        End Set
    End Property
    Public Property AppointmentBeforePaste As Boolean
        Get
            If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("LEAP Before Paste")) Then
                Return False
            Else
                Return CBool(m_oLEAPProperty.GetCustomPropertyValue("LEAP Before Paste"))
            End If
        End Get
        Set(value As Boolean)
            m_oLEAPProperty.SetValue("LEAP Before Paste", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Buffers outgoing XML messages; SaveAppointment enqueues one and then drains the queue to the
    ''' output file.
    ''' </summary>
    Private Property MessageQueue As New Queue(Of XElement)
    Public ReadOnly Property MatterJSON As JObject
        Get
            Throw New NotSupportedException
        End Get
    End Property

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Keeps a GUID already stored on the item, so reopening an existing appointment keeps its
    ''' identity; only an item without one gets a new GUID.
    ''' </summary>
    Public Sub New(oAppointmentItem As Object)
        AppointmentItem = oAppointmentItem
        If AppointmentGUID = Guid.Empty Then
            AppointmentGUID = Guid.NewGuid
        End If
        If Not IsNothing(TimeEntry) AndAlso Not TimeEntry.IsRunning Then
            TimeEntry.Start()
        End If
    End Sub
    ''' <summary>
    ''' CreateAppointment runs first so that an item is assigned before any property below is
    ''' written.
    ''' </summary>
    Public Sub New(oXML As XElement)
        CreateAppointment(oXML)
        ' Only the first CallBack element is kept.
        If Not IsNothing(oXML.Elements("CallBack").FirstOrDefault) Then
            CallBack = oXML.Elements("CallBack").FirstOrDefault
        End If
        ' With zero or several CriticalDateId elements none is stored; with one, its text is
        ' stored through XElement's string conversion.
        If oXML.Elements("CriticalDateId").Count = 1 Then
            CriticalDateID = oXML.Elements("CriticalDateId").First
        End If
        ' Always a fresh GUID here, unlike the item constructor.
        AppointmentGUID = Guid.NewGuid
        FrontEndCreated = True
        TimeCreated = DateTime.Now
        ' A value that CBool cannot convert throws out of the constructor; a false value leaves
        ' AddMeeting as it was.
        If oXML.<Add_Meeting>.Value IsNot Nothing Then
            If CBool(oXML.<Add_Meeting>.Value) Then

                Boolean.TryParse(oXML.<Add_Meeting>.Value, AddMeeting)

            End If
        End If
        If Not IsNothing(TimeEntry) AndAlso Not TimeEntry.IsRunning Then
            TimeEntry.Start()
        End If
    End Sub

    ''' <summary>
    ''' Compares what GetParentFolderEntryID gives for the appointment's parent with what it gives
    ''' for the inbox, returning False on a mismatch; if anything throws, the error is logged and
    ''' shown and the default True is returned.
    ''' </summary>
    Public Function CheckAppointmentParentForUsersMailbox() As Boolean
        Dim oSafeAppointment As Object = Nothing
        Dim oLEAPMAPIUtils As Object = Nothing
        Dim sSafeStoreID As String
        Dim sELParentFolderEntryID As String = Nothing
        Dim bWeAreOKToContinue As Boolean = True

        Try
            oSafeAppointment = CreateObject("LEAPRedemption.LEAPSafeAppointmentItem")
            oLEAPMAPIUtils = CreateObject("LEAPRedemption.LEAPMAPIUtils")

            oSafeAppointment.Item = m_oAppointmentItem
            sSafeStoreID = oSafeAppointment.EntryID
            sELParentFolderEntryID = OutlookMiscellaneous.GetParentFolderEntryID(oSafeAppointment.Parent)

            'Have we been passed an appointment from another mailbox. In reality this already should have been rejected within
            'AppointmentAfterCreate
            bWeAreOKToContinue = OutlookMiscellaneous.GetParentFolderEntryID(Outlook.OutlookInbox) = sELParentFolderEntryID


        Catch oEX As Exception
            _logger.Error(oEX)
            ErrorHandlerUtils.ShowUnexpectedError(oEX, My.AutomationSettings.ApplicationName)
        Finally
            ' Cleanup has its own Try because creation may have failed and left oLEAPMAPIUtils as
            ' Nothing; that failure is only logged.
            Try
                oLEAPMAPIUtils.Cleanup
            Catch ex As Exception
                _logger.Error(ex)
            End Try

        End Try

        Return bWeAreOKToContinue
    End Function
    Private Sub CreateAppointment(oXML As XElement)
        ' A missing or empty Owner element gives an empty owner, and the item is then created in
        ' the current user's default store.
        Dim sOwner As String = oXML.<AppointmentInformation>.<Owner>.Value
        Dim oOutlookOwner As Object
        Dim oOutlookOwnerFolder As Object
        If String.IsNullOrEmpty(sOwner) Then
            ' 1 is the Outlook item type for an appointment.
            AppointmentItem = Outlook.OutlookApplication.CreateItem(1)
            Exit Sub
        End If
        With Outlook.OutlookApplication.Session
            oOutlookOwner = .CreateRecipient(sOwner)
            ' An owner name Outlook cannot resolve stops creation with a BrilaTroException naming
            ' that owner.
            If oOutlookOwner.Resolve = False Then
                Throw New BrilaTroException(String.Format("Unable to resolve the user '{0}'", sOwner))
            End If
            oOutlookOwnerFolder =
                .GetSharedDefaultFolder(oOutlookOwner,
                                        Microsoft.Office.Interop.Outlook.OlDefaultFolders.
                                        olFolderCalendar)
        End With
        If IsNothing(oOutlookOwnerFolder) Then
            Throw New BrilaTroException(String.Format("Unable to capture {0}'s Calendar folder to create the appointment",
                                                                  sOwner))
        End If
        Try
            AppointmentItem = oOutlookOwnerFolder.Items.Add
        Catch ex As Exception
            ' Adding to a shared calendar can fail on permissions; the exception is wrapped with
            ' the owner's display name and kept as inner exception.
            Throw New BrilaTroException($"Unable to create the appointment in {oOutlookOwner.Name}'s Calendar", ex)
        End Try
    End Sub
    Public Sub RemoveFromMatter()
        ' An empty GUID takes the unlink path in SetMatterBasedDetail, including the
        ' RemoveFromMatter message.
        SetMatterBasedDetail(Guid.Empty)
    End Sub

    Public Sub SaveAppointment(Optional bByPassItemSave As Boolean = False)
        Try
            ' Items not linked to a matter are never saved or reported here.
            If IsMatterBased = False Then Exit Sub
            ' Or is not short-circuit, so Saved is read even when bypassing. With bByPassItemSave
            ' True and Saved True, no save happens; otherwise the item is saved unless it runs on
            ' Office 2007 and has recipients.
            If Not bByPassItemSave = True Or m_oAppointmentItem.Saved = False Then
                If (My.AutomationSettings.HostApplication.OfficeVersion = MicrosoftOfficeVersions.Office2007 _
                    And m_oAppointmentItem.Recipients.Count <> 0) = False Then
                    m_oAppointmentItem.Save
                End If
            End If
            ObvoLio.Share.ObvoLio.ProcessObvolioLinks(Me)
            SetMeetingIdIfTeamsMeeting(m_oAppointmentItem)
            SetMeetingIdIfZoomMeeting(m_oAppointmentItem)

            ' The message is built from this object after the meeting-ID calls above.
            MessageQueue.Enqueue(OutlookLeapMarkup.GetLEAPAppointmentXML(Me, ElriZaActions.SaveAppointment))
            'Call OutlookLeapMark here as it has been saved 
            While MessageQueue.Count <> 0
                ' Each queued element is written to the same output path, in enqueue order.
                Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, MessageQueue.Dequeue)
            End While

        Catch ex As Exception
            _logger.Error(ex)
            ' Errors are logged and shown but not rethrown, so callers cannot tell a failed save
            ' from a successful one.
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

        End Try
    End Sub
    ''' <summary>
    ''' Example: an item on matter A moved to matter B with no previous document GUID gets its
    ''' current GUID recorded as PreviousLEAPGUID and a new one assigned; later moves keep that
    ''' first recorded value, because PreviousLEAPGUID is no longer empty.
    ''' </summary>
    Friend Sub SetMatterBasedDetail(oMatterGUID As Guid)
        Try
            'If GUID is empty we will need to remove the Markup and may need to create a new TalveRexument 
            'GUID as we may need to create a new email
            If Not oMatterGUID = Guid.Empty AndAlso
                    oMatterGUID <> MatterGUID AndAlso
                    PreviousLEAPGUID = Guid.Empty Then

                PreviousLEAPGUID = AppointmentGUID
                AppointmentGUID = Guid.NewGuid
            End If

            ' Records the matter the item had before its first change, which decides below whether
            ' unlinking sends a removal message.
            If PreviousMatterGUID = Guid.Empty Then PreviousMatterGUID = MatterGUID

            ' Unlinking clears the firm too; linking always takes the firm from the automation
            ' settings, not from the matter.
            FirmGUID = IIf(oMatterGUID = Guid.Empty, oMatterGUID, My.AutomationSettings.FirmGUID)

            MatterGUID = oMatterGUID
            ' The removal message is written only when unlinking an item that had a matter
            ' recorded, so unlinking a never-linked item writes nothing.
            If oMatterGUID = Guid.Empty And Not PreviousMatterGUID = Guid.Empty Then
                Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName,
                                OutlookLeapMarkup.GetLEAPAppointmentXML(Me,
                                                                        ElriZaActions.RemoveFromMatter))
            End If
            m_oAppointmentItem.Mileage = m_oAppointmentItem.Mileage
            If Not oMatterGUID = Guid.Empty Then
                ' The address book is rebuilt only when linking; unlinking leaves LEAPContacts as
                ' it was.
                LEAPContacts = New LEAPAddressBook(Me)
            End If

        Catch ex As Exception
            ' Every failure reaches the caller as a BrilaTroException that keeps the original
            ' as its inner exception.
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub
    Public Sub CloseAppointment()
        'Dont want to know atm If we can open it
        On Error Resume Next
        OutlookHouseKeeping.CheckIfWeRemoveOutlookFolder(MatterFileNumber, AppointmentItem)
        ' Only the transient properties are removed; the document, matter and firm GUIDs and the
        ' source stay on the item.
        m_oLEAPProperty.DeleteProperty("LEAP CallBack")
        m_oLEAPProperty.DeleteProperty("LEAP Front End Created")
        m_oLEAPProperty.DeleteProperty("Time Created")
        m_oLEAPProperty.DeleteProperty("LEAP Before Paste")
        If Not IsNothing(TimeEntry) AndAlso TimeEntry.IsRunning Then
            TimeEntry.Stop()
        End If
    End Sub

    Public Function ByPassWriteEvent(ByRef bCancel As Boolean) As LEAPFunctionResult
        Dim oretStatus As LEAPFunctionResult = LEAPFunctionResult.Success
        Try
            If FrontEndCreated Then
                Dim oFrontEndWindowOpened As DateTime = DateTime.Now
                ' Example: a write 1.5 seconds after TimeCreated is cancelled and reported as
                ' Failure; at 3 seconds it proceeds as Success. If anything throws, bCancel is
                ' left untouched and Success is returned.
                If oFrontEndWindowOpened.Subtract(TimeCreated).TotalSeconds <= 2 Then
                    _logger.Debug($"Cancel Appointment_Write: Time Since Appointment opened by front end {oFrontEndWindowOpened.Subtract(TimeCreated).TotalSeconds}")
                    bCancel = True
                    oretStatus = LEAPFunctionResult.Failure
                End If
            End If
        Catch oEx As Exception
            _logger.Error(oEx)
            ErrorHandlerUtils.ShowUnexpectedError(oEx, My.AutomationSettings.ApplicationName)
        End Try
        Return oretStatus
    End Function
    Public Overloads Sub AddOnlineMeeting()
        ' Passes the matter GUID as text to the base overload of the same name.
        AddOnlineMeeting(MatterGUID.ToString)
    End Sub
    Public Overloads Sub UpdateOnlineMeeting()
        UpdateOnlineMeeting(MatterGUID.ToString)
    End Sub
    Public Sub SendToTeams()
        Try
            SaveAppointment
            ' Only sends when the save left the item matter-based and Outlook reports it saved.
            If IsMatterBased AndAlso m_oAppointmentItem.Saved Then
                ' Resolves the pipe client from the service locator for each send.
                Dim oClient = ServiceLocator.Resolve(Of LeapCommunicationServiceFactory)().Resolve(CommunicationServiceType.Pipe)
                Dim oTeamsRequest As New TeamsSendDocumentRequest(AppointmentGUID, MatterGUID)
                oClient.SendMessage(oTeamsRequest.ToString)
            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            ' The status form is hidden whether the send succeeded, was skipped or failed.
            Tools.StatusForm.StatusFormHide()
        End Try


    End Sub
End Class
