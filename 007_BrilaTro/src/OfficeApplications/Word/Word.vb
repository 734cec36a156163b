' Connects the Word object model to the add-in's per-document model. It holds the shared,
' late-bound Word application reference, the DocumentCollection of TalveRexument objects for open
' documents, DocumentCollectionHistory for documents seen earlier, and the events the toolbar code
' subscribes to. Almost every entry point first calls ReturnActiveDocumentAsTalveRexument, which
' reads LEAP_GUID from the document's custom XML part and looks it up among tracked documents;
' anything that fails that lookup is treated as not belonging to the add-in. Merging runs
' MergeDocument, MergeDocumentMergeField, DoMerge and PerformMailMergeOperation in turn, falling
' back to TryAlternativeMerge, while close, print, quit and insert-field paths check
' WordActions.ActionInProgress so they stay blocked while an automation action runs.
Imports System.ComponentModel
Imports System.IO
Imports System.Resources
Imports HtmlAgilityPack
Imports ElriZa.Content
Imports ElriZa.Content.Interop
Imports ElriZa.Content.Models
Imports ElriZa.LeapEventsService
Imports ElriZa.Robin
Imports ElriZa.Robin.AssignToMatter
Imports ElriZa.Robin.Facade
Imports ElriZa.Robin.PrismCommon
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Operations
Imports ElriZa.Services.Toolbar
Imports ElriZa.Services.Utils
Imports ValbeLio.Api
Imports BrilaTro.DocumentVariable
Imports BrilaTro.Modules.Auth
Imports BrilaTro.Modules.Misc
Imports BrilaTro.[Public]
Imports BrilaTro.ScreenUpdating
Imports BrilaTro.Tools
Imports BrilaTro.Tools.StatusForm
Imports BrilaTro.WordCustomPart
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Office.Interop.Word
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports PDFPrinting

Namespace OfficeApplications.Word
''' <summary>
''' A Module, so every member is shared: there is one Word reference, one document collection and
''' one status bar text per process, and every caller sees the same state.
''' </summary>
Public Module Word

    ''' <summary>
    ''' VB events can only be raised from inside the declaring module, which is why the Friend
    ''' RaiseEvent* wrappers further down exist for code elsewhere in the project.
    ''' </summary>
    Public Event DisableToolbar()
    Public Event EnableToolbar()
    Public Event RequestSent()
    Public Event ShowToolbar()
    ''' <summary>
    ''' Raised with Nothing when a document that is not tracked is being closed. It is raised with a
    ''' ToolbarRecoveryContext only through RaiseEventShowToolbarRecovery when XML is supplied.
    ''' </summary>
    Public Event ShowToolbarRecovery(recoveryContext As ToolbarRecoveryContext)
    Public Event UpdateTeamsTabVisibility(isVisible As Boolean)
    Public Event LEAPGuidDocumentVariableDeleted(sender As Object, e As LEAPGuidDocumentVariableDeletedEventArgs)
    Public Event RefreshLEAPToolbarBeforeWordAction()
    ''' <summary>
    ''' Carries the request XML to subscribers after a Word action; LEAPToolbarAfterWordAction is
    ''' the only raiser shown.
    ''' </summary>
    Public Event RefreshLEAPToolbarAfterWordAction(oXML As XElement)
    ''' <summary>
    ''' Raised only by RefreshInsertFields, and only when a matter change was pending on the
    ''' document.
    ''' </summary>
    Public Event RefreshInsertFieldsPaneAfterUpdate()
    ''' <summary>
    ''' Shared logger for the whole module; every Catch block here logs through it before deciding
    ''' whether to show an error dialog.
    ''' </summary>
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("Word")
    ''' <summary>
    ''' Holds the status text without the application-name prefix. The getter returns this raw
    ''' value, so assigning StatusBarText to itself re-applies the prefix and pushes the same
    ''' message to Word again.
    ''' </summary>
    Private m_sStatusBarText As String

    ''' <summary>
    ''' Gates recovery in the WordApplication getter: while False, the getter returns whatever
    ''' reference is stored, including Nothing, and never throws.
    ''' </summary>
    Public Property AutoExecHasFired As Boolean
    ''' <summary>
    ''' Shared flags with no reads or writes in this module; other code coordinates through them.
    ''' </summary>
    Public Property AutomatedCloseInProgress As Boolean
    Public Property CloseInProgress As Boolean
    ''' <summary>
    ''' Registry of tracked documents for the session. SaveNewDocumentToLEAP adds to it,
    ''' CloseAllTalveRexuments walks it from the end, and ApplicationQuit empties it and sets it to
    ''' Nothing, so any later read of Count would fail.
    ''' </summary>
    Friend Property DocumentCollection() As List(Of TalveRexument) = New List(Of TalveRexument)
    ''' <summary>
    ''' Consulted by PerformTalveRexumentDataOperations, which matches CodeUnique against the
    ''' request's Code_Document to return IntendedForClosedDocument instead of an error for
    ''' documents that were open earlier.
    ''' </summary>
    Friend Property DocumentCollectionHistory() As List(Of TalveRexument) = New List(Of TalveRexument)
    Public Property ExitDocumentChangeEvent As Boolean
    Public Property PrinterFinished As Boolean
    Public Property RefreshFields As Boolean
    ''' <summary>
    ''' Replaced with a fresh 60-second TimeOut on every RaiseEventRequestSent.
    ''' Timeout_TimedOutHandler disposes it and sets it back to Nothing.
    ''' </summary>
    Friend Property RequestTimeout As TimeOut
    Public Property DocumentSaveInProgress As Boolean
    Public Property LeapCustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection
    ''' <summary>
    ''' Filled by RetrieveCCBookmark from the text of the document's CC bookmark, one entry per line
    ''' or tab-separated item.
    ''' </summary>
    Public Property CCSelectedCardDescription As List(Of String)

    ''' <summary>
    ''' Setting the property writes the unprefixed value to the backing field, then logs and shows
    ''' the prefixed form. For example, "Saving" appears in Word's status bar as the application
    ''' name, a colon and "Saving".
    ''' </summary>
    Public Property StatusBarText As String
        Get
            Return m_sStatusBarText
        End Get
        Set(ByVal value As String)
            m_sStatusBarText = value
            ' Only the local copy of value is changed here; the stored text stays unprefixed, so
            ' the prefix is never doubled on re-assignment.
            value = String.Format("{0}: {1}", My.AutomationSettings.ApplicationName, value)

            _logger.Debug(value)

            ' Goes through the WordApplication getter, so once AutoExec has fired, setting the
            ' status text can trigger the recovery dialog and throw.
            WordApplication.StatusBar = value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object, so every member call made through WordApplication is resolved at run time
    ''' rather than checked against the interop types.
    ''' </summary>
    Private _wordApplication As Object

    Public Property WordApplication As Object
        Get
            ' Before AutoExec has fired, the stored reference is returned as is, even Nothing.
            ' After that, a missing reference triggers one recovery attempt, then a dialog and a
            ' BrilaTroException, so any use of WordApplication can throw.
            If Not AutoExecHasFired OrElse _wordApplication IsNot Nothing Then Return _wordApplication

            'Lets try to pick up the instance that we reported to the host
            CaptureExistingWordApplication(_wordApplication, Nothing)

            ' The field is tested again because CaptureExistingWordApplication receives it as an
            ' argument and may have filled it in.
            If _wordApplication IsNot Nothing Then Return _wordApplication

            ' Reached only after AutoExec has fired and recovery failed. The user is told to close
            ' Word before the exception leaves the getter.
            ShowCloseWordDialog()
            Throw New BrilaTroException("Unable to recover Word application reference.")
        End Get
        Set(value As Object)
            _wordApplication = value
        End Set
    End Property

#Region "Menu"

#Region "Menu>Show Tab"

    ''' <summary>
    ''' Tells the ribbon whether to show the add-in tab. The result is True only when the active
    ''' document resolves to a tracked TalveRexument; passing False asks the lookup not to show its
    ''' "not ours" message, and any exception is logged and counts as False.
    ''' </summary>
    Public Function ShowLEAPToolbar() As Boolean

        Dim bShowToolbar = False
        Dim oTalveRex As TalveRexument = Nothing

        Try

            ' A non-Success lookup leaves bShowToolbar at False. The null test below covers a
            ' Success that still produced no object.
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then Exit Try

            bShowToolbar = Not IsNothing(oTalveRex)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        ' Only the local reference is dropped; the TalveRexument stays in DocumentCollection.
        oTalveRex = Nothing

        _logger.Debug("ShowLEAPToolbar: " & CStr(bShowToolbar))

        Return bShowToolbar
    End Function

#End Region

#Region "Menu>Spell Checker"

    ''' <summary>
    ''' Runs Word's proofing on a tracked document. Field enumeration for the SpellChecker action
    ''' runs first, so whatever it does to the document's fields happens before Word starts
    ''' checking.
    ''' </summary>
    Public Sub SpellChecker()

        Dim oTalveRex As TalveRexument = Nothing
        Try

            If ReturnActiveDocumentAsTalveRexument(oTalveRex) <> LEAPFunctionResult.Success Then Exit Try
            WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.SpellChecker, True)
            ' Turns on language detection before the check so the proofing pass can apply detected
            ' languages.
            WordApplication.CheckLanguage = True

            ' Follows Word's own option: with grammar-with-spelling on, CheckGrammar runs the
            ' combined spelling and grammar pass; otherwise only spelling is checked.
            If WordApplication.Options.CheckGrammarWithSpelling = True Then
                oTalveRex.WordDocument.CheckGrammar()
            Else
                oTalveRex.WordDocument.CheckSpelling()
            End If

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        oTalveRex = Nothing
    End Sub

#End Region

#Region "Menu>Feedback"

    ''' <summary>
    ''' Opens the content feedback page in the browser. The details of the active document are
    ''' filled in when it resolves; otherwise all six values stay empty strings and the page still
    ''' opens.
    ''' </summary>
    Public Sub Feedback()

        Dim oTalveRex As TalveRexument = Nothing

        Try
            Dim precedentFirm = String.Empty
            Dim precedentName = String.Empty
            Dim precedentCode = String.Empty
            Dim userFullName = String.Empty
            Dim userEmail = String.Empty
            Dim documentName = String.Empty

            If ReturnActiveDocumentAsTalveRexument(oTalveRex) = LEAPFunctionResult.Success Then
                precedentFirm = oTalveRex.FirmName
                precedentName = oTalveRex.PrecedentName
                precedentCode = oTalveRex.PrecedentCode
                userFullName = oTalveRex.UserFullName
                userEmail = oTalveRex.Email
                documentName = oTalveRex.Name
            End If

            ' ContentFeedbackUrl builds the address from the six values in this order. An empty
            ' value is passed as an empty string, never as Nothing.
            Dim url As String = My.AutomationSettings.ContentFeedbackUrl(
                precedentFirm,
                precedentName,
                precedentCode,
                userFullName,
                userEmail,
                documentName)
            OpenInBrowser(url)

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        oTalveRex = Nothing
    End Sub

    ''' <summary>
    ''' Process.Start with a URL relies on the shell to open it with the registered handler,
    ''' normally the default browser. A failure surfaces as an exception caught in Feedback.
    ''' </summary>
    Private Sub OpenInBrowser(url As String)
        Process.Start(url)
    End Sub

#End Region

#End Region

#Region "Ribbon"

#Region "Ribbon>LEAP>Formatting"

#Region "Formatting>Field"

#Region "Formatting>Field>Insert Field"

#Region "InsertField"

    ''' <summary>
    ''' Decides whether the Insert Field pane may open. The checks run in order: no automation
    ''' action running, active document tracked, the host application running for documents not
    ''' using RenraRia services, and ExitConditionTWO returning False. Any early exit returns the
    ''' initial False.
    ''' </summary>
    Public Function InsertField() As Boolean

        Dim oTalveRex As TalveRexument = Nothing
        Dim showInsertField As Boolean = False

        Try

            ' Exit Function returns the current value of showInsertField, which is still False at
            ' this point.
            If WordActions.ActionInProgress Then Exit Function
            If ReturnActiveDocumentAsTalveRexument(oTalveRex) <> LEAPFunctionResult.Success Then Exit Function

            ' Documents not using RenraRia services also need the host application running.
            If Not oTalveRex.UseRenraRiaServices Then
                If Not My.AutomationSettings.ApplicationRunning(True, "Insert Field") Then Exit Function
            End If

            ' Any True result from ExitConditionTWO keeps the pane hidden, whatever the other
            ' checks returned.
            If WordMiscellaneous.ExitConditionTWO(oTalveRex) Then Exit Function

            showInsertField = True

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        ' Exceptions are logged and shown to the user but still end in False, so the pane never
        ' opens after an error.
        oTalveRex = Nothing

        Return showInsertField
    End Function

#End Region

#Region "Formatting>Field>Format Fields"

#End Region

#End Region

#Region "Formatting>Field>Field Merge"

#End Region

#End Region

#Region "Formatting>Find and Replace"

#End Region

#Region "Formatting>Signatures"

#End Region

#Region "Formatting>Spell Checker"

#End Region

#End Region

#End Region

#Region "Private/Hidden"

    ''' <summary>
    ''' Marks the document's attached template as unchanged rather than saving it, so Word does not
    ''' prompt to save that template. The match is by name, case-insensitive through UCase, and
    ''' stops at the first hit; an attached template not found in Templates is left alone.
    ''' </summary>
    Public Sub SaveLEAPTemplate(ByVal oDocument)
        ' Declared without a type, so it is Object and the Name and Saved calls on it are
        ' late-bound.
        Dim oDocumentTemplate
        Dim sDocumentTemplateName As String

        Try
            sDocumentTemplateName = oDocument.AttachedTemplate.Name

            For Each oDocumentTemplate In WordApplication.Templates

                If Not IsNothing(oDocumentTemplate) Then

                    If UCase(oDocumentTemplate.Name) = UCase(sDocumentTemplateName) Then
                        oDocumentTemplate.Saved = True
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oDocumentTemplate = Nothing

    End Sub

    ''' <summary>
    ''' Returns Success when Word is absent or nothing is tracked. It returns Failure while an
    ''' automation action is running, when any document fails to close, and on exceptions. The loop
    ''' stops at the first AutomationDocumentClose that does not succeed, so documents earlier in
    ''' the list stay open.
    ''' </summary>
    Public Function CloseAllTalveRexuments() As LEAPFunctionResult
        CloseAllTalveRexuments = LEAPFunctionResult.Failure

        Dim oTalveRex As TalveRexument

        Try
            If IsNothing(WordApplication) Then
                Return LEAPFunctionResult.Success
            End If

            ' Exit Function here returns the Failure assigned on the first line.
            If WordActions.ActionInProgress Then Exit Function

            If DocumentCollection.Count = 0 Then
                Return LEAPFunctionResult.Success
            End If

            'Move the host window to the front
            WindowsAPI.WindowsAPI.ChangeApplicationWindow(Process.GetCurrentProcess.Id, WindowsAPI.WindowsAPI.ShowWindowCommands.SW_RESTORE)

            ' Shown once, before any document is touched. SystemModal keeps it above other windows
            ' until it is dismissed.
            MsgBox(String.Format(My.Resources.MessageWordCloseAllTalveRexuments, My.AutomationSettings.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.SystemModal, My.AutomationSettings.ApplicationName)

            ' Walking from the last index down keeps the remaining indexes valid if closing a
            ' document removes its entry from DocumentCollection.
            For iCounter As Integer = DocumentCollection.Count - 1 To 0 Step -1

                oTalveRex = DocumentCollection.Item(iCounter)
                ' Each document's window is brought forward before it is closed, so whatever
                ' AutomationDocumentClose shows appears over the right window.
                WindowsAPI.WindowsAPI.BringWindowToFront(oTalveRex.WindowHandle)
                If oTalveRex.AutomationDocumentClose() <> LEAPFunctionResult.Success Then Exit Function
            Next iCounter

            Return LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oTalveRex = Nothing

    End Function

    ''' <summary>
    ''' Rebuilds CCSelectedCardDescription from the CC bookmark. The list is replaced only after the
    ''' active document resolves, so an untracked document leaves the previous list as it was; a
    ''' missing or empty bookmark yields an empty list.
    ''' </summary>
    Friend Sub RetrieveCCBookmark()

        Dim oTalveRex As TalveRexument = Nothing
        Try

            'Get our LEAP document
            If ReturnActiveDocumentAsTalveRexument(oTalveRex) <> LEAPFunctionResult.Success Then Exit Sub

            CCSelectedCardDescription = New List(Of String)

            If oTalveRex.WordDocument.Bookmarks.Exists("CC") Then
                Dim oBookmark = oTalveRex.WordDocument.Bookmarks.Item("CC").Range    'bookmark = CC

                If oBookmark.Text <> String.Empty Then

                    ' The "cc:" + tab prefix written by InsertNewCCValues is removed, then the
                    ' text is split on carriage returns and tabs, dropping empty pieces. For
                    ' example "cc:" + tab + "A" + CR + tab + "B" becomes the two entries "A" and
                    ' "B".
                    Dim values = oBookmark.Text.Replace("cc:" & vbTab, String.Empty).Split({vbCr, vbTab}, StringSplitOptions.RemoveEmptyEntries)

                    CCSelectedCardDescription.AddRange(values)

                End If
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the CC block into the document. An existing CC bookmark is reused; otherwise the
    ''' current selection becomes its range. The text is then replaced and the bookmark added again
    ''' over the new text. Errors are shown and leave Failure; the final debug line logs the result
    ''' either way.
    ''' </summary>
    Public Function InsertNewCCValues(ByRef newCCValues As String, ByRef oTalveRex As TalveRexument) As LEAPFunctionResult
        'Select result = failure until we succeed

        InsertNewCCValues = LEAPFunctionResult.Failure

        Try
            Dim oBookmark As Object

            If oTalveRex.WordDocument.Bookmarks.Exists("CC") = False Then
                'We need to add our CC BM
                With WordApplication.Selection
                    ' The range is built from the selection's Start and End, so it covers exactly
                    ' what the user had selected, or an insertion point when nothing is selected.
                    oBookmark = oTalveRex.WordDocument.Range(.Start, .End)
                End With
                oBookmark.Bookmarks.Add("CC")
            Else

                oBookmark = oTalveRex.WordDocument.Bookmarks.Item("CC").Range
            End If

            If Not oBookmark Is Nothing Then

                ' Every CRLF gets a tab after it so continuation lines line up under the first
                ' name. For example "A" + CRLF + "B" becomes "cc:" + tab + "A" + CRLF + tab + "B",
                ' which RetrieveCCBookmark splits back into "A" and "B".
                Dim str As String = "cc:" & vbTab & newCCValues.Replace(vbCrLf, vbCrLf & vbTab)
                oBookmark.Text = str

                ' Add the bookmark
                oBookmark.Bookmarks.Add("CC")
            End If

            InsertNewCCValues = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        _logger.Debug(String.Format("SelectCCMatterCards: {0}", InsertNewCCValues))
    End Function

    ''' <summary>
    ''' Sets the document's Name from newDocName, minus any .doc or .docx ending, then lets
    ''' RenameWordDocumentFile rename the file and clears ForceRenameDocument. For example
    ''' "Letter.DOCX" becomes the Name "Letter". Errors are shown and return Failure.
    ''' </summary>
    Public Function RenameDocument(oTalveRex As TalveRexument, newDocName As String) As LEAPFunctionResult
        RenameDocument = LEAPFunctionResult.Failure

        Try
            Dim original As New FileInfo(oTalveRex.WordDocument.FullName)

            Select Case True
                ' The comparison ignores case, so ".doc", ".Doc" and ".DOC" are all stripped. A
                ' name ending in ".docx" never matches the ".DOC" case, so the order of the two
                ' cases does not matter.
                Case newDocName.EndsWith(".DOC", StringComparison.CurrentCultureIgnoreCase)
                    newDocName = newDocName.Substring(0, newDocName.Length - ".DOC".Length)
                Case newDocName.EndsWith(".DOCX", StringComparison.CurrentCultureIgnoreCase)
                    newDocName = newDocName.Substring(0, newDocName.Length - ".DOCX".Length)
            End Select

            ' Name must be set before RenameWordDocumentFile runs, since that call takes no
            ' argument and works from the document object.
            oTalveRex.Name = newDocName
            newDocName = newDocName & original.Extension

            oTalveRex.RenameWordDocumentFile()
            oTalveRex.ForceRenameDocument = False

            original = Nothing

            Return LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        _logger.Debug(String.Format("RenameDocument: {0}", RenameDocument))

    End Function

    ''' <summary>
    ''' Maps a given Word document, not necessarily the active one, to its tracked TalveRexument
    ''' through the LEAP_GUID value in its custom XML part. A missing part, a blank GUID or an
    ''' untracked GUID gives Failure. The window activate and deactivate handlers use it to sort
    ''' documents into tracked and untracked.
    ''' </summary>
    Friend Function GetTalveRexFromCollection(ByRef oTalveRex As TalveRexument, oDocument As Document) As LEAPFunctionResult
        GetTalveRexFromCollection = LEAPFunctionResult.Failure

        Dim customPart As Microsoft.Office.Core.CustomXMLPart = Nothing

        Try

            customPart = LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(oDocument, "http://LEAPWordCustomPart.com")

            If Not customPart Is Nothing Then

                Dim sLEAPGUID As String = LEAPWordCustomPartTools.ReadElementValue(customPart, "LEAP_GUID")

                If Not String.IsNullOrWhiteSpace(sLEAPGUID) Then

                    oTalveRex = WordMiscellaneous.GetDocumentFromCollection(sLEAPGUID)

                    If Not oTalveRex Is Nothing Then Return LEAPFunctionResult.Success
                End If
            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Function

    ''' <summary>
    ''' Searches every open Word document for one whose LEAPUniqueCode matches the requested GUID,
    ''' then resolves that document's LEAP_GUID through the collection. Failure means no open
    ''' document carries the code. Unlike the other lookups, exceptions are wrapped and rethrown
    ''' rather than shown.
    ''' </summary>
    Friend Function GetTalveRexFromOpenDocuments(ByRef oTalveRex As TalveRexument, oTalveRexumentGUID As Guid) As LEAPFunctionResult
        GetTalveRexFromOpenDocuments = LEAPFunctionResult.Failure

        Dim customPart As Microsoft.Office.Core.CustomXMLPart = Nothing

        Try
            For Each tmpdoc As Object In WordApplication.Documents

                customPart = LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(tmpdoc, "http://LEAPWordCustomPart.com")

                If Not customPart Is Nothing Then
                    Dim oLEAPUniqueCode As String = LEAPWordCustomPartTools.ReadElementValue(customPart, "LEAPUniqueCode")

                    If Not String.IsNullOrEmpty(oLEAPUniqueCode) Then

                        ' New Guid throws a FormatException for text that is not a GUID. That ends
                        ' the whole search and reaches the caller as a BrilaTroException.
                        Dim g As New Guid(oLEAPUniqueCode)
                        Dim sLEAPGUID As String = LEAPWordCustomPartTools.ReadElementValue(customPart, "LEAP_GUID")

                        If g = oTalveRexumentGUID Then
                            ' Success is returned even when the GUID is not in DocumentCollection,
                            ' leaving oTalveRex Nothing; PerformTalveRexumentDataOperations checks
                            ' for that case.
                            oTalveRex = WordMiscellaneous.GetDocumentFromCollection(sLEAPGUID)
                            Return LEAPFunctionResult.Success
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same custom-part and collection lookup as ReturnActiveDocumentAsTalveRexument, applied
    ''' directly to ActiveDocument without the document-count and LEAP_GUID-existence checks. A
    ''' missing part, blank GUID, untracked GUID or exception all give Failure.
    ''' </summary>
    Public Function IsActiveDocumentInCollection() As LEAPFunctionResult
        Dim oDocMatches As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim sDocumentGUID As String = String.Empty

        Try

            Dim customPart As Microsoft.Office.Core.CustomXMLPart = LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(ActiveDocument, "http://LEAPWordCustomPart.com")

            If customPart Is Nothing Then Exit Try

            sDocumentGUID = LEAPWordCustomPartTools.ReadElementValue(customPart, "LEAP_GUID")

            If String.IsNullOrEmpty(sDocumentGUID) Then
                Exit Try
            End If

            If IsNothing(WordMiscellaneous.GetDocumentFromCollection(sDocumentGUID)) Then Exit Try

            oDocMatches = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        _logger.Debug(String.Format("IsActiveDocumentInCollection: {0}", oDocMatches))

        Dim result = If(oDocMatches = LEAPFunctionResult.Failure, LEAPFunctionResult.Failure, LEAPFunctionResult.Success)

        Return result
    End Function

    ''' <summary>
    ''' Central lookup used by most of this module: it sets oTalveRex to the tracked object for the
    ''' active document and returns a LEAPFunctionResult typed as Object, which callers compare with
    ''' = or &lt;&gt;. Failure is returned for no Word, no documents, a busy Word, no LEAP_GUID
    ''' element, no custom part, a blank GUID or an untracked GUID. oTalveRex is overwritten,
    ''' possibly with Nothing, only once the collection lookup is reached.
    ''' </summary>
    Public Function ReturnActiveDocumentAsTalveRexument(ByRef oTalveRex As TalveRexument, Optional bShowNotOursMessage As Boolean = True) As Object

        Dim iResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim sDocumentGUID As String = String.Empty
        Dim customPart As Microsoft.Office.Core.CustomXMLPart = Nothing

        Try
            'Avoid exception "Microsoft Word threw an exception" "The message filter indicated that the application is busy"
            Try
                'Check for zero documents
                If IsNothing(WordApplication) OrElse
                    IsNothing(WordApplication.Documents) OrElse
                    WordApplication.Documents.Count = 0 Then
                    ' Returning here leaves oTalveRex exactly as the caller passed it in.
                    Return iResult
                End If

            Catch ex As Exception
                _logger.Error(ex)
                ' Any exception while reading the document count, such as Word reporting it is
                ' busy, is logged and treated as having no documents.
                Return iResult
            End Try

            'Check for protected documents without a valid password
            If IsActiveDocumentALEAPSomething(bShowNotOursMessage) = False Then Exit Try
            customPart = LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(ActiveDocument, "http://LEAPWordCustomPart.com")

            If customPart Is Nothing Then Exit Try

            sDocumentGUID = LEAPWordCustomPartTools.ReadElementValue(customPart, "LEAP_GUID")

            If String.IsNullOrEmpty(sDocumentGUID) Then
                Exit Try
            End If

            ' An untracked GUID makes this assignment Nothing, so the caller's variable is cleared
            ' even though the method then returns Failure.
            oTalveRex = WordMiscellaneous.GetDocumentFromCollection(sDocumentGUID)

            If IsNothing(oTalveRex) Then Exit Try

            iResult = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return iResult

    End Function

    ''' <summary>
    ''' Saves the Normal template by finding the entry in Templates whose name matches
    ''' NormalTemplate's name, ignoring case. Only the first match is saved, and errors are logged
    ''' and shown to the user.
    ''' </summary>
    Public Sub SaveNormalTemplate()

        Dim oDocumentTemplate

        Try

            For Each oDocumentTemplate In WordApplication.Templates

                If Not IsNothing(oDocumentTemplate) Then
                    If UCase(oDocumentTemplate.Name) = UCase(WordApplication.NormalTemplate.Name) Then
                        oDocumentTemplate.Save()
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oDocumentTemplate = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Pastes the clipboard and registers any signature merge fields it carries. On Error Resume
    ''' Next skips every failing statement, so a failed clipboard read or paste still lets the
    ''' signature and update steps run. The whole routine stops early only when the active document
    ''' is not tracked.
    ''' </summary>
    Public Sub SpecialPaste()

        On Error Resume Next

        Dim oTalveRex As TalveRexument = Nothing
        If ReturnActiveDocumentAsTalveRexument(oTalveRex) <> LEAPFunctionResult.Success Then Exit Sub
        Dim signatureMergefields = New List(Of String)

        ' The clipboard is read before pasting so the merge field names can be taken from the RTF
        ' that is about to enter the document. Plain-text clipboard content yields no signature
        ' fields.
        If Clipboard.ContainsText(TextDataFormat.Rtf) Then
            signatureMergefields = MergeFieldNameUtility.GetSignatureMergeFieldsFromText(Clipboard.GetText(TextDataFormat.Rtf))
        End If

        WordApplication.Selection.Paste()

        If signatureMergefields.Count > 0 Then
            ' AppendToLeapSignatureCustomXmlAsync is an Async Sub and cannot be awaited. The flag
            ' and the update request below run as soon as its first Await yields, possibly before
            ' every signature part has been written.
            AppendToLeapSignatureCustomXmlAsync(oTalveRex, signatureMergefields)
            oTalveRex.ShowESignaturesAfterUpdate = True
        End If

        ' Documents with the VBA template attached skip the pasted-fields update request.
        ' IsVBATemplateAttached resolves the active document again to decide this.
        If Not IsVBATemplateAttached() Then
            PasteWithFieldsSendUpdateRequest()
        End If

    End Sub

    ''' <summary>
    ''' Adds one signature custom XML part per merge field name to the document. A name that repeats
    ''' the previous entry reuses the last created signature under a fresh Id instead of creating a
    ''' new one. For example ["S1","S1","S2"] creates S1 once, adds it twice with different Ids,
    ''' then creates S2.
    ''' </summary>
    Private Async Sub AppendToLeapSignatureCustomXmlAsync(oTalveRex As TalveRexument, signatureMergefields As List(Of String))

        Dim oCustomXmlPartService = New CustomXmlPartService()
        Dim oLeapSignature As LeapSignature = Nothing
        Dim previousSignatureMergefield As String = String.Empty

        For Each signatureMergefield In signatureMergefields
            Dim latestleapSignature As LeapSignature

            ' Only the immediately preceding name is remembered, so in ["S1","S2","S1"] the second
            ' S1 triggers a new CreateLeapSignatureAsync call.
            If signatureMergefield = previousSignatureMergefield Then 'only create one signature per merge field.
                latestleapSignature = oLeapSignature
                latestleapSignature.Id = Guid.NewGuid().ToString()
            Else
                latestleapSignature = Await oTalveRex.CreateLeapSignatureAsync(signatureMergefield)
            End If

            ' When creation returns Nothing, neither the last signature nor the last name is
            ' updated, so a following duplicate of that name tries creation again rather than
            ' reusing anything.
            If latestleapSignature IsNot Nothing Then
                oCustomXmlPartService.AddSignatureCustomXml(oTalveRex.WordDocument, latestleapSignature)
                oLeapSignature = latestleapSignature
                previousSignatureMergefield = signatureMergefield
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the matter GUID of the tracked document whose LEAP_GUID the given document carries,
    ''' or Guid.Empty when the document is not tracked.
    ''' </summary>
    Public Function GetDocumentMatterGUID(oDocument As Object) As Guid
        Dim oDoc As TalveRexument = WordMiscellaneous.GetDocumentFromCollection(LEAPWordCustomPartTools.ReadElementValueUsingDocument(oDocument, "LEAP_GUID"))
        GetDocumentMatterGUID = New Guid
        If Not IsNothing(oDoc) Then
            GetDocumentMatterGUID = oDoc.MatterGUID
        End If
    End Function

    ''' <summary>
    ''' Prepares Word for a mail merge and records what it changed so ResetReadAndPrintMode can undo
    ''' it. Print preview is always turned off and reading view switched to normal view. On Office
    ''' 2013 only, screen updating is also turned off, each open document is switched to print view
    ''' with its previous view stored, and reading mode is disabled when allowed.
    ''' </summary>
    Private Function CheckForReadAndPrintMode(ByRef bPrintViewMode As Boolean, ByRef oOpenDocuments As Dictionary(Of Document, WordViewType), ByRef bAllowReadingMode As Boolean) As LEAPFunctionResult

        CheckForReadAndPrintMode = LEAPFunctionResult.Failure
        Try
            ' The previous print preview state goes back through the ByRef flag, so the reset step
            ' turns preview on again only if it was on.
            bPrintViewMode = CBool(WordApplication.PrintPreview)
            If bPrintViewMode = True Then WordApplication.PrintPreview = False
            If WordApplication.ActiveWindow.View.Type = WordViewType.wdReadingView Then
                WordApplication.ActiveWindow.View.Type = WordViewType.wdNormalView
            End If

            ' On any version other than Office 2013 the method succeeds here, leaving the
            ' dictionary empty, screen updating on and the reading mode flag False.
            If My.AutomationSettings.HostApplication.OfficeVersion <> MicrosoftOfficeVersions.Office2013 Then
                CheckForReadAndPrintMode = LEAPFunctionResult.Success
                Exit Try
            End If

            WordApplication.ScreenUpdating = False
            For Each oDoc In WordApplication.Documents
                ' ContainsKey keeps the first recorded view of each document, so a second call
                ' with the same dictionary does not overwrite the original view with print view.
                If oOpenDocuments.ContainsKey(oDoc) = False Then
                    oOpenDocuments.Add(oDoc, oDoc.ActiveWindow.View.Type)
                    oDoc.ActiveWindow.View.Type = WordViewType.wdPrintView
                End If
            Next

            ' Reading mode is disabled only when the active window is not already in reading
            ' layout, and bAllowReadingMode records that it was on so the reset step can re-enable
            ' it.
            If Not WordApplication.ActiveWindow.View.ReadingLayout Then
                If WordApplication.Options.AllowReadingMode Then
                    bAllowReadingMode = True
                    WordApplication.Options.AllowReadingMode = False
                End If
            End If

            CheckForReadAndPrintMode = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Function
    ''' <summary>
    ''' Undoes CheckForReadAndPrintMode in reverse: per-document views and screen updating on Office
    ''' 2013, then reading mode, then print preview last. Errors are only logged, so a failed
    ''' restore does not stop the merge result from being returned.
    ''' </summary>
    Private Sub ResetReadAndPrintMode(ByRef bPrintViewMode As Boolean, ByRef oOpenDocuments As Dictionary(Of Document, WordViewType), ByRef bAllowReadingMode As Boolean)
        Try
            If My.AutomationSettings.HostApplication.OfficeVersion = MicrosoftOfficeVersions.Office2013 Then
                For Each oDoc As KeyValuePair(Of Document, WordViewType) In oOpenDocuments
                    oDoc.Key.ActiveWindow.View.Type = oDoc.Value
                Next
                WordApplication.ScreenUpdating = True
            End If
            If bAllowReadingMode Then
                WordApplication.Options.AllowReadingMode = True
            End If
            If bPrintViewMode = True Then WordApplication.PrintPreview = True
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes content-control fields through ICustomXmlService. When the document has a pending
    ''' matter change (NewMatterGUID set), every custom XML part is updated, not only the listed
    ''' fields. The service is resolved outside the Try, so a resolution failure reaches the caller
    ''' rather than the error dialog.
    ''' </summary>
    Public Function MergeDocumentContentControls(oTalveRex As TalveRexument, Optional changedFields As List(Of String) = Nothing) As LEAPFunctionResult
        MergeDocumentContentControls = LEAPFunctionResult.Failure

        Dim customXmlService As ICustomXmlService = ServiceLocator.Resolve(Of ICustomXmlService)()

        Try
            Dim updateAllCustomXmlParts As Boolean

            If oTalveRex.NewMatterGUID <> Guid.Empty Then
                updateAllCustomXmlParts = True
            End If

            ' changedFields is passed as given; Nothing is how the caller signals no restricted
            ' field list.
            customXmlService.UpdateFields(oTalveRex.GetTalveRexumentInfo(), changedFields, updateAllCustomXmlParts)

            Return LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(New BrilaTroException($"Unable to update fields in '{oTalveRex.Name}'.", ex))
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers that have only document info: it updates with no changed-field list and
    ''' no forced update of every part.
    ''' </summary>
    Public Function MergeDocumentContentControls(docInfo As ITalveRexumentInfo) As LEAPFunctionResult
        MergeDocumentContentControls = LEAPFunctionResult.Failure

        Dim customXmlService = ServiceLocator.Resolve(Of ICustomXmlService)()

        Try
            customXmlService.UpdateFields(docInfo, Nothing)

            Return LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Function

    ''' <summary>
    ''' Overload for the active document. It returns False both when the active document is not
    ''' tracked and after an error, so callers cannot tell the two apart.
    ''' </summary>
    Public Function MergeDocumentContentControls(Optional changedFields As List(Of String) = Nothing) As Boolean
        Dim oTalveRex As TalveRexument = Nothing
        Dim customXmlService = ServiceLocator.Resolve(Of ICustomXmlService)()

        Try

            If ReturnActiveDocumentAsTalveRexument(oTalveRex) <> LEAPFunctionResult.Success Then Exit Try

            customXmlService.UpdateFields(oTalveRex.GetTalveRexumentInfo(), changedFields)
            Return True

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Runs the merge only when the document has merge or auto fields; a document with none counts
    ''' as merged and returns Success.
    ''' </summary>
    Friend Function MergeDocument(ByRef oTalveRex As TalveRexument) As LEAPFunctionResult

        If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 Then
            Return MergeDocumentMergeField(oTalveRex)
        End If

        Return LEAPFunctionResult.Success
    End Function

    Private Function DoMerge(ByRef oTalveRex As TalveRexument) As Boolean

        If String.IsNullOrEmpty(oTalveRex.MergeFilePath) Then
            MsgBox("The document merge was unsuccessful. Please restart Word and try again.", MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
            ErrorHandlerUtils.ShowUnexpectedError(New BrilaTroException("The document merge failed, MergeFilePath is null or empty."), False)
            Return False
        End If

        If Not File.Exists(oTalveRex.MergeFilePath) Then
            Throw New ApplicationException("The document merge failed. Cannot find merge file.")
        End If

        FixMergeFile(oTalveRex.MergeFilePath)

        oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters

        ' A Failure here means both Word's merge and, where allowed, the alternative merge failed.
        ' The user is asked to restart Word.
        If PerformMailMergeOperation(oTalveRex) = LEAPFunctionResult.Failure Then
            MsgBox("The document merge was unsuccessful. Please restart Word and try again.", MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
            ErrorHandlerUtils.ShowUnexpectedError(New BrilaTroException("PerformMailMergeOperation was unsuccessful"), False)
            oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Merges one tracked document between an unprotect and a protect that always happens in
    ''' Finally, even on early exits and errors. Read-only or read-mode documents get a message and
    ''' count as Success without merging. After the data merge it may refresh JS document variables,
    ''' run a mailing preview, switch normal view to print view and update header and footer fields.
    ''' </summary>
    Friend Function MergeDocumentMergeField(ByRef oTalveRex As TalveRexument) As LEAPFunctionResult
        MergeDocumentMergeField = LEAPFunctionResult.Failure

        Try
            ' Protection is removed first because merging and field updates change document
            ' content; the Finally block restores it whatever happens.
            WordDocumentProtection.UnprotectDocument(oTalveRex)

            If oTalveRex.WordDocument.ReadOnly = True OrElse oTalveRex.DocumentInReadMode Then
                MsgBox("This document is ReadOnly, or in Read Mode and cannot be merged.", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                MergeDocumentMergeField = LEAPFunctionResult.Success
                Exit Try
            End If

            ' A merge file is used when the document doesn't use RenraRia services, or when it
            ' has a merge file path anyway.
            If Not oTalveRex.UseRenraRiaServices OrElse Not String.IsNullOrWhiteSpace(oTalveRex.MergeFilePath) Then
                ' A False from DoMerge leaves the Try with Failure, so the JS variables, view
                ' switch and header/footer updates are all skipped.
                If Not DoMerge(oTalveRex) Then Exit Try
            End If

            If My.AutomationSettings.JSCalculationEngineEnabled Then
                UpdateJSDocumentVariables(oTalveRex)
            End If

            ' AndAlso keeps PerformMailingsAction from running for other actions. When the preview
            ' mailing executes successfully, the Try is left before the view switch and
            ' header/footer update.
            If oTalveRex.Action = ElriZaActions.PreviewMailingsDocument AndAlso
                PerformMailingsAction(oTalveRex) = LEAPFunctionResult.Success Then Exit Try

            ' Only normal view is switched to print view; other views such as web or outline are
            ' left as they are.
            If oTalveRex.WordDocument.ActiveWindow.View.Type = WordViewType.wdNormalView Then
                oTalveRex.WordDocument.ActiveWindow.View.Type = WordViewType.wdPrintView
            End If

            UpdatefieldsOnPrimaryHeaderAndFooter(oTalveRex)

            MergeDocumentMergeField = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            WordDocumentProtection.ProtectDocument(oTalveRex)
        End Try

        _logger.Debug(String.Format("MergeDocumentMergeField() result: {0}", MergeDocumentMergeField))

    End Function

    ''' <summary>
    ''' Updates fields in the primary footer and primary header stories. Fields there are not part
    ''' of the main text story, so they need these separate StoryRanges updates. Errors are only
    ''' logged.
    ''' </summary>
    Private Sub UpdatefieldsOnPrimaryHeaderAndFooter(oTalveRex As TalveRexument)

        Try
            DirectCast(oTalveRex.WordDocument, Document).StoryRanges(WdStoryType.wdPrimaryFooterStory).Fields.Update()
            DirectCast(oTalveRex.WordDocument, Document).StoryRanges(WdStoryType.wdPrimaryHeaderStory).Fields.Update()
        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs Word's OpenDataSource merge, timed with a stopwatch, between the view preparation and
    ''' reset steps. A document with at most 400 fields fails when the merge took over 5 s; one with
    ''' more than 400 fails only past 20 minutes, and then skips the fallback. A failed run falls
    ''' back to TryAlternativeMerge only below 400 fields.
    ''' </summary>
    Private Function PerformMailMergeOperation(ByRef oTalveRex As TalveRexument) As LEAPFunctionResult
        PerformMailMergeOperation = LEAPFunctionResult.Failure

        Const fiveSeconds As Integer = 5000
        Const twentyMinutes As Integer = 1200000
        ' Worked cases: 300 fields and 6 s gives Failure and then the alternative merge. 500
        ' fields and 10 minutes gives Success. 500 fields and 21 minutes gives Failure with no
        ' fallback. Exactly 400 fields and 6 s gives Failure with no fallback, because the
        ' fallback test uses < while the slow test uses <=.
        Const thresholdFieldNum As Integer = 400

        Dim wordMergeTimer = New Stopwatch()
        Dim printViewMode As Boolean = False
        Dim views As New Dictionary(Of Document, WordViewType)
        Dim readMode As Boolean = False
        Dim fieldNum As Integer = oTalveRex.DocumentFields.Count
        Dim skipFallback As Boolean = False

        Try
            ' If Word cannot be prepared, the Try is left before any merge; skipFallback is still
            ' False, so small documents go straight to the alternative merge.
            If CheckForReadAndPrintMode(printViewMode, views, readMode) = LEAPFunctionResult.Failure Then
                Exit Try
            End If

            wordMergeTimer.Start()

            _logger.Debug("Calling MailMerge.OpenDataSource()")

            ' Opening the merge file as the data source is what fills the merge fields from it.
            ' The stopwatch brackets only this call.
            oTalveRex.WordDocument.MailMerge.OpenDataSource(oTalveRex.MergeFilePath, 4, , , False)

            wordMergeTimer.Stop()

            Dim wordMergeTime = wordMergeTimer.ElapsedMilliseconds

            _logger.Debug($"Finished Word MailMerge - time taken (milliseconds) {wordMergeTime}")

            ' Views are restored before the timing checks, so the slow-merge exits below still
            ' leave Word as it was found; the Catch restores them for the error path.
            ResetReadAndPrintMode(printViewMode, views, readMode)

            If fieldNum <= thresholdFieldNum AndAlso wordMergeTime > fiveSeconds Then
                Exit Try
            End If

            If fieldNum > thresholdFieldNum AndAlso wordMergeTime > twentyMinutes Then
                skipFallback = True
                Exit Try
            End If

            ' A successful Word merge clears DocumentNotMerged; TryAlternativeMerge sets it to
            ' True instead.
            oTalveRex.DocumentNotMerged = False

            PerformMailMergeOperation = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ResetReadAndPrintMode(printViewMode, views, readMode)
        Finally
            If wordMergeTimer.IsRunning Then
                wordMergeTimer.Stop()
            End If
        End Try

        ' Runs after the Try, so it also covers Failures caused by exceptions or by a failed view
        ' preparation, not only slow merges.
        If PerformMailMergeOperation = LEAPFunctionResult.Failure AndAlso Not skipFallback AndAlso fieldNum < thresholdFieldNum Then
            _logger.Debug("Word MailMerge failed, trying alternative merge.")
            PerformMailMergeOperation = TryAlternativeMerge(oTalveRex)
        End If
    End Function

    ''' <summary>
    ''' Fills MERGEFIELD results directly from the merge file read through DorvoVio, as a fallback
    ''' to Word's merge. Each field takes the first value of the first merge-file field whose name
    ''' occurs anywhere in its field code text. A field that matches nothing, or that throws, is
    ''' skipped; the method still returns Success and marks the document as not merged by Word.
    ''' </summary>
    Private Function TryAlternativeMerge(ByRef oTalveRex As TalveRexument) As LEAPFunctionResult
        TryAlternativeMerge = LEAPFunctionResult.Failure

        Dim oMergeFile As DorvoVio = Nothing

        Try
            oMergeFile = New DorvoVio(oTalveRex.MergeFilePath)

            ' ToList takes a snapshot of the merge fields, so writing result text inside the loop
            ' cannot change what is being enumerated.
            For Each field In oTalveRex.DocumentFields.Where(Function(oRecord) oRecord.Type = WordFieldTypes.wdFieldMergeField).ToList

                Try

                    Dim field1 = field
                    ' Matching is a plain substring test in merge-file order. With merge-file
                    ' fields "Client" then "ClientName", a code reading MERGEFIELD ClientName
                    ' takes the value of "Client", because that name is found first.
                    Dim oMergeFileField As DorvoVio.LEAPMergeField = (From oRecord In oMergeFile.Fields Where field1.Field.Code.Text.ToString.Contains(oRecord.FieldName)).FirstOrDefault

                    If IsNothing(oMergeFileField) Then
                        Continue For
                    End If

                    ' Only the first value is used; a merge-file field with no values throws here,
                    ' which the inner Catch logs before moving on.
                    field.Field.Result.Text = oMergeFileField.FieldValues.Item(0)
                    ' Hiding field codes makes the written result text visible instead of the
                    ' code.
                    field.Field.ShowCodes = False

                Catch ex As Exception
                    _logger.Error(ex)
                End Try
            Next
            oTalveRex.DocumentNotMerged = True

            Return LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Function

    ''' <summary>
    ''' Sets document variables named with "JS." from the matter's JSON file. The "JS." part is
    ''' removed to form a JSON path, and the value there is written back under "JS." plus that path,
    ''' or an empty value when the path is missing. For example, variable "JS.client.name" takes the
    ''' value at client.name.
    ''' </summary>
    Private Sub UpdateJSDocumentVariables(oTalveRex As TalveRexument)

        Dim updatableDocumentVariables As New List(Of Object)

        Try
            ' And does not short-circuit, but both operands are plain property reads, so only the
            ' combined result matters: an open-and-update action without questions skips the
            ' refresh.
            If oTalveRex.Action = ElriZaActions.OpenAndUpdateDocument And Not oTalveRex.AskQuestions Then Exit Sub

            ' The matter JSON is read in full for each call. A missing file, bad JSON or a root
            ' that is not an object throws, and the Catch shows it.
            Dim oMatterObj As JObject = JsonConvert.DeserializeObject(File.ReadAllText(My.FilePaths.FilePaths.MatterJSON(oTalveRex.MatterGUID).FullName))

            If IsNothing(oMatterObj) Then Exit Sub

            'loop through document variables
            For Each oDocVar In oTalveRex.WordDocument.Variables

                ' Not binds looser than =, so this reads Not (Contains("JS.") = False): only
                ' variables whose names contain "JS." are processed.
                If Not oDocVar.Name.Contains("JS.") = False Then
                    ' Replace removes every "JS." in the name, not just a leading one. A token
                    ' that is an object or array rather than a single value cannot be assigned to
                    ' JValue, which throws and ends the loop through the Catch.
                    Dim jToken As JValue = oMatterObj.SelectToken(oDocVar.Name.ToString.Replace("JS.", ""))

                    If IsNothing(jToken) Then
                        WordDocumentVariableTools.SetDocumentVariable(oTalveRex.WordDocument, oDocVar.Name, WordMiscellaneous.VerifyStringValue(String.Empty))
                    Else
                        ' The name is rebuilt from jToken.Path rather than reusing the original
                        ' variable name, so the written name follows the path as Json.NET reports
                        ' it.
                        WordDocumentVariableTools.SetDocumentVariable(oTalveRex.WordDocument, "JS." & jToken.Path, WordMiscellaneous.VerifyStringValue(jToken.Value))
                    End If
                End If
            Next

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' Executes the document's mail merge with blank lines suppressed, no pausing, and the data
    ''' source starting at record 1. Errors are shown and return Failure.
    ''' </summary>
    Private Function PerformMailingsAction(ByRef oTalveRex As TalveRexument) As LEAPFunctionResult

        PerformMailingsAction = LEAPFunctionResult.Failure

        Try

            With oTalveRex.WordDocument.MailMerge
                .Destination = 0
                .SuppressBlankLines = True

                With .DataSource
                    .FirstRecord = 1
                    .LastRecord = -16
                End With

                'RUN MERGE - This performs the time consuming operation
                .Execute(Pause:=False)
            End With

            PerformMailingsAction = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Function

    ''' <summary>
    ''' Applies a request XML to the tracked document named by its Code_Document value. It ensures
    ''' the user data directory exists, finds the open document carrying that code, and parses the
    ''' XML into it. It then notifies the events service and checks the merge file exists, unless
    ''' the document is a RenraRia document or the action closes, cancels or imports. Returns
    ''' Success, Failure, or IntendedForClosedDocument for documents that were open earlier.
    ''' </summary>
    Friend Function PerformTalveRexumentDataOperations(ByVal oXMLFile As XElement, ByRef oTalveRex As TalveRexument) As LEAPFunctionResult

        PerformTalveRexumentDataOperations = LEAPFunctionResult.Failure

        Try
            'Refresh and test
            My.DirectoryPaths.DirectoryPaths.CDEUser.Refresh()
            If Not My.DirectoryPaths.DirectoryPaths.CDEUser.Exists Then
                If My.DirectoryPaths.DirectoryPaths.RefreshPathReferences(False) <> LEAPFunctionResult.Success Then Exit Try
            End If

            ' A blank id throws here. An id that is not a GUID throws a FormatException on the
            ' next line; both end in the error dialog with Failure.
            If String.IsNullOrEmpty(oXMLFile.<Code_Document>.Value) Then Throw New BrilaTroException("Document Id is empty")

            'Check document exists
            If GetTalveRexFromOpenDocuments(oTalveRex, New Guid(oXMLFile.<Code_Document>.Value)) <> LEAPFunctionResult.Success Then Exit Try

            ' Requests for documents that were closed earlier return IntendedForClosedDocument
            ' without showing an error; any other untracked document is reported as not found.
            If IsNothing(oTalveRex) Then
                'Check to see whether this document has been previously open
                If DocumentCollectionHistory.Exists(Function(oRecord) oRecord.CodeUnique = oXMLFile.<Code_Document>.Value) = True Then
                    PerformTalveRexumentDataOperations = LEAPFunctionResult.IntendedForClosedDocument
                    Exit Try
                Else
                    Throw New BrilaTroException("The requested Document could not be found")
                End If
            End If

            ' Word is made visible before parsing, so anything the request triggers happens in a
            ' visible window.
            WordApplication.Visible = True
            WordApplication.Options.UpdateFieldsAtPrint = My.WordSettings.UpdateFieldsAtPrint

            'Force parse
            oTalveRex.ParseXML(oXMLFile)

            ' The null-conditional call skips the update when the document has no events service
            ' attached.
            oTalveRex.LeapEventsService?.UpdateTalveRexumentInfo(oTalveRex.GetTalveRexumentInfo())

            'Check file exists
            If Not oTalveRex.IsRenraRiaDocument Then
                Select Case oTalveRex.Action
                    ' These actions need no merge file, so they are exempt from the existence
                    ' check.
                    Case ElriZaActions.CloseDocument, ElriZaActions.CancelDocument, ElriZaActions.DocumentImported
                    Case Else
                        If Not File.Exists(oTalveRex.MergeFilePath) Then Throw New FileNotFoundException("The Merge File does not Exist", oTalveRex.MergeFilePath)
                End Select
            End If

            PerformTalveRexumentDataOperations = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Function

    ''' <summary>
    ''' Clears a pending matter change and tells the Insert Fields pane to refresh. Until this runs,
    ''' MergeDocumentContentControls keeps updating every custom XML part for the document, so it
    ''' belongs after the merge that applies the new matter.
    ''' </summary>
    Public Sub RefreshInsertFields(oTalveRex As TalveRexument)

        'Refresh the merge maps pane if there has been a change of matter.
        If oTalveRex.NewMatterGUID <> Guid.Empty Then
            oTalveRex.NewMatterGUID = Guid.Empty
            RaiseEvent RefreshInsertFieldsPaneAfterUpdate()
        End If

    End Sub

    ''' <summary>
    ''' Decides whether a close may go ahead. Closing is allowed with no action running or during
    ''' the listed actions, which close documents themselves. Any other running action gets a
    ''' message, and holding Ctrl at that moment resets ActionInProgress as an override. Once
    ''' TalveRexument.DocumentBeforeClose succeeds, templates may be marked as saved and the
    ''' document flagged as closing.
    ''' </summary>
    Public Function DocumentBeforeClose() As Boolean
        ' True is left in place on every early exit and on error. False is returned for a document
        ' that isn't ours, for the Ctrl override, and once TalveRexument.DocumentBeforeClose has
        ' succeeded.
        DocumentBeforeClose = True

        Dim oDocumentTemplate As Object
        Dim oTalveRex As TalveRexument = Nothing

        Try
            ' A close during Open is refused silently, leaving the True return value set at the
            ' top.
            If WordActions.ActionInProgress = WordActions.WordAutomationAction.Open Then
                _logger.Debug("User is trying to close the document before we have finished opening it")
                Exit Try
            End If

            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then
                _logger.Debug("The document being closed isn't ours")
                DocumentBeforeClose = False
                ' Untracked documents may close, and the toolbar is asked to recover with no
                ' context.
                RaiseEvent ShowToolbarRecovery(Nothing)
                Exit Try
            End If

            Select Case WordActions.ActionInProgress
                Case WordActions.WordAutomationAction.None
                    _logger.Debug("Closing document with nothing happening")
                Case WordActions.WordAutomationAction.ApplyContainer,
                    WordActions.WordAutomationAction.CancelDocument,
                    WordActions.WordAutomationAction.DeleteDocument,
                    WordActions.WordAutomationAction.FileSaveAs,
                    WordActions.WordAutomationAction.SaveDocumentAndClose
                    _logger.Debug("Closing the document during " + WordActions.ActionInProgress.ToString)

                Case Else
                    _logger.Debug("User tried to close the document while " + WordActions.ActionInProgress.ToString + " was running")
                    MsgBox("Unable to close the document until the current " & My.AutomationSettings.ApplicationName & " process has completed.", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                    ' Re-assigning the property re-applies the prefix and rewrites Word's status
                    ' bar, putting the add-in's message back after Word or the message box
                    ' replaced it.
                    StatusBarText = StatusBarText

                    ' Ctrl is read when the message box closes, not when the close started.
                    If My.Computer.Keyboard.CtrlKeyDown = True Then
                        _logger.Debug("Override has been used")
                        WordActions.ActionInProgress = WordActions.WordAutomationAction.None
                        DocumentBeforeClose = False
                    End If
                    Exit Try
            End Select

            ' A non-Success from the document's own close handling ends here with True left in
            ' place, so the close stays blocked.
            If oTalveRex.DocumentBeforeClose() <> LEAPFunctionResult.Success Then Exit Try

            ' Setting Saved to True marks each template as unchanged, so Word does not prompt to
            ' save templates while this document closes.
            If My.WordSettings.SaveTemplatesOnClose = True Then
                For Each oDocumentTemplate In WordApplication.Templates
                    If Not IsNothing(oDocumentTemplate) Then
                        oDocumentTemplate.Saved = True
                    End If
                Next
            End If

            DocumentBeforeClose = False
            ' Flagged only after every check has passed, so the flag is set only on closes this
            ' method has allowed.
            oTalveRex.ApplicationCloseInProgress = True

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oDocumentTemplate = Nothing
            oTalveRex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns True, after telling the user, when an unposted modern comment would block the named
    ''' request. Documents without merge or auto fields return False at once. Otherwise focus is
    ''' moved back to the document up to three times with 250 ms pauses. True requires an active
    ''' existing comment at the start and a pending comment both before and after the focus moves.
    ''' </summary>
    Public Function PromptUserToCloseCommentBeforeSavingDocument(oTalveRex As TalveRexument, requestType As String, Optional ByRef showingStatusForm As Boolean = False) As Boolean

        Dim result As Boolean

        If oTalveRex.MergeFieldsAndAutoFieldsCount = 0 Then
            result = False
        Else
            Dim hasActiveCommentsConditionOne As Boolean = False
            Dim hasActiveCommentsConditionTwo As Boolean = False

            If WordMiscellaneous.HasActiveExistingModernComment(oTalveRex) Then
                ' Selecting the scope of the comment at the selection moves the selection from the
                ' comment onto the document text it annotates.
                DirectCast(WordApplication.Selection.Range.Duplicate, Range).Comments(1).Scope.Select()
                hasActiveCommentsConditionTwo = True
            End If

            If WordMiscellaneous.HasPendingActiveModernComment(oTalveRex) Then
                ' Each TryMoveFocusOnDocument call shows the status form; it is hidden between
                ' attempts, and the third call leaves it on screen.
                Word.TryMoveFocusOnDocument("Please wait...")
                Threading.Thread.Sleep(250)
                StatusForm.StatusFormHide()
                Word.TryMoveFocusOnDocument("Please wait...")
                Threading.Thread.Sleep(250)
                StatusForm.StatusFormHide()
                Word.TryMoveFocusOnDocument("Please wait...")
                ' The ByRef flag tells the caller the status form is still showing. It stays True
                ' when the second pending check below returns False, so the caller must hide the
                ' form on that path too.
                showingStatusForm = True
            Else
                result = False
                Exit Function
            End If

            If WordMiscellaneous.HasPendingActiveModernComment(oTalveRex) Then
                hasActiveCommentsConditionOne = True
            Else
                result = False
                Exit Function
            End If

            ' Both conditions must hold; a pending comment with no active existing comment at the
            ' start returns False without a message.
            If hasActiveCommentsConditionTwo AndAlso hasActiveCommentsConditionOne Then
                If showingStatusForm Then
                    StatusForm.StatusFormHide()
                    showingStatusForm = False
                End If

                MsgBox($"Please post or discard pending comment before performing {requestType}.", MsgBoxStyle.Exclamation, My.AutomationSettings.ApplicationName)
                result = True
            Else
                result = False
            End If

        End If

        Return result

    End Function

    ''' <summary>
    ''' Shows the status form, then moves the selection off the comments story. When the selection
    ''' sits inside a comment, the scope of the first comment in the range is selected; otherwise
    ''' the same range is re-selected. A range with no comments in the comments story throws here.
    ''' </summary>
    Private Sub TryMoveFocusOnDocument(message As String)
        StatusForm.StatusFormShow(message)
        ' Duplicate gives an independent Range, so selecting through it does not depend on the
        ' live Selection object changing underneath.
        Dim oBRange As Range = WordApplication.Selection.Range.Duplicate

        If oBRange.StoryType = WdStoryType.wdCommentsStory Then
            oBRange.Comments(1).Scope.Select()
        Else
            oBRange.Select()
        End If
    End Sub

    ''' <summary>
    ''' Same gate as DocumentBeforeClose for printing: True while opening or while a blocking action
    ''' runs, and False when the document is untracked, when no or a permitted action is running, or
    ''' when the Ctrl override is used. MultiplePrintForContentControl is also permitted here. No
    ''' toolbar recovery or template step is involved.
    ''' </summary>
    Public Function DocumentBeforePrint() As Boolean
        DocumentBeforePrint = True

        Dim oTalveRex As TalveRexument = Nothing

        Try

            If WordActions.ActionInProgress = WordActions.WordAutomationAction.Open Then
                _logger.Debug("User is trying to print the document before we have finished opening it")
                Exit Try
            End If

            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then
                _logger.Debug("The document being printed isn't ours")
                DocumentBeforePrint = False
                Exit Try
            End If

            Select Case WordActions.ActionInProgress
                Case WordActions.WordAutomationAction.None
                    _logger.Debug("Printing document with nothing happening")
                Case WordActions.WordAutomationAction.ApplyContainer,
                    WordActions.WordAutomationAction.CancelDocument,
                    WordActions.WordAutomationAction.DeleteDocument,
                    WordActions.WordAutomationAction.FileSaveAs,
                    WordActions.WordAutomationAction.SaveDocumentAndClose,
                    WordActions.WordAutomationAction.MultiplePrintForContentControl
                    _logger.Debug("Printing the document during " + WordActions.ActionInProgress.ToString)

                Case Else
                    _logger.Debug("User tried to print the document while " + WordActions.ActionInProgress.ToString + " was running")
                    MsgBox("Unable to print the document until the current " & My.AutomationSettings.ApplicationName & " process has completed.", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                    StatusBarText = StatusBarText

                    If My.Computer.Keyboard.CtrlKeyDown = True Then
                        _logger.Debug("Override has been used")
                        WordActions.ActionInProgress = WordActions.WordAutomationAction.None
                        DocumentBeforePrint = False
                    End If
                    Exit Try
            End Select

            DocumentBeforePrint = False

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oTalveRex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs when Word quits. It waits while any automation action is running, polling once a
    ''' second; after 15 polls it asks whether to keep waiting, and anything but Retry stops
    ''' waiting. It then empties both document lists, deletes the duplicate templates directory and
    ''' sets both lists to Nothing.
    ''' </summary>
    Public Sub ApplicationQuit()

        Dim iCounter As Integer = 0
        Dim showAlertMessage = False
        Const constApplicationQuitDialogAfterSeconds = 15

        Do Until WordActions.ActionInProgress = WordActions.WordAutomationAction.None

            _logger.Debug(String.Format("Application Quit: Waiting for {0}", WordActions.ActionInProgress))

            ' The informational message is shown only on the first pass; later passes update the
            ' status bar instead.
            If Not showAlertMessage Then
                MsgBox(String.Format("Unable to close Microsoft Word until {0} has completed it's current task.", My.AutomationSettings.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                showAlertMessage = True
            End If

            iCounter += 1

            Threading.Thread.Sleep(1000)
            ' Shows progress such as "Waiting for Save (3 of 15)"; the count restarts at 1 after
            ' each Retry.
            StatusBarText = String.Format("Application Quit: Waiting for {0} ({1} of {2})", WordActions.ActionInProgress.ToString, iCounter.ToString, constApplicationQuitDialogAfterSeconds.ToString)

            'Has it taken over 15 seconds?
            If iCounter >= constApplicationQuitDialogAfterSeconds Then
                'Determine whether or not the user wants to force close the application to avoid a hung / zombie application
                If MsgBox(String.Format("It has been {1} seconds since {0} has responded.", My.AutomationSettings.ApplicationName, constApplicationQuitDialogAfterSeconds), MsgBoxStyle.RetryCancel + MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName) <> MsgBoxResult.Retry Then
                    Exit Do
                Else
                    iCounter = 0
                End If
            End If
        Loop

        ' Entries are removed from the end one at a time; the list itself is discarded below
        ' anyway.
        For iCounter = DocumentCollection.Count - 1 To 0 Step -1
            DocumentCollection.RemoveAt(iCounter)
        Next iCounter

        DocumentCollectionHistory.Clear()

        ' Delete(True) removes the directory together with everything inside it.
        My.DirectoryPaths.DirectoryPaths.DuplicateTemplates.Delete(True)

        ' After this, DocumentCollection and DocumentCollectionHistory are Nothing, so any later
        ' code that reads them without a null test fails.
        DocumentCollection = Nothing
        DocumentCollectionHistory = Nothing

        _logger.Debug("Application Quit: Word")

    End Sub

    Public Sub CallAutoExecRoutine()
        WordMain.AutoExecRoutine()
    End Sub

    ''' <summary>
    ''' Turns the active untracked document into a TalveRexument for the chosen matter and folder,
    ''' then saves it through the normal save action. A protected document must unprotect first, or
    ''' the user is warned and nothing changes. Time recorded while the document was untracked,
    ''' keyed by its full path, is carried over to the new object. The status form is hidden in
    ''' Finally on every path.
    ''' </summary>
    Public Sub SaveNewDocumentToLEAP(ByVal selectedMatterId As String, ByVal selectedFolderId As String, isBillable As Boolean)

        Dim oTalveRex As TalveRexument = Nothing

        Try

            Dim activeDoc = ActiveDocument

            If activeDoc Is Nothing Then Return

            If activeDoc.ProtectionType <> WdProtectionType.wdNoProtection Then
                ' Any document still in read mode is switched to print view with reading layout
                ' off before unprotecting. Screen updating is paused so the view switch is not
                ' redrawn step by step.
                If WordUpdateDocument.AnyDocumentInReadMode() Then
                    WordApplication.ScreenUpdating = False
                    WordApplication.ActiveWindow.View.Type = WordViewType.wdPrintView
                    WordApplication.ActiveWindow.View.ReadingLayout = False
                    WordApplication.ScreenUpdating = True
                End If

                If WordDocumentProtection.UnprotectWordDocument(activeDoc) <> LEAPFunctionResult.Success Then
                    MessageBox.Show(
                    $"The document could not be unlocked using the provided password. {PublicInformation.ApplicationName} is unable to assign this document to a matter.",
                    PublicInformation.ApplicationName,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)

                    _logger.Debug("Could not unprotect the document to assign to matter, exiting.")
                    Return
                End If
            End If

            'convert to Leap document
            oTalveRex = New TalveRexument(activeDoc, New Guid(selectedMatterId)) With {
                .FolderId = selectedFolderId,
                .IsBillable = isBillable
            }

            StatusForm.StatusFormShow($"Importing document to {PublicInformation.ApplicationName}...")
            ' Form letters plus a freshly created data source file give the new document the same
            ' merge setup that DoMerge uses for tracked documents.
            oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters

            WordMiscellaneous.CreateDataSourceFile(oTalveRex.MergeFilePath, oTalveRex.WordDocument)
            oTalveRex.WordDocument.MailMerge.OpenDataSource(oTalveRex.MergeFilePath)

            ' Added to DocumentCollection before saving, because
            ' ReturnActiveDocumentAsTalveRexument finds documents only through the collection.
            DocumentCollection.Add(oTalveRex)

            Dim documentFullName As String = DirectCast(oTalveRex.WordDocument, Document).FullName
            Dim nonTalveRex As NonTalveRexument = NonTalveRexumentService.Instance.GetNonTalveRexument(documentFullName)

            If nonTalveRex IsNot Nothing Then
                oTalveRex.TimeElapsedBeforeAddedToLeap = nonTalveRex.TimeEntry.Elapsed
                oTalveRex.DateOpened = nonTalveRex.DateOpened
                oTalveRex.ActiveTimeFragments = nonTalveRex.ActiveTimeFragments
                ' Create tells later time handling to create a new time entry from the
                ' carried-over elapsed time.
                oTalveRex.AutoTimeAction = AutoTimeActionType.Create

                'Remove the doc after it's gathered the time that was recorded against it
                NonTalveRexumentService.Instance.Remove(documentFullName)

                _logger.Debug($"Non LEAP Document: Date opened = {oTalveRex.DateOpened}")
                _logger.Debug($"Non LEAP Document: Time Elapsed Before Added To Leap: {oTalveRex.TimeElapsedBeforeAddedToLeap}")
            Else
                _logger.Debug($"Failed to retrieve Non LEAP document: {oTalveRex.Name}")
            End If

            ' Hands off to WordActions.WordEvent with SaveDocumentVersion; the actual save happens
            ' there.
            SaveDocumentWithoutClosing()
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oTalveRex = Nothing
            StatusForm.StatusFormHide()
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether the active document has a LEAP_GUID element in its custom XML part. It does
    ''' not check DocumentCollection. Any exception, including no open document or Word being busy,
    ''' is logged and gives False.
    ''' </summary>
    Public Function IsActiveDocumentALEAPSomething(Optional bShowNotOursMessage As Boolean = False) As Boolean

        Dim bResult As Boolean = False

        Try
            bResult = LEAPWordCustomPartTools.DoesElementExist(ActiveDocument, "LEAP_GUID")

        Catch ex As Exception

            _logger.Error(ex)

            If ex.Message = "This command is not available because no document is open." OrElse ex.Message.Contains("The message filter indicated that the application is busy.") Then
                'Fail silently
                Exit Try
            End If
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Asks for a matter and folder for the active document and saves it there. The host
    ''' application must be running. A localized loading message shows until the dialog hides it
    ''' through the callback passed in ShowAssignToMatter. Cancelling returns without saving the
    ''' form settings; a blank matter id skips the save but still stores the settings.
    ''' </summary>
    Public Sub SaveDocumentToMatter(resourceManager As ResourceManager)

        If Not My.AutomationSettings.ApplicationRunning(True, "Save to Matter") Then Exit Sub

        Dim _currentCultureInfo As System.Globalization.CultureInfo = LanguageUtils.GetCurrentCultureInfo(HostApplicationTypes.MicrosoftWord)
        ' The user's culture resource set is tried first, with the default set as the fallback
        ' when a string is missing.
        Dim _userResourceSet As ResourceSet = LanguageUtils.GetResourceSet(resourceManager, _currentCultureInfo)
        Dim _defaultResourceSet As ResourceSet = LanguageUtils.GetDefaultResourceSet(resourceManager)
        StatusForm.StatusFormShow(LanguageUtils.GetResourceString("statusForm_LoadingMatters_Message", _userResourceSet, _defaultResourceSet))

        _logger.Info("SaveDocumentToMatter: calling ShowAssignToMatter")
        Dim selected As AssignToMatterOutput = Word.ShowAssignToMatter("Save to Matter")
        _logger.Info($"SaveDocumentToMatter: ShowAssignToMatter returned, result is {If(selected Is Nothing, "Nothing", "populated")}")
        If selected Is Nothing Then Return
        If Not String.IsNullOrWhiteSpace(selected.MatterId) Then
            SaveNewDocumentToLEAP(selected.MatterId, selected.FolderId, selected.IsBillable)
        End If

        ' Stores the dialog's filter, sort, name style, matter and folder so ShowAssignToMatter
        ' can restore them on the next open.
        My.AutomationSettings.SetSaveToMatterFormSettings(selected.SelectedFilter, selected.SortDirection, selected.SortMemberPath, selected.IsShortName, SourceApp.Word, selected.MatterId, selected.FolderId)

    End Sub

    ''' <summary>
    ''' Builds the input for the matter dialog and shows it, returning Nothing on cancel. The
    ''' billable default follows AutoTimeEnabled. Saved "fAssignToMatter-v2" settings restore sort,
    ''' filter, name style and default folders. StatusForm.StatusFormHide is passed so the dialog
    ''' can hide the loading message when it is ready.
    ''' </summary>
    Private Function ShowAssignToMatter(windowTitle As String) As AssignToMatterOutput
        Dim uiApplicationServiceFacade As New UIApplicationFacadeService()

        Dim oAssignToMatterInput As New AssignToMatterInput With
            {
                .StaffId = My.Staff.Staff.StaffGUID.ToString(),
                .AuthToken = LeapAuth.GetAuthToken(),
                .Mode = SourceApp.Word
            }

        oAssignToMatterInput.WindowTitle = windowTitle
        oAssignToMatterInput.WindowIcon = My.AutomationSettings.ApplicationIcon

        oAssignToMatterInput.IsBillable = PublicInformation.AutoTimeEnabled
        oAssignToMatterInput.IsAutotimeEnabled = PublicInformation.AutoTimeEnabled

        'Apply "Assign to Matter" window settings (filter, sort, etc) if they exist
        Dim savedFormSettings As XElement = My.AutomationSettings.GetFormSettings("fAssignToMatter-v2")
        If savedFormSettings IsNot Nothing Then
            oAssignToMatterInput.SortMemberPath = savedFormSettings.Element("SortMemberPath")?.Value
            ' A missing SortDirection element yields Nothing, which CType turns into the enum's
            ' zero value, ListSortDirection.Ascending.
            oAssignToMatterInput.SortDirection = CType(savedFormSettings.Element("SortDirection")?.Value, ListSortDirection)
            oAssignToMatterInput.SelectedMatterFilter = savedFormSettings.Element("Filter")?.Value
            oAssignToMatterInput.IsShortName = savedFormSettings.Element("IsShortName")?.Value.ToBoolean()
            oAssignToMatterInput.DefaultFolders = My.AutomationSettings.GetDefaultFolders(savedFormSettings, SourceApp.Word)
        End If

        Return uiApplicationServiceFacade.ShowAssignToMatterDialog(oAssignToMatterInput, AddressOf StatusForm.StatusFormHide)

    End Function

    ''' <summary>
    ''' Moves the active tracked document to another matter. The new matter GUID and folder are set,
    ''' and a standard update request is sent through WordActions. For documents using RenraRia
    ''' services it then updates the matter context and warns when that context is not a project
    ''' one. Being Async Sub, the caller continues once the Await yields; exceptions after it are
    ''' still caught here.
    ''' </summary>
    Public Async Sub ChangeMatterData()

        Dim oTalveRex As TalveRexument = Nothing

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) = LEAPFunctionResult.Failure Then Exit Sub

            Dim selected As AssignToMatterOutput = ShowAssignToMatter("Change Matter")
            If selected Is Nothing Then Exit Try

            If Not String.IsNullOrWhiteSpace(selected.MatterId) Then
                ' NewMatterGUID marks the change as pending; MergeDocumentContentControls then
                ' updates every custom XML part until RefreshInsertFields clears it.
                oTalveRex.NewMatterGUID = New Guid(selected.MatterId)
                oTalveRex.FolderId = selected.FolderId
                WordActions.SendUpdateDocumentRequest(oTalveRex, UpdateRecordType.Standard)
            End If

            ' Dialog settings are stored even when no matter id was returned, matching
            ' SaveDocumentToMatter.
            My.AutomationSettings.SetSaveToMatterFormSettings(selected.SelectedFilter, selected.SortDirection, selected.SortMemberPath, selected.IsShortName, SourceApp.Word, selected.MatterId, selected.FolderId)

            ' The matter context is updated only for documents using RenraRia services.
            If Not oTalveRex.UseRenraRiaServices Then Exit Try

            Dim matterContextService As IMatterContextService = ServiceLocator.ServiceProvider.GetRequiredService(Of IMatterContextService)()
            Await matterContextService.UpdateMatterContext(selected.MatterId, Nothing, Nothing)

            If Not matterContextService.UsingProjectMatterContext Then
                MsgBox(matterContextService.NonProjectMatterContextWarning, MsgBoxStyle.OkOnly, "LEAP")
            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' Reports IsPrecedent for the active tracked document, or False when the document is untracked
    ''' or an error occurs. Errors are only logged here.
    ''' </summary>
    Public Function IsActiveDocumentALEAPPrecedent() As Boolean

        Dim bResult As Boolean = False

        Dim oTalveRex As TalveRexument = Nothing

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then Exit Try

            bResult = oTalveRex.IsPrecedent

        Catch ex As Exception
            _logger.Error(ex)
        Finally
            oTalveRex = Nothing
        End Try

        _logger.Debug(String.Format("IsActiveDocumentALEAPPrecedent: {0}", bResult))

        Return bResult
    End Function

    ''' <summary>
    ''' Reports RenraRiaDocument for the active tracked document, or False when untracked. Unlike
    ''' the precedent check, errors here are also shown to the user.
    ''' </summary>
    Public Function IsActiveDocumentARenraRiaDocument() As Boolean

        Dim bResult As Boolean = False

        Dim oTalveRex As TalveRexument = Nothing

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then Exit Try

            bResult = oTalveRex.RenraRiaDocument

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oTalveRex = Nothing
        End Try

        _logger.Debug(String.Format("IsActiveDocumentALEAPPrecedent: {0}", bResult))

        Return bResult
    End Function

    ''' <summary>
    ''' Reports IsUsingNewFields for the active tracked document, or False when untracked or on
    ''' error.
    ''' </summary>
    Public Function IsActiveDocumentUsingNewFields() As Boolean

        Dim bResult As Boolean = False

        Dim oTalveRex As TalveRexument = Nothing

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then Exit Try

            bResult = oTalveRex.IsUsingNewFields()

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oTalveRex = Nothing
        End Try

        _logger.Debug(String.Format("IsActiveDocumentUsingNewFields: {0}", bResult))

        Return bResult
    End Function

    ''' <summary>
    ''' Reports IsWordBill for the active tracked document, or False otherwise. Errors are only
    ''' logged and nothing is written to the debug log.
    ''' </summary>
    Public Function IsActiveDocumentALEAPWorbill() As Boolean

        Dim bResult As Boolean = False

        Dim oTalveRex As TalveRexument = Nothing

        Try

            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then Exit Try

            bResult = oTalveRex.IsWordBill

        Catch ex As Exception
            _logger.Error(ex)
        Finally
            oTalveRex = Nothing
        End Try


        Return bResult

    End Function

    ''' <summary>
    ''' Returns the active tracked document's accounting XML, or Nothing when the document is
    ''' untracked or an error occurs.
    ''' </summary>
    Public Function GetActiveDocumentAccountingData() As XElement

        Dim oXML As XElement = Nothing

        Dim oTalveRex As TalveRexument = Nothing

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then Exit Try

            oXML = oTalveRex.AccountingXmlData

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oTalveRex = Nothing
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Reports IsAccountingDocument for the active tracked document, or False when untracked or on
    ''' error.
    ''' </summary>
    Public Function IsActiveDocumentALEAPAccountingDocument() As Boolean

        Dim bResult As Boolean = False

        Dim oTalveRex As TalveRexument = Nothing

        Try

            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then Exit Try

            bResult = oTalveRex.IsAccountingDocument

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oTalveRex = Nothing
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns the auth token stored on the active tracked document, or an empty string when the
    ''' document is untracked or an error occurs.
    ''' </summary>
    Public Function GetLEAPAuthTokenForDocument() As String
        Dim oTalveRex As TalveRexument = Nothing

        Dim authToken As String = String.Empty

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then Exit Try

            authToken = oTalveRex.LEAPAuthToken
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oTalveRex = Nothing
        End Try

        Return authToken
    End Function

    ''' <summary>
    ''' Reports AttachVBATemplate for the active tracked document. It is False when untracked, which
    ''' lets SpecialPaste send its pasted-fields update for untracked documents too.
    ''' </summary>
    Public Function IsVBATemplateAttached() As Boolean
        Dim oTalveRex As TalveRexument = Nothing

        Dim vbaTemplateAttached As Boolean

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) <> LEAPFunctionResult.Success Then Exit Try

            vbaTemplateAttached = oTalveRex.AttachVBATemplate
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oTalveRex = Nothing
        End Try

        Return vbaTemplateAttached
    End Function

    ''' <summary>
    ''' Applies a container request given as XML text. It first waits for Word to stop being busy,
    ''' polling every 500 ms for up to 1500 ms, so three busy polls end it. Word is hidden during
    ''' the work unless WordVisible is true or a debugger is attached, and is made visible again
    ''' afterwards, even after errors.
    ''' </summary>
    Public Function ApplyContainer(ByVal XML As String) As String
        Dim result = String.Empty
        Dim oXML As XElement = Nothing
        Dim timeoutMillisecond As Integer = 1500
        Dim elapsedTimeMillisecond As Integer = 0

        Try
            While WordApplicationUtil.IsWordApplicationBusy(WordApplication)
                Threading.Thread.Sleep(500)
                elapsedTimeMillisecond += 500

                If elapsedTimeMillisecond >= timeoutMillisecond Then
                    ' The integer 5 is converted to the string "5" as the return value. Leaving
                    ' from inside the Try skips the Visible = True below, which is harmless
                    ' because visibility has not been changed yet.
                    Return 5
                End If
            End While

            oXML = XElement.Parse(XML)
            If Not Debugger.IsAttached AndAlso Not oXML.<WordVisible>.Value.ToBoolean() Then WordApplication.Visible = False

            ' The worker gets its own freshly parsed XElement, separate from oXML, which was
            ' parsed only to read WordVisible.
            result = WordApplyContainer.LCApplyContainerWorker(XElement.Parse(XML))

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oXML = Nothing
        ' Runs on success and after a caught exception, so a failed worker does not leave Word
        ' hidden.
        WordApplication.Visible = True

        Return result
    End Function

    Friend Sub RaiseEventDisableToolbar()
        RaiseEvent DisableToolbar()
    End Sub

    Friend Sub RaiseEventEnableToolbar()
        RaiseEvent EnableToolbar()
    End Sub

    Friend Sub RaiseEventLEAPGuidDocumentVariableDeleted(oGuid As Guid)
        RaiseEvent LEAPGuidDocumentVariableDeleted(Nothing, New LEAPGuidDocumentVariableDeletedEventArgs(oGuid))
    End Sub

    ''' <summary>
    ''' Shows the status text, starts a 60-second TimeOut and hooks Timeout_TimedOutHandler before
    ''' raising RequestSent. If nothing disposes the timer earlier, the handler resets the action
    ''' state when it fires.
    ''' </summary>
    Friend Sub RaiseEventRequestSent(sStatusTextMessage As String)
        StatusBarText = sStatusTextMessage

        RequestTimeout = New TimeOut(New TimeSpan(0, 0, 60))

        AddHandler RequestTimeout.TimedOut, AddressOf Timeout_TimedOutHandler
        RaiseEvent RequestSent()
    End Sub

    Friend Sub RaiseEventShowToolbar()
        RaiseEvent ShowToolbar()
    End Sub

    ''' <summary>
    ''' A Nothing XML is forwarded as a Nothing context, matching what DocumentBeforeClose raises
    ''' for untracked documents; otherwise failedAction is packed with the XML.
    ''' </summary>
    Friend Sub RaiseEventShowToolbarRecovery(oXML As XElement, failedAction As WordActions.WordAutomationAction)
        If IsNothing(oXML) Then
            RaiseEvent ShowToolbarRecovery(Nothing)
        Else
            RaiseEvent ShowToolbarRecovery(New ToolbarRecoveryContext(oXML, failedAction))
        End If
    End Sub

    Friend Sub RaiseEventUpdateTeamsTabVisibility(isVisible As Boolean)
        RaiseEvent UpdateTeamsTabVisibility(isVisible)
    End Sub

    ''' <summary>
    ''' True only when the computer is not locked, the Word window is not minimized, and the given
    ''' document is the very object returned as ActiveDocument. A failure reading the window state
    ''' is logged and counted as not minimized. A Nothing ActiveDocument always gives False.
    ''' </summary>
    Private Function IsDocumentActive(document As Document) As Boolean
        Dim application = document.Application

        Dim appIsMinimised As Boolean = False

        Try
            appIsMinimised = application.WindowState = WdWindowState.wdWindowStateMinimize
        Catch ex As Exception
            _logger.Debug(ex)
        End Try

        Dim isComputerLocked = TimeTracking.IsComputerLocked

        Dim currentActiveDocument = ActiveDocument

        ' ReferenceEquals compares object identity rather than names, so two documents with the
        ' same name are not confused.
        Dim isActive As Boolean = Not isComputerLocked AndAlso
                                  Not appIsMinimised AndAlso
                                  currentActiveDocument IsNot Nothing AndAlso
                                  Object.ReferenceEquals(currentActiveDocument, document)

        If currentActiveDocument IsNot Nothing Then
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] IsDocumentActive: {isActive}, active:{currentActiveDocument.Name}, current: {document.Name}, isMinimized: {appIsMinimised}, isLocked: {isComputerLocked}")
        End If

        Return isActive
    End Function

    ''' <summary>
    ''' Returns Nothing unless Word is present, no protected-view window is active and at least one
    ''' document is open. The checks short-circuit in this order because the later ones read through
    ''' WordApplication. An exception from Word's ActiveDocument is logged and also gives Nothing.
    ''' </summary>
    Public ReadOnly Property ActiveDocument As Document
        Get
            Dim oDoc As Document = Nothing
            If WordApplicationIsNotNothing() AndAlso
                    DocumentIsNotInProtectedView() AndAlso
                    DocumentCountIsNotZero() Then
                Try
                    oDoc = WordApplication.ActiveDocument
                Catch ex As Exception
                    _logger.Error(ex)
                End Try
            End If
            Return oDoc
        End Get
    End Property

    ''' <summary>
    ''' Because the WordApplication getter throws instead of returning Nothing once AutoExec has
    ''' fired, this can return False only before that point.
    ''' </summary>
    Private Function WordApplicationIsNotNothing() As Boolean
        If WordApplication Is Nothing Then
            If My.Debug.Debug.InDebugMode Then _logger.Debug("Word application object is nothing")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False only when Word's major version is 14 or above and a protected-view window is
    ''' active. The major version comes from the first two characters of Version: "16.0" gives 16
    ''' and is checked. A version text such as "9.0" gives "9.", fails to parse, is logged and
    ''' returns True, as does a missing version.
    ''' </summary>
    Private Function DocumentIsNotInProtectedView() As Boolean
        Dim currentVersion As String = WordApplication?.Version
        Dim sectionLength = 2
        Dim majorVersion As Integer

        ' Wether the document is in Protected View is confirmed through that fact that active protected view window is not null for Word desktop version greater than or equal to 14.
        ' Word desktop version are: Word 2010 - 14 / Word 2013 - 15 / Word 2016 (Major Release prior to 2019/2021) - 16 / Word 2019 - 16 / Word 2021 - 16
        Dim wordDesktopConfirmVersion = 14

        If Not String.IsNullOrWhiteSpace(currentVersion) Then

            If currentVersion.Length >= sectionLength AndAlso Integer.TryParse(Left(currentVersion, sectionLength), majorVersion) Then

                If Not majorVersion < wordDesktopConfirmVersion AndAlso
                    Not IsNothing(WordApplication?.ActiveProtectedViewWindow) Then
                    _logger.Debug("Document is in Protected View.")
                    Return False
                End If

            Else
                _logger.ForContext("Version", currentVersion).Debug("WordApplication Version has an invalid format.")
            End If

        Else
            _logger.Debug("WordApplication Version is not available.")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Treats a missing Documents collection like an empty one, so ActiveDocument is never read
    ''' when no document is open.
    ''' </summary>
    Private Function DocumentCountIsNotZero() As Boolean
        If WordApplication.Documents Is Nothing OrElse WordApplication.Documents.Count = 0 Then
            If My.Debug.Debug.InDebugMode Then _logger.Debug("Word document count is 0")

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Passes a dragged content control and its document to IContentControlFieldMoveService, which
    ''' is resolved on every call.
    ''' </summary>
    Public Sub ContentControlFieldDragged(document As Document, cc As ContentControl)
        ServiceLocator.Resolve(Of IContentControlFieldMoveService)().OnMoved(cc, document)
    End Sub

    'AUTO TIME

    Public Function WordApplicationWindowActivate(document As Document) As Boolean

        ' Starts time tracking when a document window is activated, and returns True only when
        ' that document really is the active one. Untracked documents start path-keyed tracking in
        ' NonTalveRexumentService. Tracked ones start TimeEntry unless it is running or
        ' IsTimerPaused is set, and always start ActiveTimeStopwatch if stopped. Both kinds
        ' register with idle detection.
        Dim oTalveRex As TalveRexument = Nothing
        WordApplicationWindowActivate = False

        Try
            ' GetTalveRexFromCollection returns only Success or Failure, so the two cases cover
            ' every outcome.
            Select Case GetTalveRexFromCollection(oTalveRex, document)
                Case LEAPFunctionResult.Failure
                    'Not a LEAP document

                    If IsDocumentActive(document) Then
                        ' Non-LEAP documents are tracked by full path. That key must match the one
                        ' used by StopTimeTracking on deactivate and by GetNonTalveRexument when
                        ' the document is later saved to a matter.
                        NonTalveRexumentService.Instance.StartTimeTracking(document.FullName)
                        WordApplicationWindowActivate = True

                        IdleDetectionServiceManager.Instance.SetActiveDocument(False, Nothing, document.FullName)
                    End If

                Case LEAPFunctionResult.Success
                    If IsDocumentActive(document) Then
                        If oTalveRex.TimeEntry.IsRunning Then
                            'Timer is already running, perhaps we have switched from one LEAP doc to antoher LEAP doc
                            _logger.Debug(String.Format("[AUTOTIME] Timer is already running: {0}, Document: {1}", oTalveRex.TimeEntry.Elapsed, oTalveRex.Name))
                        ElseIf Not oTalveRex.IsTimerPaused Then
                            oTalveRex.TimeEntry.Start()
                            _logger.Debug(String.Format("[AUTOTIME] Time Recording STARTED: {0}, Document: {1}", oTalveRex.TimeEntry.Elapsed, oTalveRex.Name))
                        Else
                            _logger.Debug(String.Format("[AUTOTIME] Timer is stopped by user: {0}, Document: {1}", oTalveRex.TimeEntry.Elapsed, oTalveRex.Name))
                        End If

                        If oTalveRex.ActiveTimeStopwatch.IsRunning Then
                            _logger.Debug(String.Format("[AUTOTIME] ActiveTimer is already running, Document: {0}", oTalveRex.Name))
                        Else
                            oTalveRex.ActiveTimeStopwatch.Start()
                            _logger.Debug(String.Format("[AUTOTIME] ActiveTime Recording STARTED, Document: {0}", oTalveRex.Name))
                        End If

                        WordApplicationWindowActivate = True

                        IdleDetectionServiceManager.Instance.SetActiveDocument(True, oTalveRex, document.FullName)
                    End If

            End Select

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oTalveRex = Nothing
    End Function

    ''' <summary>
    ''' Stops time tracking when a document window is deactivated. Tracked documents stop TimeEntry
    ''' unless the action is OpenAndUpdateDocument. Each active period's stopwatch time is stored as
    ''' one ActiveTimeFragment stamped with the current time, and idle detection is cleared only if
    ''' it was following this same document.
    ''' </summary>
    Public Sub WordApplicationWindowDeactivate(document As Document)
        Dim oTalveRex As TalveRexument = Nothing

        Try

            Select Case GetTalveRexFromCollection(oTalveRex, document)
                Case LEAPFunctionResult.Failure

                    ' The full path must match the one used by StartTimeTracking on activation, or
                    ' the running entry is not found.
                    NonTalveRexumentService.Instance.StopTimeTracking(document.FullName)

                    If IdleDetectionServiceManager.Instance.ActiveDocumentWindowName = document.FullName Then
                        IdleDetectionServiceManager.Instance.ClearActiveDocument()
                    End If

                Case Else

                    If oTalveRex.Action <> ElriZaActions.OpenAndUpdateDocument Then
                        If oTalveRex.TimeEntry.IsRunning Then
                            oTalveRex.TimeEntry.Stop()
                            oTalveRex.IsTimerRunning = False
                            ' Setting IsTimerPaused here means WordApplicationWindowActivate takes
                            ' its "stopped by user" branch and will not restart TimeEntry until
                            ' something else clears the flag.
                            oTalveRex.IsTimerPaused = True
                            _logger.Debug(String.Format("[AUTOTIME] Time Recording STOPPED: {0}, Document: {1}", oTalveRex.TimeEntry.Elapsed, oTalveRex.Name))
                        Else
                            _logger.Debug(String.Format("[AUTOTIME] Timer has already stopped: {0}, Document: {1}", oTalveRex.TimeEntry.Elapsed, oTalveRex.Name))
                        End If
                    End If

                    If oTalveRex.ActiveTimeStopwatch.IsRunning Then
                        oTalveRex.ActiveTimeFragments.Add(New ActiveTimeFragment(Date.Now, oTalveRex.ActiveTimeStopwatch.Elapsed))

                        ' Reset sets the stopwatch to zero, so the next activation starts a new
                        ' fragment instead of adding to this one.
                        oTalveRex.ActiveTimeStopwatch.Reset()
                        _logger.Debug(String.Format("[AUTOTIME] ActiveTime Recording STOPPED, Document: {0}", oTalveRex.Name))
                    Else
                        _logger.Debug(String.Format("[AUTOTIME] ActiveTimer has already stopped, Document: {0}", oTalveRex.Name))
                    End If

                    ' Comparing the tracked name first keeps a late deactivate from clearing idle
                    ' detection for another document that was activated in between.
                    If IdleDetectionServiceManager.Instance.ActiveDocumentWindowName = document.FullName Then
                        IdleDetectionServiceManager.Instance.PauseAutoTimer(oTalveRex)
                        IdleDetectionServiceManager.Instance.ClearActiveDocument()
                    End If
            End Select

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oTalveRex = Nothing
    End Sub


    ''' <summary>
    ''' Fired by RequestTimeout after 60 seconds without a response. It resets the action state so
    ''' the toolbar and close, print and quit checks are no longer blocked, re-enables the toolbar
    ''' and disposes the timer.
    ''' </summary>
    Friend Sub Timeout_TimedOutHandler()
        _logger.Debug("We have timed out waiting for the front end")

        StatusBarText = "Request has timed out"
        WordActions.ActionInProgress(False) = WordActions.WordAutomationAction.None
        RaiseEvent EnableToolbar()

        If Not IsNothing(RequestTimeout) Then
            RequestTimeout.Dispose()
            RequestTimeout = Nothing
        End If
    End Sub

    Friend Sub LEAPToolbarBeforeWordAction()
        RaiseEvent RefreshLEAPToolbarBeforeWordAction()
    End Sub

    Friend Sub LEAPToolbarAfterWordAction(oXML As XElement)
        RaiseEvent RefreshLEAPToolbarAfterWordAction(oXML)
    End Sub

#Region "File"


#Region "Microsoft Word"

    ''' <summary>
    ''' Prints a file named in the request XML. It waits for the file to reach the disk, captures or
    ''' starts Word, opens the file, asks for a printer with the paper size requested and prints,
    ''' then closes without saving. Cancelling the printer dialog or a print error still closes the
    ''' document and returns Success. Word is quit in Finally only when CaptureWordSession reported
    ''' starting it.
    ''' </summary>
    Public Function PrintWordDocument(oXML As XElement) As LEAPFunctionResult
        PrintWordDocument = LEAPFunctionResult.Failure

        Dim bStart As Boolean = False
        Dim oWorkingDocument As Object = Nothing

        Try

            StatusForm.StatusFormShow("Printing ...")

            'We need to wait for the file to be available on the system for access
            If Not FileSystem.FileSystem.WaitForFileToBeWrittenToDisk(oXML.<Document_Path>.Value) Then
                Throw New FileNotFoundException(String.Format("The file does not exist ({0})", oXML.<Document_Path>.Value))
            End If

            ' bStart comes back True when this call started Word, which is what makes the Finally
            ' block quit it.
            If CaptureWordSession(bStart, False) <> LEAPFunctionResult.Success Then
                _logger.Debug("Capture Word Session Failed")
                Exit Try
            End If

            oWorkingDocument = WordApplication.Documents.Open(oXML.<Document_Path>.Value)

            Dim oPaperKind As Printing.PaperKind

            ' Only the exact text "PaperLetter" selects Letter; any other value, including a
            ' missing element, falls back to A4.
            If oXML.<Paper_Size>.Value = "PaperLetter" Then
                oPaperKind = Printing.PaperKind.Letter
            Else
                oPaperKind = Printing.PaperKind.A4
            End If

            Try

                Dim printerName As String = GetPrinterName(oPaperKind)

                If String.IsNullOrEmpty(printerName) Then
                    Exit Try
                End If

                'Printer selected
                If Not String.IsNullOrWhiteSpace(printerName) Then
                    ' Changing ActivePrinter changes the printer for the whole Word application,
                    ' not just this document.
                    oWorkingDocument.Application.ActivePrinter = printerName
                End If

                oWorkingDocument.PrintOut(False)

            Catch ex As Exception
                _logger.Error(ex)
            End Try

            ' Closed without saving so the print run leaves the file unchanged.
            oWorkingDocument.Close(wdDoNotSaveChanges)

            PrintWordDocument = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally

            If bStart Then
                WordApplication.Quit()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Builds and prints a comments report from every Items/Document_Path element in the XML, using
    ''' a separate hidden Word instance. Each file becomes one row of a three-column table: Staff
    ''' attribute, Created attribute, then the file's content pasted in. The header text is set, a
    ''' printer chosen and the report printed, then closed unsaved; the report instance is quit in
    ''' Finally.
    ''' </summary>
    Public Sub CombineComments(oXML As XElement)

        Dim lMergeFiles As New List(Of XElement)

        Dim objCommentReport As Object = Nothing
        Dim objCommentsTable As Object = Nothing
        Dim oReportWordApplication As Object = Nothing

        Try

            StatusForm.StatusFormShow("Creating Comments Report ...")

            For Each oMergeFile As XElement In oXML.Elements("Items").Elements("Document_Path").ToList

                lMergeFiles.Add(oMergeFile)

                'We need to wait for the file to be available on the system for access
                If Not FileSystem.FileSystem.WaitForFileToBeWrittenToDisk(oMergeFile.Value) Then
                    Throw New FileNotFoundException(String.Format("The file does not exist ({0})", oMergeFile.Value))
                End If
            Next

            ' With no files the method ends before any Word instance is created, so the Finally
            ' block has nothing to quit.
            If lMergeFiles.Count = 0 Then Exit Sub

            ' Creates a new, hidden Word instance for the report, kept apart from the shared
            ' WordApplication reference, which Finally quits.
            oReportWordApplication = CreateObject("Word.Application")
            oReportWordApplication.Visible = False

            objCommentReport = oReportWordApplication.Documents.Add

            With objCommentReport.PageSetup
                ' Word measures margins in points, so these are 60 pt at the top and 42 pt on each
                ' side.
                .TopMargin = 60
                .LeftMargin = 42
                .RightMargin = 42
            End With

            ' One row per file with three columns; for example three files give a 3 × 3 table
            ' placed at the very start of the new document.
            objCommentsTable = objCommentReport.Tables.Add(objCommentReport.Range(0, 0), lMergeFiles.Count, 3)

            With objCommentsTable
                .Borders(WordFieldTypes.wdBorderHorizontal).LineStyle = WordFieldTypes.wdFieldRef
                .Borders(WordFieldTypes.wdFieldEmpty).LineStyle = WordFieldTypes.wdLineStyleSingle
                ' The column widths are in points and add up to 515 pt, the width between the 42
                ' pt side margins of the page.
                .Columns(1).Width = 110
                .Columns(2).Width = 110
                .Columns(3).Width = 295
            End With

            Dim iCommentsTableCount As Integer = 1

            For Each oMergeFile As XElement In lMergeFiles
                Dim objTempDoc As Object = oReportWordApplication.Documents.Open(oMergeFile.Value)

                ' The range stops one character short of the end so the document's final paragraph
                ' mark is left out. The copy replaces whatever the user had on the clipboard.
                objTempDoc.Range(0, objTempDoc.Characters.Count - 1).Copy()

                With objCommentsTable.Rows(iCommentsTableCount)
                    .Range.ParagraphFormat.SpaceBefore = 6
                    .Range.ParagraphFormat.SpaceAfter = 6
                    ' A file element without Staff or Created gives Nothing here, and reading
                    ' Value then throws, which ends the report through the outer Catch.
                    .Cells(1).Range.Text = oMergeFile.Attribute("Staff").Value
                    .Cells(2).Range.Text = oMergeFile.Attribute("Created").Value
                    .Cells(3).Range.Paste()
                End With

                ' Each source file is closed unsaved right after its row is filled, so only the
                ' report stays open in the hidden instance.
                objTempDoc.Close(wdDoNotSaveChanges)
                iCommentsTableCount += 1
            Next

            objCommentReport.Sections(1).Headers(WordFieldTypes.wdHeaderFooterPrimary).Range.Text = oXML.<Header>.Value

            Try

                Dim oPaperKind As Printing.PaperKind

                If oXML.<Paper_Size>.Value = "PaperLetter" Then
                    oPaperKind = Printing.PaperKind.Letter
                Else
                    oPaperKind = Printing.PaperKind.A4
                End If

                Dim printerName As String = GetPrinterName(oPaperKind)

                If String.IsNullOrEmpty(printerName) Then
                    Exit Try
                End If

                'Printer selected
                If Not String.IsNullOrWhiteSpace(printerName) Then
                    objCommentReport.Application.ActivePrinter = printerName
                End If

                objCommentReport.PrintOut(False)

            Catch ex As Exception
                _logger.Error(ex)
            End Try

            objCommentReport.Close(wdDoNotSaveChanges)

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            If oReportWordApplication IsNot Nothing Then
                oReportWordApplication.Quit()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Shows a print dialog set up for a single page range, with the dialog's document defaulting
    ''' to the requested paper size when the selected printer offers it. Returns the chosen printer
    ''' name, or Nothing when the user cancels. Only the name is returned; the page range and paper
    ''' size chosen in the dialog are not passed back.
    ''' </summary>
    Public Function GetPrinterName(Optional defaultPaperKind As Printing.PaperKind = Printing.PaperKind.A4) As String

        'Allow all pages
        Dim cdPrinter As New PrintDialog
        Dim printerName As String = String.Empty

        cdPrinter.AllowSomePages = True

        With cdPrinter.PrinterSettings
            .MinimumPage = 1
            .FromPage = 1
            .ToPage = 1
        End With

        cdPrinter.Document = New Printing.PrintDocument

        ' Every matching paper size is assigned in turn, so when several share the same kind the
        ' last one listed is the one kept.
        For Each ps As Printing.PaperSize In cdPrinter.PrinterSettings.PaperSizes
            If ps.Kind = defaultPaperKind Then
                cdPrinter.Document.DefaultPageSettings.PaperSize = ps
            End If
        Next

        If cdPrinter.ShowDialog().Equals(DialogResult.OK) Then
            'Printer selected
            printerName = cdPrinter.PrinterSettings.PrinterName
        Else
            _logger.Debug("User cancelled the printing job.")
            Return Nothing
        End If

        Return printerName
    End Function

#End Region

#End Region

#Region "Manage"

#End Region

#Region "Formatting"

#Region "Formatting - Field Merge"

#End Region

#Region "Formatting - Signatures"

#End Region

#End Region

#Region "Toolbar"

#Region "Toolbar - Create"

#End Region

#End Region

#Region "Properties"

#Region "Mailing Controls"



#End Region

#Region "Saving and Renaming"

    ''' <summary>
    ''' Returns the active tracked document's MailingDocument flag, or False when untracked or on
    ''' error.
    ''' </summary>
    Public Function ShowMailingsControls() As Boolean
        ShowMailingsControls = False

        Dim oTalveRex As TalveRexument = Nothing

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) = LEAPFunctionResult.Failure Then Exit Try

            ShowMailingsControls = oTalveRex.MailingDocument
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Function

    ''' <summary>
    ''' Like the other one-line commands below, this hands a WordAutomationAction to
    ''' WordActions.WordEvent, which does the actual work and its checks.
    ''' </summary>
    Public Sub SaveDocumentWithoutClosing()
        WordActions.WordEvent(WordActions.WordAutomationAction.SaveDocumentVersion)
    End Sub

    Public Function RenameSaveAndClose() As Boolean
        WordActions.WordEvent(WordActions.WordAutomationAction.RenameSaveAndClose)
    End Function

    Public Sub SavePDFToMatter()
        WordActions.WordEvent(WordActions.WordAutomationAction.SavePDFToMatter)
    End Sub

    Public Sub RenameSavePDFToMatter()
        WordActions.WordEvent(WordActions.WordAutomationAction.RenameSavePDFToMatter)
    End Sub


#End Region

#End Region

#Region "Signatures"


#End Region

#Region "Teams"

#End Region

#End Region

#Region "Request Event Notification"

    ''' <summary>
    ''' Each of these subs maps one ribbon command to one WordAutomationAction;
    ''' WordActions.WordEvent does the work, so this module does not check the document or the
    ''' running action for them.
    ''' </summary>
    Public Sub LEAPEditPaste()
        WordActions.WordEvent(WordActions.WordAutomationAction.EditPaste)
    End Sub

    Public Sub ToggleFields()
        WordActions.WordEvent(WordActions.WordAutomationAction.ToggleFields)
    End Sub

    Public Sub ToggleShading()
        WordActions.WordEvent(WordActions.WordAutomationAction.ToggleShading)
    End Sub

    Public Sub CheckFields()
        WordActions.WordEvent(WordActions.WordAutomationAction.CheckFields)
    End Sub

    Public Sub ToggleSignatures()
        WordActions.WordEvent(WordActions.WordAutomationAction.ToggleSignatures)
    End Sub

    Public Sub FileSaveAs()
        WordActions.WordEvent(WordActions.WordAutomationAction.FileSaveAs)
    End Sub

    Public Sub FormatFields()
        WordActions.WordEvent(WordActions.WordAutomationAction.FormatField)
    End Sub

    Public Sub PasteWithFieldsSendUpdateRequest()
        WordActions.WordEvent(WordActions.WordAutomationAction.PasteWithFieldsSendUpdateMessage)
    End Sub

    ''' <summary>
    ''' The flag picks between the update message that includes bookmark fields and the plain update
    ''' message.
    ''' </summary>
    Public Sub UpdateDocumentFields(updateBookmarks As Boolean)
        WordActions.WordEvent(If(updateBookmarks, WordActions.WordAutomationAction.SendUpdateMessageWithBookmarkFields, WordActions.WordAutomationAction.SendUpdateMessage))
    End Sub

    Public Sub DeleteDocument()
        WordActions.WordEvent(WordActions.WordAutomationAction.DeleteDocument)
    End Sub

    Public Sub RunFillins()
        WordActions.WordEvent(WordActions.WordAutomationAction.RunFillins)
    End Sub

    Public Sub EnclosuresText()
        WordActions.WordEvent(WordActions.WordAutomationAction.EnclosuresText)
    End Sub

    Public Sub ConvertFieldsToText()
        WordActions.WordEvent(WordActions.WordAutomationAction.ConvertFieldsToText)
    End Sub

    Public Sub CancelDocument()
        WordActions.WordEvent(WordActions.WordAutomationAction.CancelDocument)
    End Sub

    Public Sub EmailAsAttachment()
        WordActions.WordEvent(WordActions.WordAutomationAction.EmailAsAttachment)
    End Sub

    Public Sub EmailAsContent()
        WordActions.WordEvent(WordActions.WordAutomationAction.EmailAsContent)
    End Sub

    Public Sub EmailAsBody()
        WordActions.WordEvent(WordActions.WordAutomationAction.EmailAsBody)
    End Sub

    Public Sub EmailAsPDF()
        WordActions.WordEvent(WordActions.WordAutomationAction.EmailAsPDF)
    End Sub

    Public Sub EmailAsLink()
        WordActions.WordEvent(WordActions.WordAutomationAction.EmailAsLink)
    End Sub

    Public Sub SaveACopy()
        WordActions.WordEvent(WordActions.WordAutomationAction.SaveACopy)
    End Sub

    Public Sub SaveNewDocumentToMatter()
        WordActions.WordEvent(WordActions.WordAutomationAction.SaveNewDocument)
    End Sub

    Public Sub SaveDocumentAndClose()
        WordActions.WordEvent(WordActions.WordAutomationAction.SaveDocumentAndClose)
    End Sub

    Public Sub MergeNextRecord()
        WordActions.WordEvent(WordActions.WordAutomationAction.Mailing_NextRecord)
    End Sub

    Public Sub MergePreviousRecord()
        WordActions.WordEvent(WordActions.WordAutomationAction.Mailing_PreviousRecord)
    End Sub

    Public Sub MergeLastRecord()
        WordActions.WordEvent(WordActions.WordAutomationAction.Mailing_LastRecord)
    End Sub

    Public Sub MergeFirstRecord()
        WordActions.WordEvent(WordActions.WordAutomationAction.Mailing_FirstRecord)
    End Sub

    Public Sub SaveNewTimeEntry()
        WordActions.WordEvent(WordActions.WordAutomationAction.SaveNewTimeEntry)
    End Sub

    Public Sub SendToTeams()
        WordActions.WordEvent(WordActions.WordAutomationAction.TeamsSendDocument)
    End Sub

    ''' <summary>
    ''' Flips IsBillable on the active tracked document and returns the new value. An untracked
    ''' document also returns False, so callers cannot tell "now unbillable" from "nothing changed".
    ''' </summary>
    Public Function ToggleIsBillable() As Boolean
        ToggleIsBillable = False
        Dim oTalveRex As TalveRexument = Nothing

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) = LEAPFunctionResult.Failure Then Exit Try

            oTalveRex.IsBillable = Not oTalveRex.IsBillable
            ToggleIsBillable = oTalveRex.IsBillable
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Function

    ''' <summary>
    ''' Reports whether the given document, not necessarily the active one, has a LEAP_GUID element.
    ''' Nothing gives False, and the inner Catch logs any lookup exception and leaves the result
    ''' False.
    ''' </summary>
    Public Function IsDocumentATalveRexument(oDocument As Object) As Boolean
        IsDocumentATalveRexument = False

        Try
            Try

                If IsNothing(oDocument) Then
                    If My.Debug.Debug.InDebugMode = True Then _logger.Debug("oDocument: Document object is nothing")
                    Exit Try
                End If

                IsDocumentATalveRexument = LEAPWordCustomPartTools.DoesElementExist(oDocument, "LEAP_GUID")

            Catch ex As Exception
                _logger.Error(ex)
            End Try

        Catch ex As Exception
            _logger.Error(ex)

            If ex.Message = "This command is not available because no document is open." Then
                'Fail silently
                Exit Try
            End If

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        _logger.Debug(String.Format("IsDocumentALEAPSomething: {0}", IsDocumentATalveRexument))

    End Function

    ''' <summary>
    ''' Exposes the content development setting unchanged.
    ''' </summary>
    Public Function IsContentDevelopmentEnabled() As Boolean
        Return My.AutomationSettings.ContentDevelopmentEnabled
    End Function

    ''' <summary>
    ''' Asks the active tracked document to bring its matter to the front; untracked documents do
    ''' nothing.
    ''' </summary>
    Public Sub BringMatterToFront()

        Dim oTalveRex As TalveRexument = Nothing

        Try
            If ReturnActiveDocumentAsTalveRexument(oTalveRex, False) = LEAPFunctionResult.Failure Then Exit Sub

            oTalveRex.BringMatterToFront()
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Builds the localized stop message used when the Word reference cannot be recovered. Strings
    ''' come from WordResourceManager in the user's culture, falling back to the default resource
    ''' set.
    ''' </summary>
    Private Sub ShowCloseWordDialog()
        Dim cultureInfo As Globalization.CultureInfo = LanguageUtils.GetCurrentCultureInfo(HostApplicationTypes.MicrosoftWord)
        Dim _userResourceSet As ResourceSet = LanguageUtils.GetResourceSet(WordResourceManager, cultureInfo)
        Dim _defaultResourceSet As ResourceSet = LanguageUtils.GetDefaultResourceSet(WordResourceManager)
        Dim message = LanguageUtils.GetResourceString("messageBox_CloseWord_Text", _userResourceSet, _defaultResourceSet)
        Dim caption = PublicInformation.ApplicationName
        MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Stop)
    End Sub

    ''' <summary>
    ''' Must be assigned before the WordApplication getter can reach its recovery failure, since
    ''' ShowCloseWordDialog reads its strings from it.
    ''' </summary>
    Public Property WordResourceManager As ResourceManager


End Module
End Namespace
