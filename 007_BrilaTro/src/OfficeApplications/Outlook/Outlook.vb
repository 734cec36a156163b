' Routes Outlook events (new inspectors, sends, inbox and deleted-item adds, explorer selection
' and view changes, inline responses) into the module's Hashtables and the two PelvaVikInfo lists
' that track opened and selected items. Inspector handlers wrap each Outlook item once and key it
' by a GUID or appointment ID, so later events can find it through OutlookMiscellaneous lookups,
' and CloseActiveWindows can walk the same collections to close everything. Email matter details
' come from item properties, with the docs API as a fallback (GetEmailInfo,
' PopulateMatterDetails). They are cached in SelectedPelvaVikFromExplorerMatterDetails and
' OpenedPelvaVikMatterDetails, which replies and inline drafts search to inherit a parent's
' matter. CreateAutoTimeEntry combines those cached details with SelectedMailItemsDateOpened to
' send time entries. Initialise needs OutlookApplication already set and builds the RDO session;
' TurnTheLightsOff releases the COM objects and leaves every collection Nothing.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Threading
Imports ElriZa
Imports ElriZa.Services
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.DI
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Logging
Imports BrilaTro.Modules.Auth
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports Newtonsoft.Json

Namespace OfficeApplications.Outlook
    ''' <summary>
    ''' This module has procedures that cut across Outlook and handles the various
    ''' collections.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Module Outlook

        ''' <summary>
        ''' Passed by CloseOutlookItems to ShowUnexpectedError where the other handlers pass the
        ''' application name.
        ''' </summary>
        Public Const OUTLOOK_LEAP_CATEGORY As String = "LEAP"

        ''' <summary>
        ''' This lock guards adds, removes and in-place updates of OpenedPelvaVikMatterDetails.
        ''' Reads such as TryToGetEmailInfoFromCache do not take it and retry on exceptions instead.
        ''' </summary>
        Public SyncObject As New Object

        ''' <summary>
        ''' Legacy appointments open in inspectors, keyed by AppointmentGUID;
        ''' NewInspectorLeapAppointment and ExplorerBeforeItemPaste add to it,
        ''' InspectorCloseAppointment removes from it, and Hashtable.Add throws if a GUID is added
        ''' twice.
        ''' </summary>
        Public Property LEAPAppointmentCollection As New Hashtable

        ''' <summary>
        ''' Added under the item's GlobalAppointmentID but removed under
        ''' OutlookMiscellaneous.GetAppointmentCollectionKey, so removal finds the entry only when
        ''' both yield the same key.
        ''' </summary>
        Public Property SuperDiaryAPIAppointmentCollection As New Hashtable

        ''' <summary>
        ''' Keyed by TaskGUID; NewInspectorLeapTask checks ContainsKey first, so a second wrapper
        ''' with the same GUID is dropped rather than replacing the first.
        ''' </summary>
        Public Property LEAPTaskCollection As New Hashtable

        ''' <summary>
        ''' Keyed by TaskGUID like LEAPTaskCollection, with the same ContainsKey guard before each
        ''' add.
        ''' </summary>
        Public Property SuperDiaryApiTaskCollection As New Hashtable

        ''' <summary>
        ''' Emails open in inspectors keyed by DocumentGUID; NewInspectorEmail gives a wrapper a
        ''' fresh GUID when its key is already present, so the final Add does not throw.
        ''' </summary>
        Public Property EmailCollection As New Hashtable

        Public Property ExplorerCollection As New Hashtable

        ''' <summary>
        ''' Paired with OutlookInbox by ExplorerViewChange when a view is copied across;
        ''' FinalReleased in TurnTheLightsOff.
        ''' </summary>
        Public Property LEAPInbox As Object

        ''' <summary>
        ''' Destination of the move in LEAPItemSent when MoveAssignedEmail is on, and the view
        ''' target paired with OutlookSentItems.
        ''' </summary>
        Public Property LEAPSentItems As Object

        Public Property LEAPTaskItems As Object

        Public Property OpenedEmailGUID As Guid = Guid.Empty

        ''' <summary>
        ''' Late-bound Outlook Application; Initialise, IsOutboxFolder, GetItemFromId, the menu
        ''' builders and CloseActiveWindows all read it, so it must be assigned before any of them
        ''' runs.
        ''' </summary>
        Public Property OutlookApplication As Object

        Public Property OutlookDeletedItems As Object

        Public Property OutlookDrafts As Object

        Public Property OutlookInbox As Object

        Public Property OutlookSentItems As Object

        Public Property OutlookTaskItems As Object

        ''' <summary>
        ''' Details of matter-based emails selected in the explorer.
        ''' AddPreviousPelvaVikMatterDetails replaces an item's entry on each selection, and the
        ''' list is searched for reply parents, inline drafts and time entries; it is not guarded by
        ''' SyncObject.
        ''' </summary>
        Public Property SelectedPelvaVikFromExplorerMatterDetails As New List(Of PelvaVikInfo)

        ''' <summary>
        ''' Details of emails opened in inspectors, looked up by DocumentGUID; adds and removes go
        ''' through AddPelvaVikMatterDetails and RemovePelvaVikMatterDetails, which hold SyncObject.
        ''' </summary>
        Public Property OpenedPelvaVikMatterDetails As New List(Of PelvaVikInfo)

        ''' <summary>
        ''' Built by ExplorerSelectionChange only when the single selected mail has no matter.
        ''' GetEmailInfo reuses it when EntryIDs match, and CreateAutoTimeEntryForPreviousEmail
        ''' takes its MailboxType to choose the action type.
        ''' </summary>
        Public Property SelectedNonPelvaVikMatterDetails As PelvaVikInfo

        ''' <summary>
        ''' Created in Initialise from the LEAPRedemption ProgID and handed Outlook's MAPIOBJECT;
        ''' logged off and cleared in TurnTheLightsOff.
        ''' </summary>
        Public Property RDOSession As Object

        ''' <summary>
        ''' Names the current user is known by; AddUserAlias and IsCurrentUser both compare
        ''' case-insensitively, so the list holds no case variants of one name.
        ''' </summary>
        Public Property UserAlias As New List(Of String)

        ''' <summary>
        ''' EntryID mapped to the time the mail was selected. It is cleared and refilled on each
        ''' accepted selection change, and CreateAutoTimeEntry records time only for EntryIDs
        ''' present here.
        ''' </summary>
        Public Property SelectedMailItemsDateOpened As New Dictionary(Of String, DateTimeOffset)

        ''' <summary>
        ''' Tracks the inline reply being written: InlineResponse sets it and starts recording, and
        ''' InlineResponseClose reads it, then sets it to Nothing for drafts.
        ''' </summary>
        Public Property SelectedInlineItemDetails As New PelvaVikInfo

        Public Property BillableAttachments As New List(Of BillableAttachment)

        Public Property Dispatcher As Dispatcher

        ''' <summary>
        ''' Shares the appointment collection key with SuperDiaryAPIAppointmentCollection;
        ''' InspectorCloseAppointment removes a SuperDiary appointment's entry from both at once.
        ''' </summary>
        Public Property OpenCriticalDateAppointments As New Dictionary(Of String, OpenedCriticalDateAppointment)

        Public ReadOnly Property Visible As Boolean
            Get
                ' Re-evaluated on every read by asking FileSystem.IsApplicationVisible about
                ' "Outlook"; nothing is cached.
                Return Global.BrilaTro.Tools.FileSystem.FileSystem.IsApplicationVisible("Outlook")
            End Get
        End Property

        ''' <summary>
        ''' The single mail selected at the last accepted selection change. ExplorerChangeIsValid
        ''' compares its EntryID to ignore repeat events for the same mail, and
        ''' ExplorerSelectionChange releases it before replacing it.
        ''' </summary>
        Public LastSelectedMailItem As Microsoft.Office.Interop.Outlook.MailItem

        ''' <summary>
        ''' DocumentGUIDs of emails that LEAPItemSent moved to LEAPSentItems. When LEAPItemSent next
        ''' meets one of these GUIDs, it skips sending XML and removes the GUID, so each moved email
        ''' is skipped exactly once.
        ''' </summary>
        Private MovedFromDefaultSentFolder As New List(Of Guid)

        ''' <summary>
        ''' Internet message id last passed to ChangeParentAutoTimeRecordingStatus;
        ''' InlineResponseClose restarts recording for it and then sets it to Nothing.
        ''' </summary>
        Private PausedTimeEntryEmailInternetMessage As String = Nothing

        ''' <summary>
        ''' Document GUID string mapped to the legislation-search XElement; AddCallBack keeps the
        ''' first element stored for a GUID.
        ''' </summary>
        Private _callbackList As New Dictionary(Of String, XElement)

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("Outlook")

        Public Delegate Sub ConfigureRibbonDelegate()

        Public Function GetCallBack(documentGuid As String) As XElement
            ' Scans the dictionary rather than indexing it; FirstOrDefault over the projected
            ' values gives Nothing when the GUID has no entry.
            Return (From n In _callbackList Where n.Key = documentGuid Select n.Value).FirstOrDefault
        End Function

        ''' <summary>
        ''' Adds a callback xelement to the list of callback. This is used for the callback details for legislation search.
        ''' </summary>
        ''' <param name="documentGuid">guid of the document to be saved. (This is to be matched to the guid of the source document.</param>
        ''' <param name="xelement">The xml string from legislation search to pass to save the document.</param>
        ''' <remarks></remarks>
        Public Sub AddCallBack(documentGuid As String, xelement As XElement)
            ' A second add for the same GUID is ignored, so the first XElement stays and
            ' Dictionary.Add never throws on a duplicate.
            If Not _callbackList.ContainsKey(documentGuid) Then
                _callbackList.Add(documentGuid, xelement)
            End If
        End Sub

        Public Sub RemoveCallBack(documentGuid As String)
            ' Dictionary.Remove returns False for an absent key instead of throwing, so removing
            ' an unknown GUID is harmless.
            _callbackList.Remove(documentGuid)
        End Sub

        Friend Sub AddUserAlias(sAlias As String)
            ' With the case-insensitive comparer, "jsmith" and "JSMITH" count as one alias, so
            ' only the first spelling is stored.
            If Not UserAlias.Contains(sAlias, New LEAPCaseInsensitiveEqualityComparer) Then
                UserAlias.Add(sAlias)
            End If
        End Sub

        Friend Function IsCurrentUser(sNameToCompare As String) As Boolean
            Dim booRetVal As Boolean

            ' Returns False for any name while the alias list is empty, which is the case until
            ' OutlookMiscellaneous.PopulateUserAlias has filled it.
            booRetVal = UserAlias.Contains(sNameToCompare, New LEAPCaseInsensitiveEqualityComparer)
            Return booRetVal
        End Function

        ''' <summary>
        ''' Entry point for a newly opened inspector. It dispatches on the item's Class to the
        ''' appointment, mail or task handler and ignores other classes; any exception, including
        ''' the BrilaTroException that NewInspectorEmail rethrows, is logged and shown here instead
        ''' of propagating.
        ''' </summary>
        Public Sub NewInspector(ByVal oItem As Object)

            Try
                If oItem Is Nothing Then
                    Exit Sub
                End If

                If Not (oItem.Class Is Nothing) Then
                    Select Case oItem.Class
                        Case Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment
                            NewInspectorAppointment(oItem)
                        Case Microsoft.Office.Interop.Outlook.OlObjectClass.olMail

                            NewInspectorEmail(oItem)
                        Case Microsoft.Office.Interop.Outlook.OlObjectClass.olTask

                            ' Items reaching this handler come from an inspector, so
                            ' isFromExplorer is False and IsCreatedFromExplorer is never set for
                            ' them.
                            NewInspectorTask(oItem, False)

                    End Select
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

        End Sub

        ''' <summary>
        ''' Chooses between SuperDiary and legacy handling. A SuperDiary item in a firm that does
        ''' not use SuperDiary prompts the user: Yes converts the item in place and routes it to the
        ''' legacy handler, No keeps it on the SuperDiary path.
        ''' </summary>
        Private Sub NewInspectorAppointment(oItem As Object)

            Dim isSuperdiaryItem = SuperDiary.SuperDiary.IsSuperdiaryItem(oItem)

            ' And evaluates both operands, so IsFirmUsingSuperDiary is called for every
            ' appointment, not only SuperDiary ones.
            If isSuperdiaryItem And Not SuperDiary.SuperDiary.IsFirmUsingSuperDiary() Then
                If MsgBox("This appointment is a superdiary appointment and may not work in legacy mode. Do you want to convert it to a legacy appointment?", MsgBoxStyle.YesNo, "Confirm") = MsgBoxResult.Yes Then
                    SuperDiary.SuperDiary.ConvertSuperdiaryItemToLegacy(oItem)
                    isSuperdiaryItem = False
                End If
            End If

            If isSuperdiaryItem Then
                NewInspectorSuperDiaryAppointment(oItem)
            Else
                NewInspectorLeapAppointment(oItem)
            End If
        End Sub

        ''' <summary>
        ''' Registers a legacy appointment once per inspector: an item already in the collection or
        ''' a recurring item is left alone; errors are logged and shown.
        ''' </summary>
        Private Sub NewInspectorLeapAppointment(oItem As Object)
            Dim oLEAPAppointment As LEAPAppointment = Nothing

            Try
                If oItem Is Nothing Then
                    Exit Sub
                End If

                If OutlookMiscellaneous.GetItemFromCollection(oItem, oLEAPAppointment) = LEAPFunctionResult.Success Then
                    Exit Sub
                End If

                ' Recurring appointments are never wrapped or stored, so InspectorCloseAppointment
                ' finds nothing to remove for them.
                If oItem.IsRecurring = True Then
                    Exit Sub
                End If

                ' The wrapper's AppointmentGUID becomes the key; the GetItemFromCollection check
                ' above keeps the same item from being added twice, which would make Hashtable.Add
                ' throw.
                oLEAPAppointment = New LEAPAppointment(oItem)

                'Add the LEAP appointment to the collection of LEAP Appointments
                LEAPAppointmentCollection.Add(oLEAPAppointment.AppointmentGUID, oLEAPAppointment)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oLEAPAppointment = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' SuperDiary counterpart of NewInspectorLeapAppointment. It skips items without a
        ''' GlobalAppointmentID because that ID is the collection key, and it marks never-saved
        ''' items as new.
        ''' </summary>
        Private Sub NewInspectorSuperDiaryAppointment(oItem As Object)
            Dim oSuperDiaryAPIAppointment As SuperDiaryAPIAppointment = Nothing

            Try

                If oItem Is Nothing Then
                    Return
                End If

                ' A blank GlobalAppointmentID cannot serve as a collection key, so such items are
                ' not tracked at all.
                If String.IsNullOrWhiteSpace(oItem.GlobalAppointmentID) Then
                    Return
                End If

                If OutlookMiscellaneous.GetItemFromSuperDiaryApiCollection(oItem, oSuperDiaryAPIAppointment) = LEAPFunctionResult.Success Then
                    Return
                End If

                If oItem.IsRecurring = True Then
                    Return
                End If

                oSuperDiaryAPIAppointment = New SuperDiaryAPIAppointment(oItem, "", "", "")

                ' An item with no EntryID has never been saved to a store, which is what IsNew
                ' records on the wrapper.
                If String.IsNullOrWhiteSpace(CType(oItem, Microsoft.Office.Interop.Outlook.AppointmentItem).EntryID) Then
                    oSuperDiaryAPIAppointment.IsNew = True
                End If

                SuperDiaryAPIAppointmentCollection.Add(oSuperDiaryAPIAppointment.AppointmentItem.GlobalAppointmentID, oSuperDiaryAPIAppointment)

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oSuperDiaryAPIAppointment = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Reads OpenedPelvaVikMatterDetails without SyncObject. If the query throws (a List
        ''' enumerator throws when the list changes mid-enumeration), it sleeps 500 ms and tries
        ''' again, three attempts in all. For example, failures on attempts one and two cost 1 s of
        ''' sleep, and a third failure is rethrown. No DocumentGUID match returns Nothing.
        ''' </summary>
        Public Function TryToGetEmailInfoFromCache(documentId As Guid) As PelvaVikInfo
            Dim tryCount = 0
            Dim PelvaVikInfoMatterDetails As PelvaVikInfo

            While tryCount < 3

                tryCount += 1

                Try
                    PelvaVikInfoMatterDetails = (From n As PelvaVikInfo In OpenedPelvaVikMatterDetails
                                                  Where n.DocumentGUID = documentId).FirstOrDefault()

                    Exit While

                Catch ex As Exception
                    _logger.Error(ex, Nothing)

                    ' tryCount is 1 or 2 on the retrying branches; at 3 the exception goes back to
                    ' the caller.
                    If tryCount < 3 Then
                        Thread.Sleep(500)
                    Else
                        Throw ex
                    End If
                End Try
            End While

            Return PelvaVikInfoMatterDetails

        End Function

        ''' <summary>
        ''' Reconciles a newly opened email wrapper with its cached details. A wrapper with no
        ''' matter removes the cache entry; otherwise the cache's matter overwrites the wrapper's
        ''' and the cache takes the wrapper's identifiers. With no cache entry, a wrapper that has a
        ''' matter gets a new entry added.
        ''' </summary>
        Private Sub CheckOpenedPelvaVikMatterDetails(entryId As String, pelvaVik As PelvaVik)

            ' True when the wrapper carries no matter; it decides between removal and update, and
            ' it blocks creating a cache entry when nothing is cached.
            Dim clearEmailDetails = (pelvaVik.MatterGUID = Guid.Empty)
            Dim emailDetails = TryToGetEmailInfoFromCache(pelvaVik.DocumentGUID)

            If Not emailDetails Is Nothing Then

                SyncLock SyncObject
                    ' Update Matter Guid on details cached previously
                    If clearEmailDetails Then
                        _logger.ForContext("CachedDetails", emailDetails, True).Info("Email's matter guid is empty, removing from cache")
                        ' RemovePelvaVikMatterDetails takes SyncObject again. SyncLock is
                        ' re-entrant on the same thread, so this nested call does not block.
                        RemovePelvaVikMatterDetails(emailDetails)
                    Else
                        ' The cache wins here: a wrapper on matter A whose cached entry says
                        ' matter B ends up on B, with B's file number.
                        If emailDetails.MatterGuid <> pelvaVik.MatterGUID Then
                            pelvaVik.MatterGUID = emailDetails.MatterGuid
                            pelvaVik.MatterFileNumber = emailDetails.MatterFileNumber
                        End If
                        ' Update Document GUID, entry id and internet message id since if user opens a non LEAP email in outlook, these details weren't properly saved 
                        emailDetails.EntryId = entryId
                        emailDetails.InternetMessageId = pelvaVik.InternetMessageId
                        emailDetails.ConversationId = pelvaVik.ConversationId
                        emailDetails.FirmGuid = My.AutomationSettings.FirmGUID
                        emailDetails.DocumentGUID = pelvaVik.DocumentGUID
                        emailDetails.OriginDocumentGUID = pelvaVik.OriginDocumentGUID
                        emailDetails.EmailDateTime = pelvaVik.EmailDateTime
                    End If
                End SyncLock

            ElseIf Not clearEmailDetails Then
                ' Email details may already exist in the collection from In the ProcessMailTimeEntryExplorer
                ' if explorer change occurred before inspectorEmail event
                emailDetails = New PelvaVikInfo() With {.EntryId = entryId, .InternetMessageId = pelvaVik.InternetMessageId,
                    .ConversationId = pelvaVik.ConversationId,
                    .FirmGuid = My.AutomationSettings.FirmGUID, .MatterGuid = pelvaVik.MatterGUID,
                    .MatterFileNumber = pelvaVik.MatterFileNumber,
                    .IsMatterBased = True, .DocumentGUID = pelvaVik.DocumentGUID,
                    .OriginDocumentGUID = pelvaVik.OriginDocumentGUID,
                    .EmailDateTime = pelvaVik.EmailDateTime}

                ' AddPelvaVikMatterDetails ignores details with a blank InternetMessageId, so
                ' such emails are never cached here.
                AddPelvaVikMatterDetails(emailDetails)

            End If

        End Sub

        ''' <summary>
        ''' Handles a mail inspector in order: ignore external or already-tracked items, wrap the
        ''' item and clear its advanced activity properties, give it a unique DocumentGUID,
        ''' reconcile with the cache, look up server matter info, inherit a reply parent's matter,
        ''' then register it and set its origin. Errors are rethrown as BrilaTroException.
        ''' </summary>
        Private Sub NewInspectorEmail(ByVal oItem As Object)
            _logger.Debug("********NewInspectorEmail***********")
            Dim oPelvaVik As PelvaVik = Nothing

            Try

                If OutlookEmail.IsExternalMessage(oItem) Then
                    Exit Sub
                End If


                If OutlookMiscellaneous.GetItemFromCollection(oItem, oPelvaVik) = LEAPFunctionResult.Success Then
                    Exit Sub
                End If

                'Create an instance of the LEAP object
                oPelvaVik = New PelvaVik(oItem)
                If Not oPelvaVik.AdvancedActivityProperties Is Nothing Then
                    oPelvaVik.AdvancedActivityProperties = Nothing
                End If

                ' The new GUID keeps the EmailCollection.Add further down from throwing when
                ' another open email already holds this DocumentGUID.
                If EmailCollection.ContainsKey(oPelvaVik.DocumentGUID) Then
                    oPelvaVik.DocumentGUID = Guid.NewGuid
                End If

                ' If not saved to matter then check if the document guid is also in the collection

                If oItem.SentOn <> #1/1/4501# And oItem.Sent = False Then

                    ' Reached only when SentOn differs from the 1/1/4501 value while Sent is
                    ' False; GUIDExistsInCollection then decides whether this GUID is already
                    ' taken and a fresh one is needed.
                    If OutlookMiscellaneous.GUIDExistsInCollection(oPelvaVik) Then
                        oPelvaVik.DocumentGUID = Guid.NewGuid
                    End If

                End If

                ' Runs before the IsMatterBased test and the parent lookup, so any matter copied
                ' from the cache is already on the wrapper when those checks read it.
                CheckOpenedPelvaVikMatterDetails(oItem.EntryId, oPelvaVik)

                If Not oPelvaVik.IsMatterBased Then
                    ' Only non-matter emails query the server; GetServerEmailMatterInfo gives
                    ' Nothing for a blank id, a missing token or any failure, so ServerMatterInfo
                    ' may stay Nothing.
                    oPelvaVik.ServerMatterInfo = GetServerEmailMatterInfo(oPelvaVik.InternetMessageId)
                End If

                'Check to see if this is a new email with REPLY/REPLY ALL/FORWARD prefix, and matter guid is empty
                '(i.e. not saved from front end or server), and user clicks on reply/replyall/forward from outlook
                If Not OpenedPelvaVikMatterDetails Is Nothing _
                    AndAlso oItem.Sent = False _
                    AndAlso oItem.SentOn = #1/1/4501# Then
                    'Check to see if the opened leap email is in the opened leap email matter details collection
                    Dim existingPelvaVikInfoMatterDetail As PelvaVikInfo = GetParentPelvaVikInfo(oPelvaVik)

                    ' Inherits only from a parent in the configured firm that is matter-based and
                    ' whose DocumentGUID differs, so an email cannot become its own parent.
                    If Not existingPelvaVikInfoMatterDetail Is Nothing _
                        AndAlso existingPelvaVikInfoMatterDetail.FirmGuid = My.AutomationSettings.FirmGUID _
                        AndAlso existingPelvaVikInfoMatterDetail.IsMatterBased _
                        AndAlso oPelvaVik.DocumentGUID <> existingPelvaVikInfoMatterDetail.DocumentGUID _
                        Then

                        _logger.Info($"NewInspectorEmail: Email {GetEmailName(oPelvaVik)} is being assigned to matter {existingPelvaVikInfoMatterDetail.MatterFileNumber}- {existingPelvaVikInfoMatterDetail.MatterGuid} due to user {My.Staff.Staff.StaffGUID}")
                        oPelvaVik.SetActualMatterBasedDetail(existingPelvaVikInfoMatterDetail.MatterFileNumber, existingPelvaVikInfoMatterDetail.MatterGuid, "", False, False)
                        oPelvaVik.NewEmailFlag = True

                        oPelvaVik.FrontEndReplyOrForward = True

                        ' Origin and conversation ids come from the parent; SetOriginGuid below
                        ' can still replace OriginDocumentGUID if the body holds auto-routing
                        ' properties.
                        oPelvaVik.OriginDocumentGUID = existingPelvaVikInfoMatterDetail.OriginDocumentGUID
                        oPelvaVik.ConversationId = existingPelvaVikInfoMatterDetail.ConversationId

                    End If
                End If

                'Add the LEAP Email to the EmailCollection collection
                EmailCollection.Add(oPelvaVik.DocumentGUID, oPelvaVik)

                ' With False, only auto-routing properties parsed from the body change
                ' OriginDocumentGUID; it is not defaulted to DocumentGUID here.
                SetOriginGuid(oPelvaVik, False)
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            Finally
                oPelvaVik = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Finds the cached details of the email this one replies to by matching
        ''' ParentInternetMessageId. It searches the opened-email list first and the
        ''' explorer-selection list second, and only entries with a non-blank id and a non-empty
        ''' MatterGuid qualify, so a blank parent id never matches. The first match wins and is
        ''' logged.
        ''' </summary>
        Public Function GetParentPelvaVikInfo(oPelvaVik As PelvaVik) As PelvaVikInfo
            Dim agetParentPelvaVikInfo As PelvaVikInfo = Nothing

            ' This query reads the opened list directly, without SyncObject or the retries used by
            ' TryToGetEmailInfoFromCache.
            If Not OpenedPelvaVikMatterDetails Is Nothing AndAlso OpenedPelvaVikMatterDetails.Count > 0 Then

                'If new inspector email is registered for reply or reply all
                agetParentPelvaVikInfo = (From p In OpenedPelvaVikMatterDetails
                                           Where Not String.IsNullOrWhiteSpace(p.InternetMessageId) AndAlso
                                       p.InternetMessageId = oPelvaVik.ParentInternetMessageId AndAlso
                                       p.MatterGuid <> Guid.Empty).FirstOrDefault()

            End If

            'If email was originally saved via LEAP and its parent saved via MS server
            If (agetParentPelvaVikInfo Is Nothing) Then

                If Not SelectedPelvaVikFromExplorerMatterDetails Is Nothing AndAlso SelectedPelvaVikFromExplorerMatterDetails.Count > 0 Then

                    agetParentPelvaVikInfo = (From p In SelectedPelvaVikFromExplorerMatterDetails
                                               Where Not String.IsNullOrWhiteSpace(p.InternetMessageId) AndAlso
                                            p.InternetMessageId = oPelvaVik.ParentInternetMessageId AndAlso
                                            p.MatterGuid <> Guid.Empty).FirstOrDefault()
                End If
            End If

            If agetParentPelvaVikInfo IsNot Nothing Then
                _logger.ForContext("ParentInternetMessageId", oPelvaVik.ParentInternetMessageId, False).ForContext("ParentPelvaVikInfo", agetParentPelvaVikInfo, True).Info("Match found.")
            End If

            Return agetParentPelvaVikInfo
        End Function

        ''' <summary>
        ''' Dispatches a task to the SuperDiary or legacy handler; isFromExplorer affects only the
        ''' legacy path.
        ''' </summary>
        Public Sub NewInspectorTask(oItem As Object, Optional isFromExplorer As Boolean = False)
            If SuperDiary.SuperDiary.IsSuperdiaryItem(oItem) Then

                NewInspectorSuperdiaryAPITask(oItem)

            Else

                NewInspectorLeapTask(oItem, isFromExplorer)

            End If
        End Sub

        ''' <summary>
        ''' Registers a SuperDiary task once: an item already found through
        ''' GetItemFromSuperDiaryApiCollection, or a TaskGUID already present, adds nothing; errors
        ''' are rethrown as BrilaTroException.
        ''' </summary>
        Private Sub NewInspectorSuperdiaryAPITask(oItem As Object)

            Dim oSuperDiaryTaskItem As SuperDiaryAPITask = Nothing

            Try
                If oItem Is Nothing Then
                    Return
                End If

                'Check to see if the Outlook Item has already been added to the collection
                If OutlookMiscellaneous.GetItemFromSuperDiaryApiCollection(oItem, oSuperDiaryTaskItem) = LEAPFunctionResult.Success Then
                    Return
                End If
                oSuperDiaryTaskItem = New SuperDiaryAPITask(oItem, "", "", "", "", "", True)

                If Not SuperDiaryApiTaskCollection.ContainsKey(oSuperDiaryTaskItem.TaskGUID) Then
                    SuperDiaryApiTaskCollection.Add(oSuperDiaryTaskItem.TaskGUID, oSuperDiaryTaskItem)
                End If

            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            Finally
                oSuperDiaryTaskItem = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Registers a legacy task once, marks it when created from the explorer, and strips its
        ''' LEAP properties if the task is reported deleted; errors are rethrown as
        ''' BrilaTroException.
        ''' </summary>
        Private Sub NewInspectorLeapTask(oItem As Object, Optional isFromExplorer As Boolean = False)
            Dim oLeapTask As LEAPTask = Nothing

            Try
                If oItem Is Nothing Then
                    Exit Sub
                End If

                'Check to see if the Outlook Item has already been added to the collection
                If OutlookMiscellaneous.GetItemFromCollection(oItem, oLeapTask) = LEAPFunctionResult.Success Then
                    Exit Sub
                End If

                oLeapTask = New LEAPTask(oItem)

                ' The flag is only ever set to True here, so a False argument keeps whatever the
                ' LEAPTask constructor set.
                If isFromExplorer Then oLeapTask.IsCreatedFromExplorer = isFromExplorer

                'Add the Object Identifier to the collection
                If Not LEAPTaskCollection.ContainsKey(oLeapTask.TaskGUID) Then
                    LEAPTaskCollection.Add(oLeapTask.TaskGUID, oLeapTask)
                End If

                ' Runs after the task is stored, so a deleted task stays in LEAPTaskCollection but
                ' without its LEAP properties.
                If oLeapTask.IsTaskDeleted() Then
                    oLeapTask.RemoveLeapProperties()
                End If

            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            Finally
                oLeapTask = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Sets OriginDocumentGUID from auto-routing properties found in the message body; each
        ''' parsed entry overwrites the last, so with GUIDs X then Y the origin ends as Y. Only when
        ''' bSetNewDocumentGUID is True and no origin was found does it fall back to DocumentGUID.
        ''' </summary>
        Public Sub SetOriginGuid(ByRef oPelvaVik As PelvaVik, bSetNewDocumentGUID As Boolean)
            Dim oLEAPProps As New List(Of LEAPAutoRoutingProps)

            'Check .msg non leap creation
            OutlookMiscellaneous.ParseMessageBodyForAutoRouting(oPelvaVik, oLEAPProps)

            If oLEAPProps.Count <> 0 Then
                For Each props In oLEAPProps
                    oPelvaVik.OriginDocumentGUID = props.OriginDocumentGUID.ToGUID()
                Next
            End If


            'set the originguid to the documentguid
            If bSetNewDocumentGUID AndAlso oPelvaVik.OriginDocumentGUID = Guid.Empty Then
                ' Every call in this module passes False, so this fallback runs only for callers
                ' elsewhere that pass True.
                oPelvaVik.OriginDocumentGUID = oPelvaVik.DocumentGUID
            End If
        End Sub

        ''' <summary>
        ''' A send is treated as a possible inline reply only when the email has no matter, is not
        ''' marked DoNotAssignToMatter, the explorer list exists and the item has a non-empty
        ''' ConversationIndex.
        ''' </summary>
        Private Function EmailCouldBeAnInlineResponse(oPelvaVik As PelvaVik) As Boolean
            Return Not oPelvaVik.IsMatterBased _
                AndAlso Not oPelvaVik.DoNotAssignToMatter _
                AndAlso Not SelectedPelvaVikFromExplorerMatterDetails Is Nothing _
                AndAlso oPelvaVik.MailItem.ConversationIndex <> ""
        End Function

        ''' <summary>
        ''' Returns the cached explorer entry whose InternetMessageId equals this email's parent id,
        ''' but only when exactly one item is selected. Unlike GetParentPelvaVikInfo it does not
        ''' filter on MatterGuid, so LEAPItemSent checks IsMatterBased itself.
        ''' </summary>
        Private Function GetParentEmailFromExplorerSelection(oPelvaVik As PelvaVik) As PelvaVikInfo
            Dim selectedEmailInfoFromExplorer As PelvaVikInfo = Nothing

            If Not OutlookApplication.ActiveExplorer Is Nothing AndAlso
                Not OutlookApplication.ActiveExplorer.Selection Is Nothing AndAlso
                        OutlookApplication.ActiveExplorer.Selection.Count = 1 Then

                Dim paramInReplyTo = oPelvaVik.ParentInternetMessageId

                If Not String.IsNullOrWhiteSpace(paramInReplyTo) Then

                    'Assign email to the same matter as the inreplyto email
                    selectedEmailInfoFromExplorer = (From p In SelectedPelvaVikFromExplorerMatterDetails
                                                     Where Not String.IsNullOrWhiteSpace(p.InternetMessageId) AndAlso
                                                 p.InternetMessageId = paramInReplyTo).FirstOrDefault

                    If Not selectedEmailInfoFromExplorer Is Nothing Then
                        _logger.Info($"Parent's internet message id is the same as inreplyto : {paramInReplyTo} - {selectedEmailInfoFromExplorer.InternetMessageId}, previous entry id {selectedEmailInfoFromExplorer.EntryId}")
                        Return selectedEmailInfoFromExplorer
                    End If
                End If
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Handles an email being sent. A fresh wrapper is built, an inline reply inherits the
        ''' selected parent's matter, and the sent XML is sent when the email will be saved to a
        ''' matter. First-time assignments are saved and may be moved to LEAPSentItems. The
        ''' wrapper's MailItem is always released in Finally.
        ''' </summary>
        Public Sub LEAPItemSent(oMailItem As Object)
            Dim sLEAPCategory As String = String.Empty
            Dim oPelvaVik As PelvaVik = Nothing
            Dim isFirstSentSave = False
            Try

                If oMailItem Is Nothing Then
                    Exit Sub
                End If

                If oMailItem.Class <> Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                    Exit Sub
                End If

                oPelvaVik = New PelvaVik(oMailItem)

                ' Inline replies sent from the reading pane never pass through NewInspectorEmail,
                ' so they pick up the parent's matter here instead.
                If EmailCouldBeAnInlineResponse(oPelvaVik) Then

                    Dim selectedEmailInfoFromExplorer As PelvaVikInfo = GetParentEmailFromExplorerSelection(oPelvaVik)

                    'User replied to the explorer-selected email 
                    If Not selectedEmailInfoFromExplorer Is Nothing _
                        AndAlso selectedEmailInfoFromExplorer.FirmGuid = My.AutomationSettings.FirmGUID _
                        AndAlso selectedEmailInfoFromExplorer.IsMatterBased _
                        AndAlso oPelvaVik.DocumentGUID <> selectedEmailInfoFromExplorer.DocumentGUID _
                        Then

                        'Assign the new email to the matter of the reply
                        oPelvaVik.SetInternalMatterDetail(selectedEmailInfoFromExplorer.MatterFileNumber, selectedEmailInfoFromExplorer.MatterGuid)

                        oPelvaVik.OriginDocumentGUID = selectedEmailInfoFromExplorer.OriginDocumentGUID
                        If oPelvaVik.OriginDocumentGUID = Guid.Empty Then
                            SetOriginGuid(oPelvaVik, False)
                        End If

                        ' Category, new-email flag and routing tag are set on the item;
                        ' isFirstSentSave then triggers the save and optional move below.
                        oPelvaVik.SetLeapCategory()

                        oPelvaVik.NewEmailFlag = True
                        oPelvaVik.InsertEmailRoutingTag()
                        isFirstSentSave = True

                        _logger.Info($"Sent email {GetEmailName(oPelvaVik)} is being assigned to matter {selectedEmailInfoFromExplorer.MatterGuid}- {selectedEmailInfoFromExplorer.MatterFileNumber} due to parent email {selectedEmailInfoFromExplorer.Name}")
                    End If
                End If

                ' Create the XML for the Sent LEAP Email when send occurs internally 
                ' or is parent is set to none and sent from front ends
                If IsEmailGoingToBeSavedToMatter(oPelvaVik.IsMatterBased, oPelvaVik.IsCardBased, oPelvaVik.FrontEndExternalMessage, oPelvaVik.MatterGUID, oPelvaVik.DocumentGUID, oMailItem.ReceivedTime) Then

                    ' A DocumentGUID in MovedFromDefaultSentFolder belongs to an email this method
                    ' already moved; that pass sends no XML and the Else branch drops the GUID.
                    If Not MovedFromDefaultSentFolder.Contains(oPelvaVik.DocumentGUID) Then

                        OutlookLeapMarkup.SendPelvaVikXML(oPelvaVik, PelvaVik.EmailSendType.Sent, Guid.Empty, True)

                        If oPelvaVik.NewEmailFlag Then
                            ' The new-email flag property is removed only after the XML has been
                            ' sent with the flag set.
                            oPelvaVik.RemoveLEAPProperty("LEAPNewEmailFlag")
                        End If

                        If isFirstSentSave Then
                            ' Saved before Move so the matter, category and routing tag set above
                            ' are stored on the item that is moved.
                            oPelvaVik.MailItem.Save()
                            ' move to the LEAP sent items folder
                            If My.OutlookSettings.MoveAssignedEmail Then
                                oPelvaVik.MailItem.Move(LEAPSentItems)
                                ' Recorded so that the next LEAPItemSent call for this
                                ' DocumentGUID skips sending XML once.
                                MovedFromDefaultSentFolder.Add(oPelvaVik.DocumentGUID)
                            End If
                        End If


                    Else
                        MovedFromDefaultSentFolder.Remove(oPelvaVik.DocumentGUID)
                    End If

                End If

                ' With False, only auto-routing properties from the body can change the origin
                ' here.
                SetOriginGuid(oPelvaVik, False)

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                If Not oPelvaVik Is Nothing Then
                    If Not oPelvaVik.MailItem Is Nothing Then
                        ' Only the wrapper's MailItem is released; the oMailItem argument stays
                        ' owned by the caller.
                        ElriZa.Services.Utils.ComObjects.Release(oPelvaVik.MailItem)
                    End If

                    oPelvaVik = Nothing
                End If
            End Try
        End Sub

        Private Function IsEmailGoingToBeSavedToMatter(isMatterBased As Boolean,
                                                       isCardBased As Boolean,
                                                       frontEndExternalMessage As Boolean,
                                                       matterGuid As Guid,
                                                       documentGuid As Guid,
                                                       receivedTime As Date)
            ' Matter-based emails, or card-based ones not flagged as front-end external, are
            ' saved. An item received more than a minute ago is saved only if the matter lacks it:
            ' received 10:00 and checked 10:00:30 gives 0.5 min and True at once, checked 10:05
            ' gives 5 min and asks DocumentAlreadyExists.
            If (isMatterBased Or (isCardBased And Not frontEndExternalMessage)) Then
                If Now.Subtract(receivedTime).TotalMinutes > 1 Then
                    Return Not DocumentAlreadyExists(matterGuid, documentGuid)
                End If

                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' If a document of the same guid already exists in the system as a non oft document, then do not save the oft.
        ''' </summary>
        ''' <param name="matterGuid">The guid of the matter to check</param>
        ''' <param name="documentGuid">The guid of the document to check.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DocumentAlreadyExists(matterGuid As Guid, documentGuid As Guid) As Boolean
            Try
                ' Loads the matter's whole document list and matches RecordId against
                ' Guid.ToString(), which yields the lowercase hyphenated form, so ids stored in
                ' another format do not match.
                Dim existingDocument = (From a In My.Matters.MatterInformation.GetDocList(matterGuid, False).DocumentList.Elements() Where
                               a.Element("RecordId").Value = documentGuid.ToString()).FirstOrDefault()

                If Not existingDocument Is Nothing Then
                    ' A match whose Type is "oft" does not count, so an oft copy never blocks the
                    ' save.
                    If existingDocument.Element("Type").Value <> "oft" Then
                        _logger.Info($"{documentGuid} already in {matterGuid}. Skipping save")
                        Return True
                    End If
                End If
            Catch ex As Exception
                ' Any failure, such as the document list being unavailable, is logged and treated
                ' as "not found", so the caller goes ahead with the save.
                _logger.Error(ex, Nothing)
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Shutdown cleanup: it logs off the RDO session, sets every collection to Nothing,
        ''' final-releases the application and folder COM objects, then clears their references.
        ''' </summary>
        Public Sub TurnTheLightsOff()

            ' Resume Next lets every later step run even if an earlier one throws, for example
            ' Logoff when RDOSession was never created.
            On Error Resume Next

            RDOSession.Logoff

            RDOSession = Nothing

            LEAPAppointmentCollection = Nothing
            LEAPTaskCollection = Nothing
            ExplorerCollection = Nothing
            EmailCollection = Nothing
            SuperDiaryAPIAppointmentCollection = Nothing
            SuperDiaryApiTaskCollection = Nothing

            ElriZa.Services.Utils.ComObjects.FinalRelease(OutlookApplication)
            ElriZa.Services.Utils.ComObjects.FinalRelease(LEAPInbox)
            ElriZa.Services.Utils.ComObjects.FinalRelease(LEAPSentItems)
            ElriZa.Services.Utils.ComObjects.FinalRelease(OutlookInbox)
            ElriZa.Services.Utils.ComObjects.FinalRelease(OutlookSentItems)
            ElriZa.Services.Utils.ComObjects.FinalRelease(OutlookDeletedItems)
            ElriZa.Services.Utils.ComObjects.FinalRelease(OutlookTaskItems)

            OutlookApplication = Nothing
            LEAPInbox = Nothing
            LEAPSentItems = Nothing
            OutlookInbox = Nothing
            OutlookSentItems = Nothing
            OutlookDeletedItems = Nothing
            OutlookTaskItems = Nothing
        End Sub

        ''' <summary>
        ''' Sets up the add-in once OutlookApplication is assigned. It returns Failure without
        ''' setting anything up when Outlook has no explorer and no active inspector. Otherwise it
        ''' binds the RDO session to Outlook's MAPI session, creates mail references and fills the
        ''' user aliases. It starts background threads for conflicting add-ins and optional
        ''' housekeeping; those threads are not joined, so Success can return before they finish.
        ''' </summary>
        Public Function Initialise() As LEAPFunctionResult
            Dim eFunctionResult As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try

                _logger.Debug($"Outlook Explorer Count: {OutlookApplication.Explorers.Count}")

                If OutlookApplication.Explorers.Count = 0 AndAlso IsNothing(OutlookApplication.ActiveInspector) Then
                    _logger.Info("Outlook explorers count is 0 and the Active Inspector is Nothing")
                    ' Exit Try keeps the Failure result and skips every setup step below.
                    Exit Try
                End If

                _logger.Debug("Create new LEAPRedemption.LEAPRDOSession")
                ' After creation the session is given Outlook's MAPIOBJECT on the next line, so
                ' both work on one logged-on MAPI session.
                RDOSession = CreateObject("LEAPRedemption.LEAPRDOSession", "")

                'Log on to the RDO Session
                RDOSession.MAPIOBJECT = OutlookApplication.Session.MAPIOBJECT

                OutlookMiscellaneous.CreateMailReferences()

                Dim whileLoading = New Thread(AddressOf OutlookMiscellaneous.UnloadConflictingAddins)
                whileLoading.Start()

                ' Runs on the calling thread, so IsCurrentUser has aliases to compare as soon as
                ' Initialise returns.
                OutlookMiscellaneous.PopulateUserAlias()

                If My.OutlookSettings.CleanContactsAtStartup Then
                    Dim whileLoadingCleanContactsFolder = New Thread(AddressOf OutlookHouseKeeping.CleanContactsFolder)
                    whileLoadingCleanContactsFolder.Start()
                End If

                If My.OutlookSettings.CleanMatterBasedCache Then
                    Dim whileLoadingCleanMatterBasedCache = New Thread(AddressOf OutlookHouseKeeping.ClearMatterBasedCache)

                    whileLoadingCleanMatterBasedCache.Start()
                End If

                ' Debug-email cleanup needs both settings on; either one alone starts no thread.
                If My.AutomationSettings.SendDebugEmails Then
                    If My.AutomationSettings.DebugEmailsSentForUser Then
                        Dim whileCleaningUpDebugEmails = New Thread(AddressOf OutlookHouseKeeping.CleanDebugEmails)

                        whileCleaningUpDebugEmails.Start()
                    End If
                End If

                eFunctionResult = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            _logger.Debug("Outlook Initialise: " & eFunctionResult.ToString)
            Return eFunctionResult
        End Function

        ''' <summary>
        ''' Stops tracking a closed appointment. A SuperDiary item is removed from both its
        ''' collection and OpenCriticalDateAppointments under the same key. A legacy item gets
        ''' CloseAppointment, then stays tracked if bPerformSavedCheck is set and it is matter-based
        ''' and unsaved. IsSuperdiaryItem is called outside the Try, so its exceptions reach the
        ''' caller.
        ''' </summary>
        Public Sub InspectorCloseAppointment(oAppointmentItem As Object, bPerformSavedCheck As Boolean)
            Dim oLEAPAppointment As LEAPAppointment = Nothing
            Dim isSuperDiaryItem As Boolean

            isSuperDiaryItem = SuperDiary.SuperDiary.IsSuperdiaryItem(oAppointmentItem)

            Try
                If isSuperDiaryItem Then
                    Dim oSuperDiaryAPIAppointment As SuperDiaryAPIAppointment = Nothing

                    If Not oAppointmentItem Is Nothing Then
                        If OutlookMiscellaneous.GetItemFromSuperDiaryApiCollection(oAppointmentItem, oSuperDiaryAPIAppointment) = LEAPFunctionResult.Success Then
                            SuperDiaryAPIAppointmentCollection.Remove(
                                OutlookMiscellaneous.GetAppointmentCollectionKey(oSuperDiaryAPIAppointment.AppointmentItem))
                            OpenCriticalDateAppointments.Remove(OutlookMiscellaneous.GetAppointmentCollectionKey(oSuperDiaryAPIAppointment.AppointmentItem))
                        End If
                    End If
                Else
                    If OutlookMiscellaneous.GetItemFromCollection(oAppointmentItem, oLEAPAppointment) = LEAPFunctionResult.Success Then

                        oLEAPAppointment.CloseAppointment()

                        ' For example, with bPerformSavedCheck True, a matter-based appointment
                        ' and Saved False, the entry stays in LEAPAppointmentCollection.
                        If bPerformSavedCheck AndAlso oLEAPAppointment.IsMatterBased AndAlso oLEAPAppointment.AppointmentItem.Saved = False Then
                            Exit Try
                        End If

                        LEAPAppointmentCollection.Remove(oLEAPAppointment.AppointmentGUID)
                    End If
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Sub

        ''' <summary>
        ''' Handles an item added to Deleted Items. SuperDiary items are ignored. A matter-based
        ''' appointment is removed from its matter. A task loses its matter details when
        ''' matter-based, and every task then goes through LEAPSaveAndDiscardObject(False).
        ''' </summary>
        Public Sub OutlookDeletedItemsItemAdd(oItem As Object)
            Dim oLEAPAppointment As LEAPAppointment
            Dim oLEAPTask As LEAPTask

            Try
                Dim isSuperdiaryItemChecker As ISuperDiaryChecker = New SuperDiaryChecker(New SuperDiaryOutlookItem(oItem))

                If isSuperdiaryItemChecker.IsSuperDiary() Then
                    Exit Try
                End If

                Select Case oItem.Class
                    Case Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment

                        oLEAPAppointment = New LEAPAppointment(oItem)

                        If oLEAPAppointment.IsMatterBased = False Then
                            Exit Sub
                        End If

                        oLEAPAppointment.RemoveFromMatter()

                    Case Microsoft.Office.Interop.Outlook.OlObjectClass.olTask
                        oLEAPTask = New LEAPTask(oItem)

                        If oLEAPTask.IsMatterBased Then
                            oLEAPTask.RemoveMatterDetails()
                        End If

                        oLEAPTask.LEAPSaveAndDiscardObject(False)

                End Select

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ' Errors whose message contains "moved or deleted" are only logged; all other
                ' errors are also shown to the user.
                If Not ex.Message.Contains("moved or deleted") Then
                    ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
                End If

            End Try

        End Sub

        ''' <summary>
        ''' Handles a new inbox item: only mail that is not a recall message is processed. An item
        ''' owned by another user instance, unless external, is stripped of LEAP properties and
        ''' given a DocumentGUID. Auto-routing runs when enabled and no matter is set, and the item
        ''' is saved. Errors are only logged, never shown.
        ''' </summary>
        Public Sub OutlookInboxItemAdd(Item As Object)
            Dim docGuids As New List(Of Object)
            Dim recallClass = "IPM.Outlook.Recall"

            Try
                'Check to see if the item is a mailitem,
                If (Item.Class <> Microsoft.Office.Interop.Outlook.OlObjectClass.olMail _
                    Or Item.MessageClass = recallClass) Then

                    Exit Sub
                End If

                Dim itemEntryId = Item.EntryId

                'Create an instance of the LEAP object
                Using oPelvaVik = New PelvaVik(Item)

                    ' And evaluates both sides, so IsExternalMessage is read even when the owner
                    ' instance matches.
                    If oPelvaVik.OwnerUserInstanceGUID <> My.UserInformation.UserInformation.InstanceGUID _
                            And Not oPelvaVik.IsExternalMessage Then

                        oPelvaVik.RemoveLEAPProperties()
                        ' A new DocumentGUID is assigned only if the wrapper reports an empty one
                        ' after its properties are removed.
                        If oPelvaVik.DocumentGUID = Guid.Empty Then
                            oPelvaVik.DocumentGUID = Guid.NewGuid
                        End If

                    End If

                    If My.OutlookSettings.AutoRouting Then
                        If oPelvaVik.MatterGUID = Guid.Empty Then
                            OutlookMiscellaneous.AutoRoute(oPelvaVik)
                        End If
                    End If

                    Try
                        ' The inner Try logs a failed save without reaching the outer handler, and
                        ' the Using block still disposes the wrapper.
                        oPelvaVik.MailItem.Save()
                    Catch ex As Exception
                        _logger.Error(ex, Nothing)
                    End Try

                End Using
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Before an appointment is pasted, a non-SuperDiary, matter-based appointment is flagged
        ''' AppointmentBeforePaste and stored by AppointmentGUID. A GUID already in the collection
        ''' makes Add throw, which the Catch logs and shows.
        ''' </summary>
        Public Sub ExplorerBeforeItemPaste(oItem As Object)
            Dim oLEAPAppointment As LEAPAppointment = Nothing

            Try
                If IsNothing(oItem) Then
                    Exit Sub
                End If

                If oItem.Class <> Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then
                    Exit Sub
                End If

                Dim isSuperdiaryItemChecker As ISuperDiaryChecker = New SuperDiaryChecker(New SuperDiaryOutlookItem(oItem))

                If isSuperdiaryItemChecker.IsSuperDiary() Then
                    Exit Try
                End If

                oLEAPAppointment = New LEAPAppointment(oItem)

                If oLEAPAppointment.IsMatterBased = False Then
                    Exit Sub
                End If
                oLEAPAppointment.AppointmentBeforePaste = True
                LEAPAppointmentCollection.Add(oLEAPAppointment.AppointmentGUID, oLEAPAppointment)

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oLEAPAppointment = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Re-subscribes attachment events to the first selected item when it is a mail, then
        ''' resets and reapplies the current view. It reads Selection(1), so the active explorer
        ''' must have at least one item selected.
        ''' </summary>
        Public Sub RefreshAttachmentEvents()
            RemoveAttachmentEvents()

            Dim explorer As Object = OutlookApplication.ActiveExplorer()
            ' Outlook selections are 1-based, so index 1 is the first selected item.
            Dim item As Object = explorer.Selection(1)
            ' Check if the selected item is a MailItem
            If Not item Is Nothing AndAlso item.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                AddAttachmentEvents(DirectCast(item, Microsoft.Office.Interop.Outlook.MailItem))

                'Abort the mode as there's a weird behaviour when attachment against the object(not yet determined at the moment). We force a reset to force attachment properties.
                Dim view As Object = explorer.CurrentView

                view.Reset()
                view.Apply()

            End If

        End Sub


        ''' <summary>
        ''' Sends the time entry for an email, or discards its timing. Timing is discarded (forced
        ''' recording off, recording stopped, entry cleared) when the email is not matter-based,
        ''' when its EntryId is absent from SelectedMailItemsDateOpened, or when the action is View
        ''' and RecordAutotime is False. For example, a Received action proceeds whatever
        ''' RecordAutotime says. Errors are logged only.
        ''' </summary>
        Public Sub CreateAutoTimeEntry(mailInfo As PelvaVikInfo, removeFromOpenedEmailList As Boolean, Optional actionType As AutoTimeActionType = AutoTimeActionType.View)

            Try
                If mailInfo Is Nothing Then
                    Return
                End If

                If Not mailInfo.IsMatterBased Then
                    mailInfo.ForceAutotimeRecording = False
                    mailInfo.StopRecordingTimeEntry()
                    mailInfo.ClearTimeEntry()
                    Return
                End If

                Dim dateOpened As DateTimeOffset

                If SelectedMailItemsDateOpened.TryGetValue(mailInfo.EntryId, dateOpened) Then
                    ' And evaluates both operands; only the View action depends on RecordAutotime.
                    If actionType = AutoTimeActionType.View And Not mailInfo.RecordAutotime Then
                        mailInfo.ForceAutotimeRecording = False
                        mailInfo.StopRecordingTimeEntry()
                        mailInfo.ClearTimeEntry()
                        Return
                    End If
                Else
                    mailInfo.ForceAutotimeRecording = False
                    mailInfo.StopRecordingTimeEntry()
                    mailInfo.ClearTimeEntry()
                    Return
                End If

                _logger.Debug("********CreateAutoTimeEntry********")

                ' DateOpened comes from the selection time, not from when this email's
                ' PelvaVikInfo was created.
                mailInfo.DateOpened = dateOpened
                mailInfo.StopRecordingTimeEntry()
                ' Recording is stopped before the XML is built, so the close XML carries the final
                ' elapsed time; the entry is cleared afterwards.
                OutlookLeapMarkup.SendLEAPCloseEmailXML(mailInfo, removeFromOpenedEmailList, actionType)
                mailInfo.ClearTimeEntry()

            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Sub
        Private Function ExplorerChangeIsValid(oExplorer As Object) As Boolean
            ' OrElse short-circuits, so Selection(1) is read only when exactly one item is
            ' selected and a previous mail exists. Reselecting the same single mail returns False,
            ' and ExplorerSelectionChange then does nothing.
            Return oExplorer.Selection Is Nothing OrElse oExplorer.Selection.Count <> 1 OrElse
                LastSelectedMailItem Is Nothing OrElse oExplorer.Selection(1).EntryID <> LastSelectedMailItem.EntryID
        End Function

        Private Sub CreateAutoTimeEntryForPreviousEmail(oExplorer As Object)

            ' A time entry for the outgoing selection is made only with time tracking on, the
            ' preview pane visible, no inline response open, and a previous mail that was already
            ' sent.
            If My.AutomationSettings.TimeTrackingEnabled AndAlso oExplorer.IsPaneVisible(Microsoft.Office.Interop.Outlook.OlPane.olPreview) AndAlso oExplorer.ActiveInlineResponse Is Nothing AndAlso LastSelectedMailItem IsNot Nothing AndAlso LastSelectedMailItem.Sent Then
                Dim selectedEmailInfo As PelvaVikInfo = GetSelectedEmail(SelectedPelvaVikFromExplorerMatterDetails, LastSelectedMailItem.EntryID, Nothing)

                If Not selectedEmailInfo Is Nothing Then

                    ' If the non-matter details refer to the same EntryId, the action type follows
                    ' their MailboxType (Sent gives Sent); otherwise it is Received.
                    Dim actionType As AutoTimeActionType = If(Not SelectedNonPelvaVikMatterDetails Is Nothing AndAlso SelectedNonPelvaVikMatterDetails.EntryId = selectedEmailInfo.EntryId,
                        GetActionType(selectedEmailInfo.MailboxType), AutoTimeActionType.Received)

                    'create the auto time entry for previous email, do not remove from the SelectedPelvaVikFromExplorerMatterDetails collection.
                    CreateAutoTimeEntry(selectedEmailInfo, False, actionType)

                End If

            End If

        End Sub

        ''' <summary>
        ''' Stops at the first mail in the selection; the class of each item checked is logged on
        ''' the way.
        ''' </summary>
        Private Function AtLeastOneMailItemSelected(oExplorer As Object) As Boolean
            Dim oAnyEmailFound As Boolean = False
            _logger.Debug($"Total Items Selected: {oExplorer.Selection.Count}")

            For Each oItem As Object In oExplorer.Selection
                _logger.Debug($"Item Class: {oItem.Class}")
                If oItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                    oAnyEmailFound = True
                    Exit For
                End If
            Next

            Return oAnyEmailFound
        End Function

        ''' <summary>
        ''' When an inline response is open, finds the cached details of the last-selected mail. If
        ''' that mail is matter-based and the inline draft is unsaved (blank EntryId), the draft is
        ''' assigned to the same matter and the parent's entry is dropped from the explorer list. It
        ''' reads LastSelectedMailItem, so it must run after that is set.
        ''' </summary>
        Private Sub CaptureInlineDraftResponse(oExplorer As Object)

            If oExplorer.ActiveInlineResponse IsNot Nothing AndAlso
                SelectedPelvaVikFromExplorerMatterDetails IsNot Nothing Then

                Dim selectedPelvaVikInfo As PelvaVikInfo = (From p In SelectedPelvaVikFromExplorerMatterDetails
                                                              Where p.EntryId = LastSelectedMailItem.EntryID).FirstOrDefault()

                _logger.Debug("ExplorerSelectionChange: Outlook Explorer Inline Response to LEAP Email detected.")

                _logger.Debug("ExplorerSelectionChange: Outlook Explorer Inline Response to LEAP Email detected.")

                Dim oParentMailItem As Object = oExplorer.ActiveInlineResponse
                Dim inlineEmail As New PelvaVik(oParentMailItem)

                If Not selectedPelvaVikInfo Is Nothing AndAlso
                        selectedPelvaVikInfo.IsMatterBased AndAlso
                        String.IsNullOrWhiteSpace(inlineEmail.MailItem.EntryId) Then

                    _logger.Info($"ExplorerSelectionChange:  Email {GetEmailName(inlineEmail)} is being assigned to matter {selectedPelvaVikInfo.MatterFileNumber}- {selectedPelvaVikInfo.MatterGuid} due to parent email {selectedPelvaVikInfo.Name}")
                    inlineEmail.SetActualMatterBasedDetail(selectedPelvaVikInfo.MatterFileNumber, selectedPelvaVikInfo.MatterGuid, "", True, False)

                    ' With the entry gone, a later CreateAutoTimeEntryForPreviousEmail finds no
                    ' details for this parent.
                    SelectedPelvaVikFromExplorerMatterDetails.Remove(selectedPelvaVikInfo)
                    _logger.Debug($"ExplorerSelectionChange: Inline Response set to matter {selectedPelvaVikInfo.MatterFileNumber}")
                End If

            End If
        End Sub

        ''' <summary>
        ''' Main selection handler; the order matters. It makes the time entry for the previous
        ''' mail, then handles the outbox and the assign button, moves attachment events, and
        ''' releases the old LastSelectedMailItem. For a single mail it stops every cached
        ''' recording, caches the new mail's details, sets LastSelectedMailItem and captures any
        ''' inline draft. Finally it rebuilds SelectedMailItemsDateOpened.
        ''' </summary>
        Public Sub ExplorerSelectionChange(oExplorer As Object,
            Optional ByRef oLEAPAssignEmailButton As Object = Nothing)

            Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem
            If ExplorerChangeIsValid(oExplorer) Then

                ' Must run before LastSelectedMailItem is released and replaced below, because it
                ' reads the previously selected mail.
                CreateAutoTimeEntryForPreviousEmail(oExplorer)

                If Not IsOutboxFolder(oExplorer) Then

                    If Not IsNothing(oLEAPAssignEmailButton) Then
                        ' The button is enabled when at least one mail is selected, even in a
                        ' mixed selection.
                        oLEAPAssignEmailButton.Enabled = AtLeastOneMailItemSelected(oExplorer)
                        _logger.Debug("Assign Email Button Enabled: " & oLEAPAssignEmailButton.Enabled.ToString)
                    End If

                    RemoveAttachmentEvents()

                    ' get a MailItem if it is selected
                    If Not LastSelectedMailItem Is Nothing Then
                        ' The previous mail's COM reference is released before the variable is
                        ' reused.
                        ElriZa.Services.Utils.ComObjects.Release(LastSelectedMailItem)
                        LastSelectedMailItem = Nothing
                    End If


                    If oExplorer.Selection.Count = 1 Then
                        If oExplorer.Selection(1).Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                            oMailItem = CType(oExplorer.Selection(1), Microsoft.Office.Interop.Outlook.MailItem)
                            AddAttachmentEvents(oMailItem)
                            ' Every cached recording stops first; GetEmailInfo then starts
                            ' recording only for newly built details, so at most the new selection
                            ' is timed.
                            For Each emailInfo In SelectedPelvaVikFromExplorerMatterDetails
                                emailInfo.ClearTimeEntry()
                                emailInfo.StopRecordingTimeEntry()
                            Next

                            ' True means matter details were found and cached, so no non-matter
                            ' details are kept. False builds details with (False, False), which
                            ' skips the matter lookup.
                            SelectedNonPelvaVikMatterDetails = If(AddPreviousPelvaVikMatterDetails(oMailItem), Nothing, GetEmailInfo(oMailItem, False, False))
                            LastSelectedMailItem = oMailItem
                            'Save to ensure that the MS COMPANY is preserved. Otherwise this is deleted by the searchtime add-ins
                            If OutlookEmail.IsMailItemCategoriesOutOfSync(LastSelectedMailItem) Then
                                LastSelectedMailItem.Save()
                            End If
                            CaptureInlineDraftResponse(oExplorer)

                        End If
                    End If

                    ' * Set before Storemailtimeopen() and ExplorerSelectionchange since the storemailtimeopen() automatically
                    ' selects the item, meanwhile explorerselectionchagne() method
                    ' * never clear again the selectedmailitemsdateopenedcollection since there are item that has been selected, when opening emails it fires an event 
                    ' in which we will gather the selected items .. (this has been fired atleast once during opening of the LEAP Add-ins in a certain instance ) 
                    SelectedMailItemsDateOpened.Clear()

                    ' Runs after the Clear, so EntryIDs from the previous selection cannot collide
                    ' with the new Adds.
                    StoreSelectedMailTimeOpened(oExplorer)

                Else

                    If Not IsNothing(oLEAPAssignEmailButton) Then
                        oLEAPAssignEmailButton.Enabled = False
                    End If

                End If

            End If
        End Sub


        Private Sub m_oMailItem_Before_Attachment_Read(mailAttachment As Microsoft.Office.Interop.Outlook.Attachment, ByRef Cancel As Boolean)
            ' Cancel is passed by reference, so EmailAttachmentOpenEvent can cancel the attachment
            ' read; the attachment's Parent supplies the mail.
            OutlookEmail.EmailAttachmentOpenEvent(mailAttachment, mailAttachment.Parent, Cancel)
        End Sub

        ''' <summary>
        ''' When a matter-based inline draft closes while auto-time is on and it matches the tracked
        ''' inline reply's parent, recording stops, timing is copied and the draft XML is sent. Any
        ''' draft close clears the tracking, and a parent whose recording was paused is restarted.
        ''' </summary>
        Public Sub InlineResponseClose(mailItem As Microsoft.Office.Interop.Outlook.MailItem)
            Try

                If mailItem Is Nothing Then
                    Return
                End If

                Dim inlineEmail As New PelvaVik(mailItem)

                If inlineEmail.IsMatterBased AndAlso inlineEmail.MailBoxType = PelvaVik.LEAPMailboxType.Draft Then

                    If My.AutomationSettings.AutoTimeEnabled AndAlso
                            Not SelectedInlineItemDetails Is Nothing AndAlso
                            SelectedInlineItemDetails.ParentInternetMessageId = inlineEmail.ParentInternetMessageId Then
                        SelectedInlineItemDetails.StopRecordingTimeEntry()

                        inlineEmail.DateOpened = SelectedInlineItemDetails.DateOpened
                        inlineEmail.ActiveTimeFragments = SelectedInlineItemDetails.ActiveTimeFragments

                        'The autotime contingency will save in Outlook.NewInspectorEmail when it calls Leap Markup
                        'If ClickOK then the units will be saved to be used by leap markup to form the email xml

                        OutlookLeapMarkup.SendLEAPSaveDraftXML(inlineEmail, False, SelectedInlineItemDetails.TimeElapsed, False, True)
                    End If
                End If

                ' Only a draft clears SelectedInlineItemDetails; other mailbox types leave it in
                ' place.
                If inlineEmail.MailBoxType = PelvaVik.LEAPMailboxType.Draft Then
                    SelectedInlineItemDetails = Nothing
                End If

                If Not String.IsNullOrWhiteSpace(PausedTimeEntryEmailInternetMessage) Then
                    ' Passing True restarts recording, and the call stores the id as paused again,
                    ' which the next line clears.
                    ChangeParentAutoTimeRecordingStatus(PausedTimeEntryEmailInternetMessage, True)
                    PausedTimeEntryEmailInternetMessage = Nothing
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

        End Sub

        ''' <summary>
        ''' When an inline reply starts, reads the parent's internet message id from a MAPI
        ''' property, stops the parent's recording, and starts fresh tracking for the reply. Errors
        ''' are logged at Debug level only, and the property accessor is always released.
        ''' </summary>
        Public Sub InlineResponse(mailItem As Microsoft.Office.Interop.Outlook.MailItem)

            Dim propertyAccessor As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing

            Try

                propertyAccessor = mailItem.PropertyAccessor
                ' This value is matched against cached InternetMessageId values, so it serves as
                ' the parent's internet message id.
                Dim parentInternetMessageId As String = propertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x1042001F")

                ' Stop the time entry recording of the parent email
                ChangeParentAutoTimeRecordingStatus(parentInternetMessageId, False)

                ' A Nothing id leaves the previous SelectedInlineItemDetails untouched.
                If Not parentInternetMessageId Is Nothing Then
                    SelectedInlineItemDetails = New PelvaVikInfo With {.DateOpened = DateTime.Now, .ParentInternetMessageId = parentInternetMessageId, .EmailDateTime = GetEmailDateTime(mailItem)}
                    SelectedInlineItemDetails.StartRecordingTimeEntry()
                End If

            Catch ex As Exception
                _logger.Debug(ex, Nothing)
            Finally

                If Not propertyAccessor Is Nothing Then
                    ElriZa.Services.Utils.ComObjects.Release(propertyAccessor)
                End If
            End Try

        End Sub

        Private Sub StoreSelectedMailTimeOpened(oExplorer As Object)

            Try

                ' An exception from any item ends the loop, so later mails in the selection get no
                ' opened time.
                For Each oItem As Object In oExplorer.Selection
                    If oItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                        StoreSelectedMailItemOpened(oItem)
                    End If
                Next

            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Sub

        Public Sub StoreSelectedMailItemOpened(mailItem As Microsoft.Office.Interop.Outlook.MailItem)
            ' Unsaved mails with a Nothing EntryID are skipped. A duplicate EntryID makes
            ' Dictionary.Add throw, which StoreSelectedMailTimeOpened catches.
            If Not mailItem.EntryID Is Nothing Then
                SelectedMailItemsDateOpened.Add(mailItem.EntryID, DateTimeOffset.Now)
            End If
        End Sub

        Public Function IsOutboxFolder(oExplorer As Object) As Boolean
            Dim IOutboxFolder As Boolean
            Dim OutboxFolder As Boolean = False

            Try

                ' Compares EntryIDs of the current folder and the session's default folder for the
                ' value 4; any error, such as a folder without an EntryID, yields False.
                If oExplorer.CurrentFolder.EntryID = OutlookApplication.Session.GetDefaultFolder(4).EntryID Then
                    OutboxFolder = True
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                IOutboxFolder = False
                Return IOutboxFolder
            End Try

            IOutboxFolder = OutboxFolder
            Return IOutboxFolder
        End Function

        ''' <summary>
        ''' Resolves an item through the MAPI namespace; any error is logged and Nothing returned.
        ''' The namespace is final-released either way, while the returned item is left to the
        ''' caller.
        ''' </summary>
        Public Function GetItemFromId(ByVal sOutlookEntryId As String,
            Optional ByVal bShowError As Boolean = True) As Object
            Dim oMAPINameSpace As Object = Nothing
            Dim oOutlookItem As Object = Nothing

            Try
                oMAPINameSpace = OutlookApplication.GetNamespace("MAPI")

                oOutlookItem = oMAPINameSpace.GetItemFromID(sOutlookEntryId)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            Finally

                If Not IsNothing(oMAPINameSpace) Then
                    ElriZa.Services.Utils.ComObjects.FinalRelease(oMAPINameSpace)
                    oMAPINameSpace = Nothing
                End If

            End Try

            Return oOutlookItem
        End Function

        Public Function ExplorerGetButtonPosition(ByVal oExplorer As Object) As Integer
            ' Returned when no control matches.
            Dim iPosition As Integer = 9

            'Get the position of the Outlook Properties button
            Dim oCommandBar As Object = oExplorer.CommandBars("Standard")
            Dim i As Integer

            For Each oControl In oCommandBar.Controls
                i += 1
                ' Counting is 1-based, so a match on the 4th control yields 5, the slot right
                ' after it.
                If oControl.id = 356 Then
                    iPosition = i + 1
                    Exit For
                End If
            Next

            oCommandBar = Nothing

            Return iPosition
        End Function

        ''' <summary>
        ''' Create the command bar button in Outlook's toolbar
        ''' </summary>
        ''' <param name="oExplorer"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExplorerPrepareToolboxButton(ByVal oExplorer As Object) As Object
            Dim oLEAPAssignEmailButton = Nothing

            ' Temporary:=True makes Office drop the button when the application closes, so it is
            ' rebuilt each session at the position ExplorerGetButtonPosition computes.
            oLEAPAssignEmailButton = oExplorer.CommandBars("Standard").Controls.Add(Before:=ExplorerGetButtonPosition(oExplorer), Temporary:=True)

            With oLEAPAssignEmailButton
                .Caption = "Save to Matter"
                .BeginGroup = True
                .Style = 3
                .Visible = True
                .Tag = "RenmeNiaInboxButton"
            End With

            Return oLEAPAssignEmailButton
        End Function

        ''' <summary>
        ''' Reuses the Tools menu control tagged "LEAPOptions" and adds it only when none is found.
        ''' Without an active explorer, the ByRef argument is returned unchanged.
        ''' </summary>
        Public Function CreateOptionsButtonOnToolsMenu(ByRef oOptionsButton As Object) As Object
            Dim oToolMenu As Object
            Try

                If Not OutlookApplication.ActiveExplorer Is Nothing Then

                    oToolMenu = OutlookApplication.ActiveExplorer.CommandBars("Tools")

                    ' The empty positional arguments leave Type and Id unset, so the search is by
                    ' Tag alone.
                    oOptionsButton = oToolMenu.FindControl(, , "LEAPOptions")

                    If IsNothing(oOptionsButton) Then
                        oOptionsButton = oToolMenu.Controls.Add(Type:=1, Temporary:=True)

                        oOptionsButton.BeginGroup = True
                        oOptionsButton.Caption = "RenmeNia Options"
                        oOptionsButton.Tag = "LEAPOptions"
                        oOptionsButton.Style = 2
                    End If
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            oToolMenu = Nothing

            Return oOptionsButton
        End Function

        ''' <summary>
        ''' An existing button with the RenmeNiaAbout tag is reused rather than added again.
        ''' </summary>
        Public Function CreateAboutMenuOption(ByRef oAboutButton As Object) As Object
            Dim oHelpMenu As Object = Nothing
            Try
                ' Without an active explorer, nothing is searched or added and the ByRef argument
                ' is returned as passed.
                If Not IsNothing(OutlookApplication.ActiveExplorer) Then

                    oHelpMenu = OutlookApplication.ActiveExplorer.CommandBars("Help")

                    oAboutButton = oHelpMenu.FindControl(, , "RenmeNiaAbout")

                    If IsNothing(oAboutButton) Then
                        oAboutButton = oHelpMenu.Controls.Add(Type:=1, Temporary:=True)

                        With oAboutButton
                            .BeginGroup = False
                            .Caption = "About RenmeNia Automation"
                            .Tag = "RenmeNiaAbout"
                            .Style = 2
                        End With
                    End If
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            oHelpMenu = Nothing

            Return oAboutButton
        End Function

        Public Function AddressBookExists(sMatterFileNumber As String) As Boolean
            AddressBookExists = False

            Try
                For Each oAddressBook In OutlookApplication.Session.AddressLists
                    ' Exact match on "Matter #" plus the number, for example "Matter #123"; an
                    ' error is shown and the result stays False unless a match was already found.
                    If oAddressBook.Name = String.Format("{0}{1}", "Matter #", sMatterFileNumber) Then
                        AddressBookExists = True
                        Exit For
                    End If
                Next

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

        End Function
        ' Zero tolerance
        ' The exchange user may not exist but this email information is still passed to MyLEAP so getting to exception may not be a show stopper

        Public Function GetEmailFromAddressEntry(addressEntry As Microsoft.Office.Interop.Outlook.AddressEntry, Optional showError As Boolean = True) As String

            Dim emailAddress = String.Empty
            Try

                ' Exchange users resolve to their primary SMTP address; every other entry type
                ' returns Address unchanged. On error the result stays empty, and the error is
                ' shown only when showError is True.
                Select Case (addressEntry.AddressEntryUserType)

                    Case Microsoft.Office.Interop.Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry

                        emailAddress = addressEntry.GetExchangeUser().PrimarySmtpAddress

                    Case Microsoft.Office.Interop.Outlook.OlAddressEntryUserType.olSmtpAddressEntry
                        emailAddress = addressEntry.Address

                    Case Else
                        emailAddress = addressEntry.Address
                End Select

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                If showError Then
                    ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
                End If

            End Try

            Return emailAddress
        End Function

        ''' <summary>
        ''' If the leap email already exists in the collection and the item property in the detail that is about to be added is not nothing (i.e. AM Part 2...)
        ''' then remove item itself. This is unlikely but catered for anyway.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function AddPreviousPelvaVikMatterDetails(item As Microsoft.Office.Interop.Outlook.MailItem) As Boolean

            ' Refreshes the cache entry for the selected mail: any old entry is removed, then
            ' details are rebuilt with the matter lookup and added when a matter is found. An item
            ' that lost its matter is left with no entry, and the method returns False.
            Dim detail = GetSelectedEmail(SelectedPelvaVikFromExplorerMatterDetails, item.EntryID, item)

            'Remove it from cache if it exists
            If Not detail Is Nothing Then
                SelectedPelvaVikFromExplorerMatterDetails.Remove(detail)
            End If

            ' With (True, True), GetEmailInfo returns Nothing when neither the item property nor
            ' the server supplies a matter id.
            Dim previousEmailInfo = GetEmailInfo(item, True, True)

            If Not previousEmailInfo Is Nothing Then
                SelectedPelvaVikFromExplorerMatterDetails.Add(previousEmailInfo)

                _logger.Debug($"AddPreviousPelvaVikMatterDetails: parent's email information {JsonConvert.SerializeObject(previousEmailInfo)}")

                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' This overload takes an Outlook item and matches it by EntryID in the explorer cache. A
        ''' call with a PelvaVikInfo argument binds to the typed overload, which removes from the
        ''' opened-email list instead.
        ''' </summary>
        Friend Sub RemovePelvaVikMatterDetails(item As Object)

            ' GetSelectedEmail matches only entries with a non-empty MatterGuid, so entries
            ' without a matter are never removed here.
            Dim detail = GetSelectedEmail(SelectedPelvaVikFromExplorerMatterDetails, item.EntryID, item)

            'Remove it from cache if it exists
            If Not detail Is Nothing Then
                SelectedPelvaVikFromExplorerMatterDetails.Remove(detail)
            End If
        End Sub

        ''' <summary>
        ''' Asks the docs API which matter holds an email. A blank id, a missing auth token or any
        ''' failure gives Nothing; otherwise it returns the first result, or Nothing for an empty or
        ''' null list.
        ''' </summary>
        Private Function GetServerEmailMatterInfo(internetMessageId As String) As EmailMatterInformation

            Try

                If String.IsNullOrWhiteSpace(internetMessageId) Then
                    Return Nothing
                End If

                Dim authToken = LeapAuth.GetAuthToken()

                If String.IsNullOrWhiteSpace(authToken) Then
                    Return Nothing
                End If

                Dim docsApiService = ServiceLocator.Resolve(Of IDocsApiService)()

                ' RunSync blocks the calling thread until the API call completes.
                Dim result = AsyncUtil.RunSync(Function() docsApiService.GetEmailMatterInformation(authToken, internetMessageId))


                Return result?.FirstOrDefault()
            Catch ex As Exception
                _logger.Error(ex, Nothing)

                Return Nothing
            End Try

        End Function


        ''' <summary>
        ''' With isAPelvaVik True, the matter id comes from the item's property or else the server,
        ''' and Nothing is returned when neither has one. With False, no matter lookup is made. Any
        ''' error is logged and whatever was built so far is returned.
        ''' </summary>
        Friend Function GetEmailInfo(item As Microsoft.Office.Interop.Outlook.MailItem, Optional addLEAPDetails As Boolean = True,
                                     Optional isAPelvaVik As Boolean = True) As PelvaVikInfo

            Dim stopwatch As Stopwatch = Stopwatch.StartNew()
            Dim result As PelvaVikInfo = Nothing

            Try
                ' Every property read below goes through this accessor, which uses the email
                ' property schema resource.
                Dim leapPropertyAccessor = New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaEmails, item.PropertyAccessor())

                If Not leapPropertyAccessor Is Nothing Then

                    Dim matterId As String = Nothing

                    Dim leapServerEmailInfo As EmailMatterInformation = Nothing

                    If isAPelvaVik Then
                        matterId = leapPropertyAccessor.GetCustomPropertyValue("LEAP Matter GUID")

                        'If empty, fallback get info from server
                        If String.IsNullOrWhiteSpace(matterId) Then
                            ' The server fallback is keyed by the item's internet message id
                            ' property.
                            leapServerEmailInfo = GetServerEmailMatterInfo(leapPropertyAccessor.GetStandardProperty("http://schemas.microsoft.com/mapi/proptag/0x1035001F"))
                            matterId = leapServerEmailInfo?.MatterId
                        End If

                        If String.IsNullOrWhiteSpace(matterId) Then
                            ' Exit Try leaves result as Nothing, so callers see no details for an
                            ' email without a matter.
                            Exit Try
                        End If

                    End If

                    ' Reused details keep their recording state; only newly built details have
                    ' recording started below.
                    If Not SelectedNonPelvaVikMatterDetails Is Nothing AndAlso SelectedNonPelvaVikMatterDetails.EntryId = item.EntryID Then
                        result = SelectedNonPelvaVikMatterDetails
                    Else

                        Dim recipientInfo As New OutlookRecipientsInfo(item, matterId)

                        result = New PelvaVikInfo With {.EntryId = item.EntryID, .Name = item.Subject,
                            .InternetMessageId = leapPropertyAccessor.GetStandardProperty("http://schemas.microsoft.com/mapi/proptag/0x1035001F"),
                            .ConversationId = item.ConversationID,
                            .LEAPSource = LEAPSource.NordeDor,
                            .CCEmails = recipientInfo.CCEmails, .CCNames = recipientInfo.CCNames,
                            .ToNames = recipientInfo.ToNames, .ToEmails = recipientInfo.ToEmails,
                            .SenderName = recipientInfo.SenderName, .SenderEmail = recipientInfo.SenderEmail, .EmailDateTime = GetEmailDateTime(item)}

                        ' Folder names are upper-cased, so "Inbox" becomes INBOX and gives
                        ' Received; any other folder leaves MailboxType at its default.
                        Dim folderName = item.Parent.Name.ToString.ToUpper

                        If folderName = "INBOX" OrElse
                                folderName = "Inbound LEAP Matter Based Emails".ToUpper Then
                            result.MailboxType = PelvaVik.LEAPMailboxType.Received
                        ElseIf folderName = "SENT ITEMS" OrElse
                            folderName = "Outbound LEAP Matter Based Emails".ToUpper Then
                            result.MailboxType = PelvaVik.LEAPMailboxType.Sent
                        End If

                        ' With isAPelvaVik False the setting is always empty, so IsBillable falls
                        ' back to AutoTimeEnabled.
                        Dim autoTimeSetting = If(isAPelvaVik, leapPropertyAccessor.GetCustomPropertyValue("LEAPIsBillable"), String.Empty)

                        If String.IsNullOrWhiteSpace(autoTimeSetting) Then
                            result.IsBillable = My.AutomationSettings.AutoTimeEnabled
                        Else
                            result.IsBillable = autoTimeSetting.ToBoolean()
                        End If

                        result.StartRecordingTimeEntry()

                    End If

                    If addLEAPDetails Then
                        ' PopulateMatterDetails parses matterId, which is set only on the
                        ' isAPelvaVik path; every call in this module passes (True, True) or
                        ' (False, False).
                        PopulateMatterDetails(result, leapPropertyAccessor, matterId, leapServerEmailInfo)
                    End If

                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)

            End Try

            stopwatch.Stop()
            _logger.AddElapsedMilliseconds(stopwatch.ElapsedMilliseconds).Debug("GetEmailInfo")
            Return result

        End Function

        ''' <summary>
        ''' Fills firm, document and matter fields, each from the item's properties first and the
        ''' server info second. A non-blank firm GUID also marks the details matter-based. New Guid
        ''' throws on malformed text, and GetEmailInfo's Catch logs it, leaving the details partly
        ''' filled.
        ''' </summary>
        Private Sub PopulateMatterDetails(result As PelvaVikInfo, leapPropertyAccessor As LEAPMAPIPropertyAccessor, matterId As String, serverMatterInfo As EmailMatterInformation)
            Dim firmGuid = leapPropertyAccessor.GetCustomPropertyValue("LEAP Firm GUID")

            ' If empty, fallback get info from server
            If String.IsNullOrWhiteSpace(firmGuid) Then
                If Not String.IsNullOrWhiteSpace(serverMatterInfo?.FirmId) Then
                    firmGuid = serverMatterInfo.FirmId
                End If
            End If

            If Not String.IsNullOrWhiteSpace(firmGuid) Then
                result.FirmGuid = New Guid(firmGuid)
                result.IsMatterBased = True
            End If

            Dim documentGuid = leapPropertyAccessor.GetCustomPropertyValue("LEAP Document GUID")

            ' If empty, fallback get info from server
            If String.IsNullOrWhiteSpace(documentGuid) Then
                If Not String.IsNullOrWhiteSpace(serverMatterInfo?.DocumentId) Then
                    documentGuid = serverMatterInfo.DocumentId
                End If
            End If

            If Not String.IsNullOrWhiteSpace(documentGuid) Then
                result.DocumentGUID = New Guid(documentGuid)
            End If

            Dim matterFileNumber = leapPropertyAccessor.GetCustomPropertyValue("LEAP Matter Number")

            ' matterId must be parseable GUID text; it is the value GetEmailInfo got from the
            ' property or the server.
            result.MatterGuid = New Guid(matterId)

            If String.IsNullOrWhiteSpace(matterFileNumber) Then
                matterFileNumber = My.Matters.MatterInformation.GetMatterFileNumber(result.MatterGuid)
            End If

            ' If empty, fallback get info from server
            If String.IsNullOrWhiteSpace(matterFileNumber) OrElse String.Equals(matterFileNumber, "Unable to return File Number", StringComparison.OrdinalIgnoreCase) Then
                If Not String.IsNullOrWhiteSpace(serverMatterInfo?.FileNumber) Then
                    matterFileNumber = serverMatterInfo.FileNumber
                End If
            End If

            If Not String.IsNullOrWhiteSpace(matterFileNumber) AndAlso Not String.Equals(matterFileNumber, "Unable to return File Number", StringComparison.OrdinalIgnoreCase) Then
                result.MatterFileNumber = matterFileNumber
            End If
        End Sub

        Friend Function GetEmailName(pelvaVik As PelvaVik)

            Dim name As String = String.Empty

            ' Any failure reading the subject is logged, and an empty name is returned.
            Try
                name = pelvaVik.MailItem.Subject

            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            Return name
        End Function


        Public Function GetSelectedEmail(emailInfoList As List(Of PelvaVikInfo), entryId As String, Optional item As Microsoft.Office.Interop.Outlook.MailItem = Nothing) As PelvaVikInfo
            ' A non-blank entryId is the only key used: no match returns Nothing without trying
            ' the internet message id.
            If Not String.IsNullOrWhiteSpace(entryId) Then
                Return (From p In emailInfoList
                        Where Not String.IsNullOrWhiteSpace(p.EntryId) AndAlso
                                p.EntryId = entryId AndAlso
                                p.MatterGuid <> Guid.Empty).FirstOrDefault()
            End If

            ' Try to get the entry id from matter info. This is possible for both sent and received emails
            ' regardless of which folder it is moved or copied to

            Dim leapPropertyAccessor = New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaEmails, item.PropertyAccessor)

            If Not leapPropertyAccessor Is Nothing Then

                Dim defaultInternetMessageId = leapPropertyAccessor.GetStandardProperty("http://schemas.microsoft.com/mapi/proptag/0x1035001F")

                If Not String.IsNullOrWhiteSpace(defaultInternetMessageId) Then
                    Return (From p In emailInfoList
                            Where p.InternetMessageId = defaultInternetMessageId AndAlso
                                    p.MatterGuid <> Guid.Empty).FirstOrDefault()
                End If

            End If

            Return Nothing

        End Function

        Public Sub RemoveFromOpenedPelvaVikMatterDetails(documentGuid As Guid)

            Try

                ' The search runs without the lock, and the removal then goes through the typed
                ' overload, which takes SyncObject.
                Dim emailDetails = (From e In OpenedPelvaVikMatterDetails Where e.DocumentGUID = documentGuid).FirstOrDefault

                If Not emailDetails Is Nothing Then
                    RemovePelvaVikMatterDetails(emailDetails)
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

        End Sub

        Public Sub RemoveFromSelectedPelvaVikFromExplorerMatterDetails(documentGuid As Guid)

            Try
                ' The explorer list is searched and changed without SyncObject; only the first
                ' DocumentGUID match is removed.
                Dim emailDetails = (From e In SelectedPelvaVikFromExplorerMatterDetails Where e.DocumentGUID = documentGuid).FirstOrDefault

                If Not emailDetails Is Nothing Then
                    SelectedPelvaVikFromExplorerMatterDetails.Remove(emailDetails)
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Sub

        Public Sub SetOpenedPelvaVikMatterDetails(documentGuid As Guid, matterFileNumber As String, matterGuid As Guid)
            Try
                ' Found through the retrying lookup; the matter fields are changed on the cached
                ' object in place, and no entry means nothing changes.
                Dim openedEmailIdentifier = TryToGetEmailInfoFromCache(documentGuid)

                If Not openedEmailIdentifier Is Nothing Then
                    openedEmailIdentifier.MatterFileNumber = matterFileNumber
                    openedEmailIdentifier.MatterGuid = matterGuid
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Sub


        Public Sub AddPelvaVikMatterDetails(openedEmailDetail As PelvaVikInfo)
            If Not String.IsNullOrWhiteSpace(openedEmailDetail.InternetMessageId) Then
                SyncLock SyncObject
                    ' No duplicate check is made, so a DocumentGUID added twice is stored twice,
                    ' and TryToGetEmailInfoFromCache returns the first.
                    OpenedPelvaVikMatterDetails.Add(openedEmailDetail)
                    _logger.ForContext("openedEmailDetail", openedEmailDetail, True).Info("AddPelvaVikMatterDetails")
                End SyncLock
            End If
        End Sub

        Public Sub RemovePelvaVikMatterDetails(openedEmailDetail As PelvaVikInfo)
            SyncLock SyncObject
                ' List.Remove drops only the first equal entry and does nothing when the entry is
                ' absent.
                OpenedPelvaVikMatterDetails.Remove(openedEmailDetail)
            End SyncLock
        End Sub

        Public Sub ChangeParentAutoTimeRecordingStatus(parentInternetMessageId As String, start As Boolean)
            ' Stop the time entry recording of the parent email

            Dim parentEmailTimeEntry As PelvaVikInfo = (From e In SelectedPelvaVikFromExplorerMatterDetails
                                                         Where e.InternetMessageId = parentInternetMessageId).FirstOrDefault()

            ' Stored whether or not a matching entry exists and for both start and stop, so
            ' InlineResponseClose always sees the latest id passed here.
            PausedTimeEntryEmailInternetMessage = parentInternetMessageId

            If Not parentEmailTimeEntry Is Nothing Then
                If start Then
                    parentEmailTimeEntry.StartRecordingTimeEntry()
                Else
                    parentEmailTimeEntry.StopRecordingTimeEntry()
                End If

            End If

        End Sub

        Public Function GetActionType(mailboxType As PelvaVik.LEAPMailboxType) As AutoTimeActionType

            Dim actionType As AutoTimeActionType

            ' Draft, Received and Sent map to the same-named action; any other mailbox type maps
            ' to View.
            Select Case mailboxType

                Case PelvaVik.LEAPMailboxType.Draft
                    actionType = AutoTimeActionType.Draft
                Case PelvaVik.LEAPMailboxType.Received
                    actionType = AutoTimeActionType.Received
                Case PelvaVik.LEAPMailboxType.Sent
                    actionType = AutoTimeActionType.Sent
                Case Else
                    actionType = AutoTimeActionType.View
            End Select

            Return actionType
        End Function

        Private Function GetEmailDateTime(oMailItem As Microsoft.Office.Interop.Outlook.MailItem) As DateTime?
            Try
                Dim emailSendtype = GetEmailSendType(oMailItem)

                ' Sent gives SentOn, Received gives ReceivedTime; Draft, Unknown or any error
                ' gives Nothing.
                Select Case emailSendtype

                    Case PelvaVik.EmailSendType.Sent
                        Return oMailItem.SentOn

                    Case PelvaVik.EmailSendType.Received
                        Return oMailItem.ReceivedTime

                    Case Else
                        Return Nothing

                End Select

            Catch ex As Exception
                _logger.Error(ex, Nothing)

                Return Nothing
            End Try
        End Function


        Private Function GetEmailSendType(ByVal oMailItem As Microsoft.Office.Interop.Outlook.MailItem) As PelvaVik.EmailSendType
            Dim sendType As PelvaVik.EmailSendType = PelvaVik.EmailSendType.Unknown
            Dim oLeapSafeMailItem As Object = Nothing
            Dim oLeapSafeCurrentUser As Object = Nothing
            Dim oLeapSafeSender As Object = Nothing

            Try
                If IsNothing(oMailItem) Then Exit Try

                ' Unsent mail is a Draft. Sent mail is classed by folder name, and mail in any
                ' other folder by comparing its sender with the current user. Errors are shown and
                ' Unknown returned, and the helper objects are cleaned up in Finally.
                If oMailItem.Sent Then

                    Dim sFolder = oMailItem.Parent.Name.ToString.ToUpper

                    If sFolder = "INBOX" OrElse
                        sFolder = "Inbound LEAP Matter Based Emails".ToUpper Then
                        sendType = PelvaVik.EmailSendType.Received
                    ElseIf sFolder = "SENT ITEMS" OrElse
                        sFolder = "Outbound LEAP Matter Based Emails".ToUpper Then
                        sendType = PelvaVik.EmailSendType.Sent
                    Else
                        ' The helper objects come from LEAPRedemption ProgIDs, and each is cleaned
                        ' up in the Finally block.
                        oLeapSafeMailItem = CreateObject("LEAPRedemption.LEAPSafeMailItem", "")

                        oLeapSafeSender = oLeapSafeMailItem.Sender

                        oLeapSafeCurrentUser = CreateObject("LEAPRedemption.LEAPSafeCurrentUser", "")

                        ' A missing sender counts as Sent; otherwise the upper-cased addresses
                        ' decide, so a current-user sender gives Sent and any other gives
                        ' Received.
                        If oLeapSafeMailItem.Sender Is Nothing Then
                            sendType = PelvaVik.EmailSendType.Sent
                        Else
                            If UCase(oLeapSafeCurrentUser.Address) =
                                UCase(oLeapSafeSender.Address) Then
                                sendType = PelvaVik.EmailSendType.Sent
                            Else
                                sendType = PelvaVik.EmailSendType.Received
                            End If
                        End If
                    End If
                Else
                    sendType = PelvaVik.EmailSendType.Draft
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally

                If Not IsNothing(oLeapSafeSender) Then
                    oLeapSafeSender.Cleanup()
                    oLeapSafeSender = Nothing
                End If

                If Not IsNothing(oLeapSafeCurrentUser) Then
                    oLeapSafeCurrentUser.Cleanup()
                    oLeapSafeCurrentUser = Nothing
                End If

                If Not IsNothing(oLeapSafeMailItem) Then
                    oLeapSafeMailItem.Cleanup()
                    oLeapSafeMailItem = Nothing
                End If
            End Try

            Return sendType
        End Function

        Public Sub ExplorerViewChange(explorer As Microsoft.Office.Interop.Outlook.Explorer)
            Dim folderName As String = explorer.CurrentFolder.Name
            Dim leapFolder As Microsoft.Office.Interop.Outlook.Folder

            ' Check if the current folder is the Inbox
            If (folderName.ToUpper() = "INBOX" Or folderName.ToUpper() = "SENT ITEMS") Then

                Dim outlookFolder As Object = IIf(folderName.ToUpper = "INBOX", OutlookInbox, OutlookSentItems)

                ' IIf returns Object, so the chosen folder is converted to Folder late-bound on
                ' assignment.
                leapFolder = IIf(folderName.ToUpper = "INBOX", LEAPInbox, LEAPSentItems)

                SetFolderView(leapFolder, outlookFolder)

            End If
        End Sub

        ''' <summary>
        ''' Copies the Outlook folder's current view onto the LEAP folder; either folder being
        ''' Nothing throws BrilaTroException. It looks for a LEAP view with the same name, then with
        ''' " (Custom)" appended: for "Compact", "Compact (Custom)" is tried next. If neither exists
        ''' one is created, and then it takes the view XML, is saved and applied.
        ''' </summary>
        Public Sub SetFolderView(leapFolder As Microsoft.Office.Interop.Outlook.Folder,
                                 outlookFolder As Microsoft.Office.Interop.Outlook.Folder)

            If leapFolder Is Nothing Then
                Throw New BrilaTroException("LEAP folder does not exist.")
            End If

            If outlookFolder Is Nothing Then
                Throw New BrilaTroException("Outlook folder does not exist.")
            End If

            Dim viewName As String

            Dim currentView = outlookFolder.CurrentView

            If Not currentView Is Nothing Then
                viewName = currentView.Name
            Else
                viewName = Nothing
            End If

            _logger.AddMethodName("SetFolderView").Debug($"Setting {viewName} view from {outlookFolder.Name} to {leapFolder.Name}.")

            Dim leapViews = leapFolder.Views

            Dim leapView As Microsoft.Office.Interop.Outlook.View = Nothing

            If leapViews.Count > 0 Then
                leapView = leapViews(viewName)

                If leapView Is Nothing Then
                    Dim customisedViewName = $"{viewName} (Custom)"
                    leapView = leapViews(customisedViewName)
                End If
            End If

            If leapView Is Nothing Then
                ' A new view takes the current view's type and save option; the XML copied below
                ' then overrides its layout.
                leapView = leapViews.Add(viewName, currentView.ViewType, currentView.SaveOption)
                leapView.Save()
                leapView.Apply()
            End If

            Dim xmlView = currentView.XML

            leapView.XML = xmlView
            leapView.Save()
            leapView.Apply()

        End Sub

        ''' <summary>
        ''' Closes all active ElriZa windows.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CloseActiveWindows() As LEAPFunctionResult
            Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                ' With no Outlook application there is nothing to close, so the result is Success.
                If IsNothing(OutlookApplication) Then
                    result = LEAPFunctionResult.Success
                    Exit Try
                End If

                'The form close event will not allow the form to close while Outlook is in the process of loading the item
                'This detection condition is only needed for ElriZa close down through the ElriZa engine
                If OutlookEmail.OutlookActionInProgress(True) Then
                    ' While an Outlook action is in progress the result stays Failure and nothing
                    ' is closed.
                    Exit Try
                End If

                'There are no other windows to close
                If LEAPAppointmentCollection.Count = 0 AndAlso
                    SuperDiaryAPIAppointmentCollection.Count = 0 AndAlso
                    LEAPTaskCollection.Count = 0 AndAlso
                    SuperDiaryApiTaskCollection.Count = 0 AndAlso
                    EmailCollection.Count = 0 Then
                    result = LEAPFunctionResult.Success
                    Return result
                End If

                ' The user is told before any item closes; each close may then prompt for saving.
                ' Collections are closed in a fixed order: appointments, SuperDiary appointments,
                ' tasks, SuperDiary tasks, emails. The result is Success even if a collection
                ' stopped early.
                MsgBox(String.Format(My.Resources.MessageOutlookCloseAllActiveWindows,
                   My.AutomationSettings.ApplicationName),
                   MsgBoxStyle.Information + MsgBoxStyle.SystemModal, My.AutomationSettings.ApplicationName)

                'Close all opened Leap appointments
                CloseOutlookItems(LEAPAppointmentCollection, "appointments")

                'Close all opened superdiary appointments
                CloseOutlookItems(SuperDiaryAPIAppointmentCollection, "superdiary appointments")

                'Close all opened Leap tasks
                CloseOutlookItems(LEAPTaskCollection, "tasks")

                'Close all opened superdiary tasks
                CloseOutlookItems(SuperDiaryApiTaskCollection, "superdiary tasks")

                'Close all opened Leap emails
                CloseOutlookItems(EmailCollection, "emails")

                result = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Closes all Outlook items in a collection.
        ''' </summary>
        ''' <param name="collection">The collection to close all items</param>
        ''' <param name="itemType">The item type, used for error handling</param>
        ''' <remarks></remarks>
        Private Sub CloseOutlookItems(collection As Hashtable, itemType As String)
            Try
                ' A Nothing or empty collection is skipped without error.
                If IsNothing(collection) OrElse collection.Count = 0 Then
                    Exit Try
                End If

                'We use a list of keys because they cannot be updated while they are referenced in an iteration
                Dim guidList As List(Of Object) = collection.Keys.Cast(Of Object)().ToList()

                For Each itemGuid As Object In guidList
                    ' Keys are read as Object, so collections keyed by Guid or by string can both
                    ' be passed here.
                    If CloseOutlookItem(collection(itemGuid)) <> LEAPFunctionResult.Success Then
                        ' The first item that fails to close ends this collection's loop; later
                        ' items in it stay open, but the caller still goes on to the next
                        ' collection.
                        Return
                    End If
                Next

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(
                    New Exception(String.Format("Error closing {0}: {1}", itemType, ex.Message), ex),
                    OUTLOOK_LEAP_CATEGORY, "")
            End Try
        End Sub

        ''' <summary>
        ''' Closes an Outlook item from ElriZa, prompting the user to save changes
        ''' </summary>
        ''' <param name="item"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function CloseOutlookItem(item As Object) As LEAPFunctionResult
            Try
                ' Select Case True tests the types in order and closes the matching item with
                ' olPromptForSave, so the user can save pending changes. An unrecognised type
                ' returns Failure, which stops CloseOutlookItems.
                Select Case True
                    Case TypeOf item Is LEAPAppointment
                        CType(item, LEAPAppointment).AppointmentItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olPromptForSave)
                    Case TypeOf item Is SuperDiaryAPIAppointment
                        CType(item, SuperDiaryAPIAppointment).AppointmentItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olPromptForSave)
                    Case TypeOf item Is LEAPTask
                        CType(item, LEAPTask).TaskItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olPromptForSave)
                    Case TypeOf item Is SuperDiaryAPITask
                        CType(item, SuperDiaryAPITask).TaskItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olPromptForSave)
                    Case TypeOf item Is PelvaVik
                        CType(item, PelvaVik).MailItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olPromptForSave)
                    Case Else
                        Return LEAPFunctionResult.Failure
                End Select

                Return LEAPFunctionResult.Success
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
                ' Errors are shown to the user and reported as Failure, which also stops
                ' CloseOutlookItems for that collection.
                Return LEAPFunctionResult.Failure
            End Try

        End Function

    End Module
End Namespace
