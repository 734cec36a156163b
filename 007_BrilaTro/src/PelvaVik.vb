' Wraps one Outlook mail item and exposes the add-in's data about it as properties: document,
' origin and firm identifiers, source, billing, draft and front-end flags, and callback XML. Most
' of these are read with GetProperty and written with SetCustomProperty on the item. The
' constructor stores the mail item and then runs NewCommon. NewCommon removes properties written
' for another firm, makes sure a document identifier exists, syncs the conversation identifier and
' subscribes the object to its own matter-change event. Send type, email date, matter JSON and the
' wrapped item are worked out on demand, and Dispose releases the COM mail item and the property
' accessor.
Option Explicit On
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Linq
Imports BrilaTro.Extensions
Imports BrilaTro.Lea
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.Tools
Imports ElriZa.Artifacts.Identifiers
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Utils.Extensions
Imports ElriZa.Services.Utils.Xml
Imports ElriZa.Templates.Models
Imports Microsoft.VisualBasic.CompilerServices
Imports BrilaTro.FieldUtilities
Imports System.Windows
Imports ElriZa.Templates.Enums
Imports BrilaTro.OfficeApplications.XL
Imports ElriZa.Content.Contracts
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports Newtonsoft.Json.Linq
Imports RtfPipe.Tokens
Imports LEAPOutlook.MatterContacts.AddinExpress
Imports LEAPOutlook.MatterContacts.Model

Partial Public Class PelvaVik
    Implements IDisposable, IMatterContactsOutlookItem

#Region "Constants"

    ''' <summary>
    ''' A public field that defaults to View; callers can change it for each instance.
    ''' </summary>
    Public ObvolioLinkViewType As ObvoLioDocumentAccessType = ObvoLioDocumentAccessType.View
#End Region


#Region "Fields"

    Protected m_ActiveTimeFragments As List(Of ActiveTimeFragment)
    Protected m_dateOpened As DateTimeOffset?
    Protected m_ElapsedSeconds As Integer
    Protected m_AdvancedActivityProperties As AutoTimeOverrides
    Private m_oAttachmentsFromMatter As New List(Of String)
    ''' <summary>
    ''' Set to True once Dispose has run, so a later call skips the release steps.
    ''' </summary>
    Private m_bDisposedValue As Boolean = False
    Private m_oLEAPProperty As LEAPMAPIPropertyAccessor = Nothing
    Private m_oMailBoxType As LEAPMailboxType = LEAPMailboxType.Unknown
    Private m_oMailItem As Object ' Need to be object so that we will be able to dispose it
    ''' <summary>
    ''' Exposed through TimeEntry. Dispose sets it to Nothing, so TimeEntry returns Nothing after
    ''' disposal.
    ''' </summary>
    Private m_oTimeRecording As New Stopwatch
    Private m_bUnRead As Boolean = False
    Private m_oCardListWatcher As FileSystemWatcher = Nothing
    ''' <summary>
    ''' Attachments returns this list itself, so anything callers add to it becomes part of this
    ''' object's state.
    ''' </summary>
    Private m_oListIAttachmentJson As List(Of LEAPAttachment.AttachmentJson) = New List(Of LEAPAttachment.AttachmentJson)

    ''' <summary>
    ''' Field initialisers run before either constructor body. Outlook.OutlookApplication and its
    ''' session must therefore already exist when an instance is created, even though NewCommon
    ''' checks for a missing application later.
    ''' </summary>
    Private m_sCurrentProfile As String = CType(OfficeApplications.Outlook.Outlook.OutlookApplication, Microsoft.Office.Interop.Outlook.Application).Session.CurrentProfileName
    ''' <summary>
    ''' Cache for IsTimeRecordedMatter; Nothing means the value has not been computed yet.
    ''' </summary>
    Private _IsTimeRecordedMatter As Boolean?
    ''' <summary>
    ''' Filled on the first read of MatterJSON and reused after that.
    ''' </summary>
    Private m_oMatterJSON As JObject
    Private _canBeModified As Boolean = True
    Private _logger As ILogger = LoggerFactory.Create(NameOf(PelvaVik))
#End Region

    Public Sub New()
        NewCommon()
    End Sub

    ''' <summary>
    ''' Rejects a missing mail item first. MailItem is assigned before NewCommon runs because
    ''' NewCommon reads the item's conversation identifier.
    ''' </summary>
    Public Sub New(oMailItem As Object)
        If IsNothing(oMailItem) Then
            Throw New BrilaTroInvalidArgumentException("The mail item object is Nothing")
        Else
            MailItem = oMailItem
            NewCommon()
            ' After initialisation, the item's conversation identifier is copied when it is
            ' non-empty and differs from the stored one, ignoring case. A failure to store it is
            ' only logged, so construction still completes.
            If Not String.IsNullOrEmpty(MailItem.ConversationId) Then
                If Not String.Equals(ConversationId, MailItem.ConversationId, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        ConversationId = MailItem.ConversationId
                    Catch ex As Exception
                        _logger.Error(ex, Nothing)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each guard below exits quietly, leaving the stored properties as they are, and the event
    ''' handler is only attached when every guard passes.
    ''' </summary>
    Private Sub NewCommon()
        Try
            If IsNothing(Outlook.OutlookApplication) Then Exit Sub

            If IsNothing(m_oLEAPProperty) Then Exit Sub

            ' When the standard property read here equals 2, initialisation stops before any
            ' stored property is checked or changed.
            If CType(m_oLEAPProperty.GetStandardProperty("http://schemas.microsoft.com/mapi/proptag/0x0FF40003"), Integer) = 2 Then Exit Sub

            ' Properties from a different firm are removed and initialisation stops. With no
            ' accessor, FirmGUID reads as Guid.Empty.
            If FirmGUID <> My.AutomationSettings.FirmGUID Then
                RemoveLEAPProperties()
                Exit Sub
            End If

            If DocumentGUID = Guid.Empty AndAlso Not IsNothing(MailItem) Then DocumentGUID = System.Guid.NewGuid

            ' Only external, matter-based or card-based items go on to the conversation and event
            ' setup; any other item stops here.
            If IsExternalMessage Then
                ' Ignore
            ElseIf IsMatterBased Or IsCardBased Then
                ' Ignore
            Else
                Exit Sub
            End If

            ' A blank conversation identifier deletes the stored one, so no older value is left
            ' behind.
            If MailItem.ConversationId = "" Then
                m_oLEAPProperty.DeleteProperty("Conversation ID")
            Else
                ConversationId = MailItem.ConversationId
            End If

            ' Subscribes this object to its own MatterDetailsChanged event. The handler is added
            ' each time NewCommon reaches this point.
            AddHandler MatterDetailsChanged, AddressOf ReplaceObjectWithinCollection

        Catch ex As Exception
            ' Failures are logged and shown to the user but not rethrown, so the constructor can
            ' return an object that is only partly set up.
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

#Region "Events"

    Public Event MatterDetailsChanged As MatterDetailsChangedEventHandler

    ''' <summary>
    ''' Runs the managed cleanup once, then suppresses finalisation so the cleanup does not run a
    ''' second time.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        'take this object off of the finalization queue and prevent finalization code from 
        'this object from executing a second time
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With disposing True, this releases the COM mail item, disposes the accessor and the watcher,
    ''' and clears the references. The flag is set outside that branch, so a call with False also
    ''' marks the object disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As [Boolean])
        If Not m_bDisposedValue Then
            If disposing Then
                If Not IsNothing(MailItem) Then
                    'Release any COM objects you are using.
                    ElriZa.Services.Utils.ComObjects.FinalRelease(MailItem)
                End If

                If Not IsNothing(m_oLEAPProperty) Then
                    m_oLEAPProperty.Dispose()
                End If

                If Not IsNothing(m_oCardListWatcher) Then
                    m_oCardListWatcher.Dispose()
                End If

                m_oAttachmentsFromMatter = Nothing
                m_oTimeRecording = Nothing
                ActiveTimeStopwatch = Nothing
                ActiveTimeFragments = Nothing
                MailItem = Nothing
                m_oLEAPProperty = Nothing
                LEAPAttachments = Nothing
                RedemptionMailItem = Nothing
            End If
        End If

        m_bDisposedValue = True
    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Computed once and cached. Items that are not matter-based get False without calling
    ''' TimeTracking; matter-based items ask TimeTracking using MatterGUID.
    ''' </summary>
    Public ReadOnly Property IsTimeRecordedMatter As Boolean
        Get
            If Not _IsTimeRecordedMatter.HasValue Then
                _IsTimeRecordedMatter = IIf(IsMatterBased, TimeTracking.GetTimeRecordedMatterFlag(MatterGUID), False)
            End If

            Return _IsTimeRecordedMatter
        End Get

    End Property

    ''' <summary>
    ''' Turns the mailbox type into the text that EmailDateTime parses. Unknown, or any other type,
    ''' gives an empty string.
    ''' </summary>
    Public ReadOnly Property SendType() As String
        Get
            Dim sRtnVal As String = ""

            Try
                Select Case MailBoxType
                    Case LEAPMailboxType.Sent
                        sRtnVal = "Sent"
                    Case LEAPMailboxType.Received
                        sRtnVal = "Received"
                    Case LEAPMailboxType.Draft
                        sRtnVal = "Draft"
                End Select
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            Return sRtnVal
        End Get
    End Property

    Public ReadOnly Property FileType() As String
        Get
            ' Removes every dot, so an extension of ".msg" gives "msg". FilePath must be set
            ' before this is read.
            Return FilePath.Extension.Replace(".", "")
        End Get
    End Property


    Public ReadOnly Property Attachments As List(Of LEAPAttachment.AttachmentJson)
        Get
            Return m_oListIAttachmentJson
        End Get
    End Property

    Public ReadOnly Property OutlookGuid() As String
        Get
            ' Read straight from the COM item, with no check for a missing MailItem.
            Return MailItem.EntryID
        End Get
    End Property


    Public ReadOnly Property ToFrom() As String
        Get
            ' Each read creates a new wrapper through SafeMailItem and returns its To text.
            Return SafeMailItem.To
        End Get
    End Property

    <System.ComponentModel.Description("Contains a messageId of the email")>
    Public ReadOnly Property InternetMessageId As String
        Get
            ' Returns an empty string when there is no accessor, the same result as an empty
            ' stored value.
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetStandardProperty("http://schemas.microsoft.com/mapi/proptag/0x1035001F")
            Else
                Return ""
            End If
        End Get
    End Property

    Friend Property ServerMatterInfo As EmailMatterInformation

    <System.ComponentModel.Description("Contains a messageId of the parent email")>
    Public ReadOnly Property ParentInternetMessageId As String
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetStandardProperty("http://schemas.microsoft.com/mapi/proptag/0x1042001F")
            Else
                Return ""
            End If
        End Get
    End Property

    <System.ComponentModel.Category("General")>
    <System.ComponentModel.Description("Flag To determine If this email Is visible.")>
    Public ReadOnly Property IsVisible() As Boolean
        Get
            If String.IsNullOrEmpty(DocumentGUID.ToString()) Then
                Return False
            Else
                ' Visible means the document identifier is a key in the shared
                ' Outlook.EmailCollection. Reading DocumentGUID here can create and store a new
                ' identifier.
                Return Outlook.EmailCollection.ContainsKey(DocumentGUID)
            End If
        End Get
    End Property

    Public ReadOnly Property MatterJSON As JObject
        Get
            If Not IsNothing(m_oMatterJSON) Then Return m_oMatterJSON
            ' Loaded from the matter file for MatterGUID on the first read and then cached, so a
            ' later change to MatterGUID does not reload it. The JSON root must be an object for
            ' the result to fit in a JObject.
            m_oMatterJSON = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(File.ReadAllText(My.FilePaths.FilePaths.MatterJSON(MatterGUID).FullName))
            Return m_oMatterJSON
        End Get
    End Property

    Public ReadOnly Property EmailDateTime As DateTime?
        Get
            Try
                ' Example: a Sent mailbox gives "Sent", which parses to EmailSendType.Sent and
                ' returns SentOn. An Unknown mailbox gives "", Enum.Parse throws, and the catch
                ' logs the error and returns Nothing.
                Select Case CType([Enum].Parse(GetType(EmailSendType), SendType), EmailSendType)
                    Case EmailSendType.Sent
                        Return m_oMailItem.SentOn
                    Case EmailSendType.Received
                        Return m_oMailItem.ReceivedTime
                    Case Else
                        Return Nothing
                End Select
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                Return Nothing
            End Try
        End Get
    End Property

    <System.ComponentModel.Category("General")>
    <System.ComponentModel.Description("The Redemption Object To assist us When accessing email")>
    Public ReadOnly Property SafeMailItem() As Object
        Get
            ' Every read creates a separate COM wrapper around the current mail item, so callers
            ' never share an instance. Without a mail item, Nothing is returned.
            Dim oRedemption As Object = Nothing
            If Not IsNothing(MailItem) Then
                oRedemption = CreateObject("LEAPRedemption.LEAPSafeMailItem")
                oRedemption.Item = MailItem
            End If
            Return oRedemption
        End Get

    End Property


    <System.ComponentModel.Category("Time Recording")>
    <System.ComponentModel.Description("The stopwatch used For time recording")>
    Public ReadOnly Property TimeEntry() As Stopwatch
        Get
            Return m_oTimeRecording
        End Get
    End Property

    Public Property ObvoLioIds As New List(Of String)

    Public Property ObvoLioShareRecipients As New List(Of Microsoft.Office.Interop.Outlook.Recipient)

    Public Property ObvoLioLinkPrefix() As String = String.Empty

    Public Property HasObvoLioAlertShown() As Boolean = False

    Public Property IsTimeTrackerOverridden As Boolean
        Get
            ' A missing value means not overridden; stored text is converted with ToBoolean.
            Dim sIsTimeTrackerOverridden As String = GetProperty("LEAPIsTimeTrackerOverridden")
            If String.IsNullOrEmpty(sIsTimeTrackerOverridden) Then
                Return False
            Else
                Return sIsTimeTrackerOverridden.ToBoolean()
            End If
        End Get
        Set(value As Boolean)
            SetCustomProperty("LEAPIsTimeTrackerOverridden", value)
        End Set
    End Property

    Public Property IsBillable As Boolean
        Get
            ' Unlike the other flags, a missing value defaults to billable.
            Dim sIsBillable As String = GetProperty("LEAPIsBillable")
            If String.IsNullOrEmpty(sIsBillable) Then
                Return True
            Else
                Return sIsBillable.ToBoolean()
            End If
        End Get
        Set(value As Boolean)
            SetCustomProperty("LEAPIsBillable", value)
        End Set
    End Property

    Public Property IsDraft As Boolean
        Get
            ' An empty value means not a draft. Any other stored text must convert with CBool.
            Dim sIsDraft As String = GetProperty("IsDraft")
            If String.IsNullOrEmpty(sIsDraft) Then Return False
            Return CBool(sIsDraft)
        End Get
        Set(value As Boolean)
            SetCustomProperty("IsDraft", value)
        End Set
    End Property

    Public Property FilePath As FileInfo = Nothing

    Public Property LEAPContacts As LEAPAddressBook Implements IMatterContactsOutlookItem.LEAPContacts

    ''' <summary>
    ''' Assigning Nothing to a Guid gives Guid.Empty.
    ''' </summary>
    Public Property PreviousMatterGUID As Guid = Nothing

    Public Property AutoSend As Boolean = False

    Public Property AutoRoutedEmail As Boolean = False

    Public Property ShowFieldCodes As Boolean = False

    Public Property CheckFieldsOnClosing As Boolean = False

    Public Property FolderId As String
        Get
            Return GetProperty("LEAP Folder Id")
        End Get
        Set(value As String)
            SetCustomProperty("LEAP Folder Id", value)
        End Set
    End Property

    Public Property LEAPAttachments As List(Of LEAPAttachment)

    <System.ComponentModel.Category("Front End")>
    <System.ComponentModel.Description("XML information passed To us by the front End, which they need back.")>
    Public Property CallBack As XElement
        Get
            ' Stored as XML text. The getter returns Nothing when there is no accessor or the text
            ' is empty; malformed text makes XElement.Parse throw.
            Dim sCallBack As String = GetProperty("LEAP CallBack")
            If IsNothing(m_oLEAPProperty) OrElse String.IsNullOrEmpty(sCallBack) Then
                Return Nothing
            Else
                Return XElement.Parse(sCallBack)
            End If
        End Get
        Set(value As XElement)
            ' Clearing stores an empty string, which the getter turns back into Nothing.
            SetCustomProperty("LEAP CallBack", If(value Is Nothing, String.Empty, value.ToString()))
        End Set
    End Property

    Public Property Source As LEAPSource Implements IMatterContactsOutlookItem.Source
        Get
            Dim sSource As String = GetProperty("LEAP Source")
            ' A parsed value of 0 is treated as not set, so it falls back to NordeDor rather
            ' than returning an enum member with value 0.
            If Not IsNothing(m_oLEAPProperty) AndAlso Toolbox.ReturnEnum(GetType(LEAPSource), sSource) <> 0 Then
                Return CType(Toolbox.ReturnEnum(GetType(LEAPSource), sSource), LEAPSource)
            Else
                Return LEAPSource.NordeDor
            End If
        End Get
        Set(value As LEAPSource)
            ' Stores the member name, which the getter parses back through ReturnEnum.
            SetCustomProperty("LEAP Source", value.ToString())
        End Set
    End Property

    Public Property FrontEndReplyOrForward As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                ' The setter stores "True" or "False" text, and ToBoolean converts it back. The
                ' flags that follow use the same pattern.
                Return GetProperty("LEAP Reply or Forward").ToBoolean()
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            SetCustomProperty("LEAP Reply or Forward", value.ToString())
        End Set
    End Property

    Public Property NotSavedToFrontEnd As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return GetProperty("LEAP Saved to Front End").ToBoolean()
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            SetCustomProperty("LEAP Saved to Front End", value.ToString())
        End Set
    End Property

    Public Property FrontEndExternalMessage As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return GetProperty("LEAP External Email").ToBoolean()
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            SetCustomProperty("LEAP External Email", value.ToString())
        End Set
    End Property

    Public Property OutlookProfile As String
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                ' Reads the custom value directly instead of going through GetProperty.
                Return m_oLEAPProperty.GetCustomPropertyValue("Outlook Profile").ToString()
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            SetCustomProperty("Outlook Profile", value.ToString())
        End Set
    End Property

    <System.ComponentModel.Category("Front End")>
    <System.ComponentModel.Description("The LEAP Document Id")>
    Public Property DocumentGUID As Guid
        Get
            ' Reads the stored identifier. When none is stored, or there is no accessor, a new
            ' GUID is created and written back through the setter. A failed write is reported and
            ' logged but the new GUID is still returned, so repeated reads can give different
            ' values until a write succeeds.
            Dim oDocumentGUID As Guid = Guid.Empty
            If Not IsNothing(m_oLEAPProperty) Then
                oDocumentGUID = GetProperty("LEAP Document GUID").ToGUID()
            End If
            If oDocumentGUID = Guid.Empty Then
                oDocumentGUID = Guid.NewGuid()
                Try
                    Me.DocumentGUID = oDocumentGUID
                Catch ex As Exception
                    ex.SendExceptionInfoToGoogle()
                    _logger.Error(ex, Nothing)
                End Try
            End If
            Return oDocumentGUID
        End Get
        Set(value As Guid)
            SetCustomProperty("LEAP Document GUID", value.ToString())
        End Set
    End Property

    Public Property OriginDocumentGUID As Guid
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return GetProperty("LEAP Origin Document GUID").ToGUID()
            Else
                Return Guid.Empty
            End If
        End Get
        Set(value As Guid)
            SetCustomProperty("LEAP Origin Document GUID", value.ToString())
        End Set
    End Property

    <System.ComponentModel.Category("Front End")>
    <System.ComponentModel.Description("The GUID For the firm For which the email Is assigned")>
    Public Property FirmGUID As Guid
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                ' NewCommon compares this with the configured firm; without an accessor it is
                ' Guid.Empty.
                Return GetProperty("LEAP Firm GUID").ToGUID()
            Else
                Return Guid.Empty
            End If
        End Get
        Set(value As Guid)
            SetCustomProperty("LEAP Firm GUID", value.ToString())
        End Set
    End Property

    <System.ComponentModel.Category("Front End")>
    <System.ComponentModel.Description("Flag To determine If we need To rename before we save the email")>
    Public Property ForceRenameDocument As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return GetProperty("LEAP Force Rename").ToBoolean()
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            SetCustomProperty("LEAP Force Rename", value.ToString())
        End Set
    End Property

    <System.ComponentModel.Category("Front End")>
    <System.ComponentModel.Description("Flag To determine If this Is an external message")>
    Public Property IsExternalMessage As Boolean

#End Region

End Class
