' Exposes the mail item wrapper's state as properties, most of which read and write named custom
' properties on the item through m_oLEAPProperty, GetProperty and SetCustomProperty. Getters of
' stored properties fall back to a default (False, an empty string, Guid.Empty or Nothing) when no
' property store is attached. Matter identity is resolved in two layers: values stored on the item
' first, then ServerMatterInfo when it belongs to the configured firm. Some properties live only
' in private fields, and MailBoxType computes and caches a classification from the item's folder
' and sender. Active time is measured by a stopwatch whose elapsed periods AddActiveTimeFragment
' appends to a serialized fragment list.
Imports Aspose.Words
Imports DocumentFormat.OpenXml.Wordprocessing
Imports ElriZa.Common.Models.Enums
Imports ElriZa.Content.Contracts.Extensions
Imports ElriZa.Services
Imports ElriZa.Services.Contracts.Extensions
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Extensions
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Utilities
Imports ElriZa.Utilities.Contacts

Partial Public Class PelvaVik
    Implements IDisposable, IMatterContactsOutlookItem

#Region "Protected Fields"

#End Region

#Region "Private Fields"

    ''' <summary>
    ''' These backing fields hold state only in this instance; unlike the custom properties below
    ''' they are never written to the mail item, so a new wrapper starts with False or Nothing.
    ''' </summary>
    Private _OutlookSavedToMatter As Boolean
    Private _FailedToGetLeapProperty As Boolean
    Private _RedemptionMailItem As Object
    Private _PrecedentChangeReason As String

#End Region

#Region "Properties"

    ''' <summary>
    ''' The setter writes the stored flag, but the getter never reads that flag back. It derives the
    ''' answer from the matter GUID and the server assignment, so a stored True alone does not make
    ''' an item matter based.
    ''' </summary>
    Public Property IsMatterBased As Boolean Implements IMatterContactsOutlookItem.IsMatterBased
        Get
            ' An item whose FirmGUID differs from the configured firm has its stored matter GUID
            ' ignored, so it can only count as matter based through the server assignment check
            ' below.
            If FirmGUID = My.AutomationSettings.FirmGUID Then
                ' MatterGUID falls back to ServerMatterInfo itself, so with a matching firm a
                ' valid server assignment also makes hasMatterGuid True even when no GUID is
                ' stored on the item.
                Dim hasMatterGuid As Boolean = Not MatterGUID.Equals(Guid.Empty)
                ' Runs on every read with a matching firm, whether or not a GUID was found, and
                ' before the result is returned.
                FixIsMatterBasedProperty(hasMatterGuid)
                If hasMatterGuid Then
                    Return True
                End If
            End If

            Return HasServerMatterAssignment()
        End Get
        Set(value As Boolean)
            Me.SetCustomProperty("LEAP Matter Based Email", value)
        End Set
    End Property

    ''' <summary>
    ''' True only when server matter info exists, has a non-blank MatterId and belongs to the
    ''' configured firm. The firm test ignores case, so an upper-case FirmId still matches the
    ''' lower-case text that Guid.ToString produces, but it must use the same hyphenated layout.
    ''' </summary>
    Private Function HasServerMatterAssignment() As Boolean
        Return ServerMatterInfo IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(ServerMatterInfo.MatterId) AndAlso
               String.Equals(ServerMatterInfo.FirmId, My.AutomationSettings.FirmGUID.ToString(), StringComparison.OrdinalIgnoreCase)
    End Function

    Public Property ConversationId As String
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return Me.GetProperty("Conversation ID").ToString()
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            Me.SetCustomProperty("Conversation ID", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Like the other stored flags below, the getter returns False when no property store is
    ''' attached, so False also covers an item whose properties were never loaded.
    ''' </summary>
    <System.ComponentModel.Description("Flag To determine If this Is a Card based email")>
    <System.ComponentModel.Category("Front End")>
    Public Property IsCardBased() As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return Me.GetProperty("LEAP Card Based Email").ToBoolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetCustomProperty("LEAP Card Based Email", value)
        End Set
    End Property

    <System.ComponentModel.Description("Flag To determine If this Is a Mailings email")>
    <System.ComponentModel.Category("Front End")>
    Public Property IsMailing() As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return Me.GetProperty("LEAP Mailing Email").ToBoolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetCustomProperty("LEAP Mailing Email", value)
        End Set
    End Property

    <System.ComponentModel.Description("Flag To determine If this email Is a Precedent")>
    <System.ComponentModel.Category("Front End")>
    Public Property AllowDefaultFields() As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return Me.GetProperty("LEAP Allow Default Fields").ToBoolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetCustomProperty("LEAP Allow Default Fields", value)
        End Set
    End Property

    <System.ComponentModel.Description("Flag To determine If this email Is a Precedent")>
    <System.ComponentModel.Category("Front End")>
    Public Property IsPrecedent() As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return Me.GetProperty("LEAP Precedent").ToBoolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetCustomProperty("LEAP Precedent", value)
        End Set
    End Property

    Public Property InViewMode() As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return Me.GetProperty("LEAP View Mode").ToBoolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetCustomProperty("LEAP View Mode", value)
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the text form of the Boolean while the other flags pass the value itself;
    ''' the getter converts with ToBoolean either way.
    ''' </summary>
    Public Property NewEmailFlag() As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return Me.GetProperty("LEAPNewEmailFlag").ToBoolean
            Else
                Return False
            End If
        End Get

        Set(value As Boolean)
            Me.SetCustomProperty("LEAPNewEmailFlag", value.ToString)
        End Set
    End Property

    Public Property OutlookSavedToMatter As Boolean
        Get
            Return _OutlookSavedToMatter
        End Get
        Set(value As Boolean)
            _OutlookSavedToMatter = value
        End Set
    End Property

    Public Property FailedToGetLeapProperty As Boolean
        Get
            Return _FailedToGetLeapProperty
        End Get
        Set(value As Boolean)
            _FailedToGetLeapProperty = value
        End Set
    End Property

    ''' <summary>
    ''' The classification is computed once and cached in m_oMailBoxType. Work is done only while
    ''' the cache is Unknown. If MailItem is Nothing the cache stays Unknown and the next read tries
    ''' again.
    ''' </summary>
    <System.ComponentModel.Description("Setting To determine If this email has been sent Or received")>
    <System.ComponentModel.Category("Front End")>
    Public Property MailBoxType() As LEAPMailboxType
        Get
            Dim oCurrentUser As Object = Nothing
            Dim oSender As Object = Nothing

            Try
                If m_oMailBoxType = LEAPMailboxType.Unknown Then
                    If Not IsNothing(Me.MailItem) Then
                        ' Received messages are also marked as sent in the mail object model, so
                        ' only unsent items are classed as drafts and the rest are told apart by
                        ' folder and sender.
                        If Me.MailItem.Sent = True Then
                            ' The folder name is upper-cased and every case label is upper-cased
                            ' too, so the match ignores case: a folder named "Inbox" becomes
                            ' "INBOX" and yields Received.
                            Select Case Me.MailItem.Parent.Name.ToString.ToUpper
                                Case "INBOX", "Inbound LEAP Matter Based Emails".ToUpper
                                    m_oMailBoxType = LEAPMailboxType.Received
                                Case "SENT ITEMS", "Outbound LEAP Matter Based Emails".ToUpper
                                    m_oMailBoxType = LEAPMailboxType.Sent
                                Case Else
                                    oSender = SafeMailItem.Sender

                                    ' Created late bound and only in this fallback branch; it is
                                    ' released in the Finally block.
                                    oCurrentUser = CreateObject("LEAPRedemption.LEAPSafeCurrentUser")

                                    ' An item in another folder with no sender is treated as the
                                    ' user's own outgoing mail.
                                    If SafeMailItem.Sender Is Nothing Then
                                        m_oMailBoxType = LEAPMailboxType.Sent
                                    Else
                                        ' Both addresses are upper-cased, so the same address in
                                        ' different case still counts as sent by the current user.
                                        If UCase(oCurrentUser.Address) = UCase(oSender.Address) Then
                                            m_oMailBoxType = LEAPMailboxType.Sent
                                        Else
                                            m_oMailBoxType = LEAPMailboxType.Received
                                        End If
                                    End If
                            End Select
                        Else
                            m_oMailBoxType = LEAPMailboxType.Draft
                        End If
                    End If
                End If
            Catch ex As Exception
                ' On failure the error is logged and shown to the user, and the cache keeps its
                ' earlier value. A failure before assignment therefore returns Unknown, and the
                ' next read retries.
                _logger.Error(ex)
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Finally
                ' Both helpers are released whether classification finished or threw; outside the
                ' fallback branch they are still Nothing and are skipped.
                If Not IsNothing(oSender) Then
                    oSender.Cleanup()
                    oSender = Nothing
                End If
                If Not IsNothing(oCurrentUser) Then
                    oCurrentUser.Cleanup()
                    oCurrentUser = Nothing
                End If
            End Try

            Return m_oMailBoxType
        End Get

        Set(value As LEAPMailboxType)
            ' Setting a value replaces the cache; setting Unknown makes the next read recompute
            ' it.
            m_oMailBoxType = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a new item immediately runs Initialise as part of the assignment. Writing
    ''' m_oMailItem directly would skip that step.
    ''' </summary>
    <System.ComponentModel.Description("The Outlook MailItem Object")>
    <System.ComponentModel.Category("General")>
    Public Property MailItem() As Object
        Get
            Return m_oMailItem
        End Get
        Set(value As Object)
            m_oMailItem = value
            Initialise()
        End Set
    End Property

    Public Property RedemptionMailItem() As Object
        Get
            Return _RedemptionMailItem
        End Get
        Set(value As Object)
            _RedemptionMailItem = value
        End Set
    End Property

    ''' <summary>
    ''' A non-blank stored number wins. Otherwise a valid server assignment with a non-blank
    ''' FileNumber supplies it, and if neither applies the result is an empty string, never Nothing.
    ''' </summary>
    Public Property MatterFileNumber() As String Implements IMatterContactsOutlookItem.MatterFileNumber
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Dim customProp = m_oLEAPProperty.GetCustomPropertyValue("LEAP Matter Number")
                If Not String.IsNullOrWhiteSpace(customProp) Then
                    Return customProp
                End If
            End If

            If HasServerMatterAssignment() AndAlso Not String.IsNullOrWhiteSpace(ServerMatterInfo.FileNumber) Then
                Return ServerMatterInfo.FileNumber
            End If

            Return String.Empty
        End Get
        Set(value As String)
            Me.SetCustomProperty("LEAP Matter Number", value)
        End Set
    End Property

    ''' <summary>
    ''' The same two-layer lookup as the file number: a non-blank stored GUID text first, then the
    ''' server MatterId, and Guid.Empty when neither exists. The setter stores the GUID as text.
    ''' </summary>
    Public Property MatterGUID() As Guid Implements IMatterContactsOutlookItem.MatterGUID
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Dim customProp = m_oLEAPProperty.GetCustomPropertyValue("LEAP Matter GUID")
                If Not String.IsNullOrWhiteSpace(customProp) Then
                    Return customProp.ToGUID
                End If
            End If

            If HasServerMatterAssignment() Then
                Return ServerMatterInfo.MatterId.ToGUID()
            End If

            Return Guid.Empty
        End Get
        Set(value As Guid)
            Me.SetCustomProperty("LEAP Matter GUID", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' The setter stores FullName, or an empty string when given Nothing. The getter turns the
    ''' stored text back into a FileInfo through ToFileInfoObject.
    ''' </summary>
    <System.ComponentModel.Description("The mail merge data source")>
    <System.ComponentModel.Category("Front End")>
    Public Property MergeFilePath() As System.IO.FileInfo
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Mergefile Path").ToFileInfoObject
            Else
                Return Nothing
            End If
        End Get
        Set(value As System.IO.FileInfo)
            Dim oPath As String = ""

            If Not IsNothing(value) Then
                oPath = value.FullName
            End If

            Me.SetCustomProperty("LEAP Mergefile Path", oPath)
        End Set
    End Property

    <System.ComponentModel.Description("The path To the precedent we are Using")>
    <System.ComponentModel.Category("Front End")>
    Public Property PrecedentPath() As System.IO.FileInfo
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Precedent Path").ToFileInfoObject
            Else
                Return Nothing
            End If
        End Get
        Set(value As System.IO.FileInfo)
            Dim oPath As String = ""

            If Not IsNothing(value) Then
                oPath = value.FullName
            End If

            Me.SetCustomProperty("LEAP Precedent Path", oPath)
        End Set
    End Property

    ''' <summary>
    ''' Created with the instance but not started here; callers start it, and AddActiveTimeFragment
    ''' resets it.
    ''' </summary>
    Private _ActiveTimeStopwatch As New Stopwatch

    Public Property ActiveTimeStopwatch As Stopwatch
        Get
            Return _ActiveTimeStopwatch
        End Get
        Set(value As Stopwatch)
            _ActiveTimeStopwatch = value
        End Set
    End Property

    ''' <summary>
    ''' The list is stored as text of the form "end,milliseconds|end,milliseconds". Every read
    ''' parses it into a new list, so changes to a returned list persist only when the list is
    ''' assigned back, which is what AddActiveTimeFragment does.
    ''' </summary>
    Public Property ActiveTimeFragments As List(Of ActiveTimeFragment)
        Get
            Dim fragmentsText As String = String.Empty

            Try
                ' An empty stored value yields an empty list. A missing property store makes this
                ' call fail inside the Try, so that case is logged and returns Nothing.
                If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("Active Time Fragments List")) Then
                    Return New List(Of ActiveTimeFragment)()
                End If

                fragmentsText = m_oLEAPProperty.GetCustomPropertyValue("Active Time Fragments List")

                Return fragmentsText.Split("|"c).ToList() _
                    .Select(Function(item)
                                Dim parts As String() = item.Split(","c)

                                ' The first part is the fragment's end time and the second its
                                ' duration in milliseconds; for example "...,2500" becomes a 2.5
                                ' second fragment.
                                Dim endTime As DateTime = DateTime.Parse(parts(0))
                                Dim duration As TimeSpan = TimeSpan.FromMilliseconds(CDbl(parts(1)))

                                Return New ActiveTimeFragment(endTime, duration)
                            End Function).ToList()

            Catch ex As Exception
                ' Any entry that cannot be split or parsed discards the whole list: the raw text
                ' is logged and the getter returns Nothing rather than an empty list.
                _logger.ForContext("Active Time Fragments List", fragmentsText) _
                       .Error(ex)
                Return Nothing
            End Try
        End Get
        Set(value As List(Of ActiveTimeFragment))
            m_ActiveTimeFragments = value

            ' A Nothing or empty list updates only the field; the stored text is left unchanged,
            ' so previously saved fragments remain on the item.
            If value IsNot Nothing AndAlso value.Count > 0 Then
                Dim activeTimeFragmentsList = m_ActiveTimeFragments _
                    .Select(Function(fragment) $"{fragment.EndTime},{fragment.Duration.TotalMilliseconds}") _
                    .ToList()
                Dim fragmentsText = String.Join("|", activeTimeFragmentsList)
                SetCustomProperty("Active Time Fragments List", fragmentsText)
            End If
        End Set
    End Property

    Private _CreateTimeEntry As Boolean

    Public Property CreateTimeEntry As Boolean
        Get
            Return _CreateTimeEntry
        End Get
        Set(value As Boolean)
            _CreateTimeEntry = value
        End Set
    End Property

    <System.ComponentModel.Description("The name Of the email As shown In Cloud")>
    <System.ComponentModel.Category("Front End")>
    Public Property Name As String
        Get
            Dim oName As String = ""

            ' A failure while reading the stored name is logged and the empty string is returned.
            Try
                If Not IsNothing(m_oLEAPProperty) Then
                    oName = m_oLEAPProperty.GetCustomPropertyValue("LEAP Name")
                Else
                    oName = ""
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
            Return oName
        End Get

        Set(value As String)
            Me.SetCustomProperty("LEAP Name", value)
        End Set
    End Property
    Public Property IsRenamed As Boolean
        Get
            Dim renamedValue As String = String.Empty
            If m_oLEAPProperty IsNot Nothing Then
                renamedValue = m_oLEAPProperty.GetCustomPropertyValue("LEAP Is Renamed")
                ' An empty stored value is treated as False before ToBoolean is applied, so an
                ' item never marked renamed reads False.
                If String.IsNullOrEmpty(renamedValue) Then
                    Return False
                Else
                    Return renamedValue.ToBoolean
                End If
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetCustomProperty("LEAP Is Renamed", value.ToString)
        End Set
    End Property
    <System.ComponentModel.Description("The LEAP User Instance Id")>
    <System.ComponentModel.Category("Front End")>
    Public Property OwnerUserInstanceGUID() As Guid
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Instance").ToGUID
            Else
                Return Guid.Empty
            End If
        End Get
        Set(value As Guid)
            Me.SetCustomProperty("LEAP Instance", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Held only in memory, so a reason entered here is lost with the wrapper unless it is copied
    ''' elsewhere.
    ''' </summary>
    <System.ComponentModel.Description("The reason For a change To the precedent")>
    <System.ComponentModel.Category("Front End")>
    Public Property PrecedentChangeReason() As String
        Get
            Return _PrecedentChangeReason
        End Get
        Set(value As String)
            _PrecedentChangeReason = value
        End Set
    End Property

    <System.ComponentModel.Description("The flag To determine If we need To prompt the user For an update reason")>
    <System.ComponentModel.Category("Front End")>
    Public Property UpdateWarning() As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Update Warning").ToBoolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetCustomProperty("LEAP Update Warning", value.ToString)
        End Set
    End Property
    ''' <summary>
    ''' These endpoint strings are stored on the item as they are given and read back unchanged,
    ''' with an empty string when no property store is attached.
    ''' </summary>
    Public Property DocsApi As String
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("DocsApi")
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            Me.SetCustomProperty("DocsApi", value)
        End Set
    End Property
    Public Property LeapAuthApi As String
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("LeapAuthApi")
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            Me.SetCustomProperty("LeapAuthApi", value)
        End Set
    End Property
    Public Property ElriZaApi As String
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("ElriZaApi")
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            Me.SetCustomProperty("ElriZaApi", value)
        End Set
    End Property

    ''' <summary>
    ''' The setter stores m_dateOpened.ToString(). A Nothing value produces an empty string, which
    ''' the getter maps back to Nothing, so clearing the date round-trips.
    ''' </summary>
    Public Property DateOpened As DateTimeOffset?
        Get
            Try
                ' A missing property store or text that ConvertStringToDatetimeOffset rejects is
                ' logged and yields Nothing.
                If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("Date Opened")) Then
                    Return Nothing
                End If

                Dim dateStr As String = m_oLEAPProperty.GetCustomPropertyValue("Date Opened")

                Return ConvertStringToDatetimeOffset(dateStr)
            Catch ex As Exception
                _logger.Error(ex)
                Return Nothing
            End Try
        End Get
        Set(value As DateTimeOffset?)
            m_dateOpened = value
            SetCustomProperty("Date Opened", m_dateOpened.ToString())
        End Set
    End Property

    Public Property ElapsedSeconds As Integer
        Get
            Try
                ' An empty stored value gives 0, and text that CInt cannot convert is logged and
                ' also gives 0; for example a stored "90" returns 90.
                If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("ElapsedSeconds")) Then
                    Return 0
                End If

                Return CInt(m_oLEAPProperty.GetCustomPropertyValue("ElapsedSeconds"))
            Catch ex As Exception
                _logger.Error(ex)
                Return 0
            End Try
        End Get
        Set(value As Integer)
            m_ElapsedSeconds = value
            SetCustomProperty("ElapsedSeconds", value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as Json.NET text. Assigning Nothing stores an empty string, which the getter turns
    ''' back into Nothing, and malformed JSON is logged and also yields Nothing.
    ''' </summary>
    Public Property AdvancedActivityProperties As AutoTimeOverrides
        Get
            Try
                If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("Advanced Activity Properties JSON")) Then
                    Return Nothing
                End If

                Dim jsonString As String = m_oLEAPProperty.GetCustomPropertyValue("Advanced Activity Properties JSON")

                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of AutoTimeOverrides)(jsonString)
            Catch ex As Exception
                _logger.Error(ex)
                Return Nothing
            End Try
        End Get
        Set(value As AutoTimeOverrides)
            m_AdvancedActivityProperties = value

            Dim jsonString As String = String.Empty

            If value IsNot Nothing Then
                jsonString = Newtonsoft.Json.JsonConvert.SerializeObject(value)
            End If

            SetCustomProperty("Advanced Activity Properties JSON", jsonString)
        End Set
    End Property

    Private _IsOpenedFromMailbox As Boolean
    Public Property IsOpenedFromMailbox As Boolean
        Get
            Return _IsOpenedFromMailbox
        End Get
        Set(value As Boolean)
            _IsOpenedFromMailbox = value
        End Set
    End Property

    <System.ComponentModel.Description("Flag to indicate that a mail item should not be assigned to a matter.")>
    <System.ComponentModel.Category("Front End")>
    Public Property DoNotAssignToMatter() As Boolean
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return Me.GetProperty("LEAP Do Not Assign to Matter").ToBoolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.SetCustomProperty("LEAP Do Not Assign to Matter", value)
        End Set
    End Property
#End Region

    Public Property CanBeModified As Boolean
        Get
            Return _canBeModified
        End Get
        Set(value As Boolean)
            If _canBeModified = value Then Return

            _canBeModified = value
        End Set
    End Property

    Private _CloseInProgress As Boolean

    ''' <summary>
    ''' Friend access limits this flag to the same assembly; it is held only in memory.
    ''' </summary>
    Friend Property CloseInProgress As Boolean
        Get
            Return _CloseInProgress
        End Get
        Set(value As Boolean)
            _CloseInProgress = value
        End Set
    End Property

    ''' <summary>
    ''' Closes the current timing period. The stored list is read, a fragment ending now with the
    ''' stopwatch's elapsed time is appended, the list is written back, and the stopwatch is reset.
    ''' For example, 45 seconds on the stopwatch adds a fragment of 45000 ms.
    ''' </summary>
    Public Sub AddActiveTimeFragment()
        Dim collectedTimeFragments = ActiveTimeFragments
        ' When the stored list cannot be read, the getter returns Nothing and nothing is appended.
        ' The reset below still runs, so that period's time is dropped.
        If collectedTimeFragments IsNot Nothing AndAlso ActiveTimeStopwatch IsNot Nothing Then
            collectedTimeFragments.Add(New ActiveTimeFragment(DateTime.Now, ActiveTimeStopwatch.Elapsed))
            ActiveTimeFragments = collectedTimeFragments
        End If
        ' Reset stops the stopwatch and zeroes it, so the next period is counted only after a
        ' caller starts it again.
        ActiveTimeStopwatch?.Reset()
    End Sub

    ''' <summary>
    ''' By default a non-empty Name is returned and the subject fills in when Name is empty. With
    ''' prioritiseSubjectAsName the order flips. For example, Name "" and subject "Re: x" give "Re:
    ''' x" in either mode.
    ''' </summary>
    Public Function GetEmailNameOrSubject(Optional prioritiseSubjectAsName As Boolean = False) As String
        Try
            If prioritiseSubjectAsName Then
                ' IIf evaluates both branches before choosing, so Name and the subject are both
                ' read on every call.
                Return IIf(String.IsNullOrEmpty(CStr(SafeMailItem.Subject)), Name, SafeMailItem.Subject)
            Else
                Return IIf(String.IsNullOrEmpty(Name), SafeMailItem.Subject, Name)
            End If
        Catch ex As Exception
            ' After an exception is logged, the function ends without a Return and so gives
            ' Nothing.
            _logger.Error(ex)
        End Try
    End Function
End Class
