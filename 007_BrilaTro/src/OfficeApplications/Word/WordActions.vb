' Turns ribbon and menu commands into operations on the active Word document. WordEvent wraps the
' active document as a TalveRexument, refuses Read Mode, and sends each WordAutomationAction to a
' private handler, the email module, the save functions or a method on the document itself. One
' module-wide value, ActionInProgress, records the running action and shows its Description in the
' status bar, and WordEvent ignores new commands until that value is back at None. Handlers
' usually test an exit condition, set ActionInProgress, and then work on fields, content controls,
' custom XML parts or mail merge settings before Word is set ready or the caller resets the state.
' Most methods log and show unexpected exceptions in their own Catch; those run by WordEvent
' without one rely on WordEvent's Catch.
Imports System.ComponentModel
Imports System.IO
Imports ElriZa.Content
Imports ElriZa.Content.Interop
Imports ElriZa.Content.LeapEnumerations
Imports ElriZa.Content.Models
Imports BrilaTro.[Public]
Imports ElriZa.Search
Imports ElriZa.Services
Imports ElriZa.Services.Communication
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Contracts.PipeCommunication
Imports ElriZa.Services.DI
Imports ElriZa.Services.Interfaces
Imports ElriZa.Services.Logging
Imports BrilaTro.WordContentControls
Imports Newtonsoft.Json.Linq
Imports ElriZa.Services.Utils
Imports ElriZa.Utilities

Namespace OfficeApplications.Word
    Public Module WordActions

#Region "Variables / Constants"

        ''' <summary>
        ''' Upper bound on how many selected content controls ConvertFieldsToText deletes in one
        ''' pass; with 2001 or more selected it shows My.Resources.MessageContentControlLimit
        ''' formatted with this number, deletes none, and still goes on to convert fields.
        ''' </summary>
        Private Const CONTENT_CONTROL_LIMIT As Integer = 2000

        ''' <summary>
        ''' Module-level logger shared by every method here; each Catch writes the exception to it
        ''' before showing the error dialog.
        ''' </summary>
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordActions")
        ''' <summary>
        ''' Resolved once, when the module's fields are first initialised, and reused by
        ''' ToggleShading and ConvertFieldsToText to add or remove field shading across a whole
        ''' document.
        ''' </summary>
        Private _fieldHighlightService As IFieldHighlightService = ServiceLocator.Resolve(Of IFieldHighlightService)()

#End Region

        ''' <summary>
        ''' Lists every operation that can be reported as running; a member's Description becomes
        ''' the status bar text when ActionInProgress is set with status updates on. Members after
        ''' CancelDocument take implicit values counting up from 3, so ConvertFieldsToText is 4 and
        ''' CustomiseRenmeNia is 5, and inserting a member in the middle renumbers every member
        ''' after it. Many members have no Case in WordEvent and are only set by other methods as a
        ''' status marker.
        ''' </summary>
        Public Enum WordAutomationAction

            <Description("Ready")>
            None = 0
            ''' <summary>
            ''' Alias of None with the same value 0, so a comparison against None also matches
            ''' doNothing.
            ''' </summary>
            doNothing = None

            <Description("Applying a new container ...")>
            ApplyContainer = 1

            <Description("Changing matter data ...")>
            ChangeMatterData = 2

            <Description("Closing the document ...")>
            CancelDocument = 3

            <Description("Converting fields to text ...")>
            ConvertFieldsToText

            <Description("Customising RenmeNia ...")>
            CustomiseRenmeNia

            <Description("Deleting the document ...")>
            DeleteDocument

            <Description("Editing ...")>
            EditPaste

            ''' <summary>
            ''' This and the other email members carry no Description; WordEvent maps each one to a
            ''' WordEmailTypes value for WordEmailDocument.EmailDocument.
            ''' </summary>
            EmailAsAttachment

            EmailAsContent

            EmailAsBody

            EmailAsPDF

            EmailAsLink

            <Description("Toggle the enclosures text ...")>
            EnclosuresText

            <Description("Sending Fax ...")>
            FaxSend

            <Description("Saving the document ...")>
            FileSaveAs

            <Description("Formatting the field ...")>
            FormatField

            <Description("Inserting field ...")>
            InsertField

            <Description("Inserting ...")>
            InsertSomething

            <Description("Select attachments ...")>
            LEAPFaxAttachments

            <Description("Printing ...")>
            MultiplePrint

            <Description("Opening document ...")>
            Open

            <Description("Renaming document ...")>
            RenameDocument

            <Description("Replacing references ...")>
            ReplaceReferences

            <Description("Running fillins ...")>
            RunFillins

            <Description("Saving document ...")>
            SaveDocument

            ''' <summary>
            ''' Has no Description; WordEvent routes it with the other save members to
            ''' PerformSaveDocumentActions, which calls SaveDocumentAndClose on the document.
            ''' </summary>
            SaveDocumentAndClose

            <Description("Saving a copy of the document ...")>
            SaveACopy

            <Description("Saving new document to matter ...")>
            SaveNewDocument

            <Description("Saving document version ...")>
            SaveDocumentVersion

            <Description("Saving PDF to Matter ...")>
            SavePDFToMatter

            <Description("Renaming and saving PDF to Matter ...")>
            RenameSavePDFToMatter

            <Description("Select fax number ...")>
            SearchFaxNumbers

            <Description("Sending request ...")>
            SendUpdateMessage

            <Description("Sending request including bookmark fields...")>
            SendUpdateMessageWithBookmarkFields

            <Description("Toggle fields ...")>
            ToggleFields

            <Description("Toggle shading ...")>
            ToggleShading

            <Description("Toggle signatures ...")>
            ToggleSignatures

            <Description("Checking fields ...")>
            CheckFields

            <Description("Updating document ...")>
            UpdateDocument

            <Description("Requesting more information ...")>
            RequestingMoreInformation

            <Description("Requesting first record ...")>
            Mailing_FirstRecord

            <Description("Requesting next record ...")>
            Mailing_NextRecord

            <Description("Requesting previous record ...")>
            Mailing_PreviousRecord

            <Description("Requesting last record ...")>
            Mailing_LastRecord

            <Description("Saving new Time Entry ...")>
            SaveNewTimeEntry

            <Description("Getting Field List ...")>
            FieldList

            <Description("Upgrading Document ...")>
            DocumentUpgrade

            <Description("Importing Document ...")>
            DocumentImport

            ''' <summary>
            ''' Has no Description. WordEvent handles it by marking the document for a field check,
            ''' invalidating its fields and sending a standard update request.
            ''' </summary>
            PasteWithFieldsSendUpdateMessage

            <Description("Fixing legacy fields bindings ...")>
            FixLegacyFieldsBindings

            ''' <summary>
            ''' CheckFields sets this as the status while its dialog runs, then switches to
            ''' CheckFields for the legacy integrity check.
            ''' </summary>
            <Description("Fixing fields bindings ...")>
            FixContentControlBindings

            ShowTableFieldProperties

            ShowFieldProperties

            <Description("Printing ...")>
            MultiplePrintForContentControl

            <Description("Sharing document ...")>
            ShareDocument

            RenameSaveAndClose

            <Description("Overwriting document body ...")>
            OverwritingBody

            <Description("Sending document to Microsoft Teams ...")>
            TeamsSendDocument

            <Description("Renaming document ...")>
            SaveAsDocument

            <Description("Saving document ...")>
            SaveAdHocDocument
        End Enum

        ''' <summary>
        ''' Single shared state for the whole module, so only one action runs at a time across all
        ''' open documents. WordEvent reads it as a guard and resets it by writing this field
        ''' directly, which skips the logging and the status bar update.
        ''' </summary>
        Private m_oActionInProgress As WordAutomationAction

        ''' <summary>
        ''' Parameterised property. Reading ActionInProgress() returns the stored action, and
        ''' writing ActionInProgress(False) = x stores and logs the action without touching the
        ''' status bar. With the default True the status bar shows the member's Description; for
        ''' example, setting ToggleShading shows "Toggle shading ...".
        ''' </summary>
        Property ActionInProgress(Optional bUpdateStatusText As Boolean = True) As WordAutomationAction
            Get
                Return m_oActionInProgress
            End Get

            Set(Value As WordAutomationAction)
                m_oActionInProgress = Value
                _logger.Debug("ActionInProgress: " & m_oActionInProgress.ToString)
                If bUpdateStatusText Then Word.StatusBarText = Tools.Toolbox.ReturnEnumDescription(m_oActionInProgress)
            End Set
        End Property

        ''' <summary>
        ''' Entry point for a user command on the active document. It exits at once if another
        ''' action is still recorded, if the active document cannot be wrapped as a TalveRexument,
        ''' or if the window is in Read Mode, and otherwise runs the matching handler. After a
        ''' normal run ActionInProgress returns to None unless a handler asked to keep it.
        ''' Exceptions from handlers that have no Catch of their own are logged and shown here.
        ''' </summary>
        Sub WordEvent(oAction As WordAutomationAction)

            Dim LeapActiveDoc As TalveRexument = Nothing
            ' Passed ByRef to HandleSendUpdateMessage, which sets it when an update request has
            ' been sent, so the state left by SendUpdateDocumentRequest outlives this method.
            Dim DoNotReset As Boolean = False

            Try

                ' Re-entrancy guard: a second command arriving while, for example,
                ' SendUpdateMessage is still recorded is dropped without a message.
                If ActionInProgress() <> WordAutomationAction.None Then Exit Sub

                ' Any result other than Success ends the command; this method shows no message of
                ' its own for that case.
                If Word.ReturnActiveDocumentAsTalveRexument(LeapActiveDoc, True) <> LEAPFunctionResult.Success Then Exit Sub

                ' Read Mode blocks changes to the document, so every command is refused here with
                ' a warning instead of failing later inside a handler.
                If CBool(LeapActiveDoc.WordDocument.Application.ActiveWindow.View.ReadingLayout) Then

                    Call MessageBox.Show($"{PublicInformation.ApplicationName} is unable to make changes on documents in the Read Mode view. " & Environment.NewLine & "Please change the document's view, then try again.", "Invalid Document View", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub

                End If

                ' Action members that have no Case here, such as ApplyContainer or InsertField, do
                ' no work and fall through to the reset below.
                Select Case oAction

                    Case WordAutomationAction.CancelDocument
                        LeapActiveDoc.AutomationDocumentClose()

                    Case WordAutomationAction.ConvertFieldsToText
                        ConvertFieldsToText(LeapActiveDoc)

                    Case WordAutomationAction.DeleteDocument
                        DeleteDocument(LeapActiveDoc)

                    Case WordAutomationAction.EditPaste
                        LEAPEditPaste(LeapActiveDoc)

                    Case WordAutomationAction.EnclosuresText
                        EnclosuresText(LeapActiveDoc)

                    Case WordAutomationAction.EmailAsAttachment
                        WordEmailDocument.EmailDocument(LeapActiveDoc, WordEmailTypes.Attachment)

                    Case WordAutomationAction.EmailAsContent
                        WordEmailDocument.EmailDocument(LeapActiveDoc, WordEmailTypes.Content)

                    Case WordAutomationAction.EmailAsBody
                        WordEmailDocument.EmailDocument(LeapActiveDoc, WordEmailTypes.Body)

                    Case WordAutomationAction.EmailAsPDF
                        WordEmailDocument.EmailDocument(LeapActiveDoc, WordEmailTypes.PDF)

                    Case WordAutomationAction.EmailAsLink
                        WordEmailDocument.EmailDocument(LeapActiveDoc, WordEmailTypes.Link)

                    ' All save variants share one handler, so the prompt about open comments and
                    ' the status form cleanup are written once for all of them.
                    Case WordAutomationAction.FileSaveAs,
                         WordAutomationAction.SaveDocumentAndClose,
                         WordAutomationAction.SaveACopy,
                         WordAutomationAction.SaveNewDocument,
                         WordAutomationAction.SaveDocumentVersion,
                         WordAutomationAction.SaveNewTimeEntry,
                         WordAutomationAction.RenameSaveAndClose

                        PerformSaveDocumentActions(oAction, LeapActiveDoc)

                    Case WordAutomationAction.FormatField
                        FormatFields()

                    Case WordAutomationAction.RunFillins
                        RunFillins(LeapActiveDoc)

                    Case WordAutomationAction.SavePDFToMatter
                        LeapActiveDoc.SavePDFToMatter()

                    Case WordAutomationAction.RenameSavePDFToMatter
                        LeapActiveDoc.RenameSavePDFToMatter()

                    Case WordAutomationAction.PasteWithFieldsSendUpdateMessage
                        ' Paste with fields from other applications
                        If Not LeapActiveDoc.UseRenraRiaServices AndAlso Not My.AutomationSettings.ApplicationRunning(True, "Paste with Fields") Then Exit Sub

                        ' Only reached when the document uses the RenraRia services or the
                        ' external application is running. The flags mark the pasted content for a
                        ' field check without fixing fields, and the document's fields are
                        ' invalidated before the standard update request is sent.
                        LeapActiveDoc.PasteWithFieldsRequiresFieldCheck = True
                        LeapActiveDoc.FixFields = False
                        LeapActiveDoc.InvalidateDocumentFields()

                        SendStandardMergefieldUpdateMessage(LeapActiveDoc)

                    ' Both update members go through HandleSendUpdateMessage; the second one also
                    ' refreshes bookmark fields afterwards.
                    Case WordAutomationAction.SendUpdateMessage : HandleSendUpdateMessage(LeapActiveDoc, False, DoNotReset)
                    Case WordAutomationAction.SendUpdateMessageWithBookmarkFields : HandleSendUpdateMessage(LeapActiveDoc, True, DoNotReset)
                    Case WordAutomationAction.ToggleFields : ToggleFields(LeapActiveDoc)
                    Case WordAutomationAction.ToggleShading : ToggleShading(LeapActiveDoc)
                    Case WordAutomationAction.ToggleSignatures : ToggleSignatures(LeapActiveDoc)
                    Case WordAutomationAction.CheckFields : CheckFields(LeapActiveDoc)

                    ' The mail merge navigation members differ only in the UpdateRecordType passed
                    ' to SendUpdateDocumentRequest; Mailing_FirstRecord sends First,
                    ' Mailing_LastRecord sends Last, and so on.
                    Case WordAutomationAction.Mailing_NextRecord : SendUpdateDocumentRequest(LeapActiveDoc, UpdateRecordType.Next)
                    Case WordAutomationAction.Mailing_FirstRecord : SendUpdateDocumentRequest(LeapActiveDoc, UpdateRecordType.First)
                    Case WordAutomationAction.Mailing_PreviousRecord : SendUpdateDocumentRequest(LeapActiveDoc, UpdateRecordType.Previous)
                    Case WordAutomationAction.Mailing_LastRecord : SendUpdateDocumentRequest(LeapActiveDoc, UpdateRecordType.Last)
                    Case WordAutomationAction.TeamsSendDocument : SendDocumentToTeams(LeapActiveDoc)
                End Select

                ' Skipped when DoNotReset was set, so a sent update request keeps its recorded
                ' state and later commands stop at the guard above.
                If Not DoNotReset Then m_oActionInProgress = WordAutomationAction.None

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                LeapActiveDoc = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Chooses between a full update request and a local refresh. A document not on the
        ''' RenraRia services that has merge or auto fields, or any document with AttachVBATemplate
        ''' set, gets a standard update request and asks WordEvent to keep ActionInProgress set.
        ''' Every other document has its content controls merged in place, Word is set ready with
        ''' that result, and an update event is raised when the document has an events service. When
        ''' bookmark fields are requested, they are refreshed afterwards on either path.
        ''' </summary>
        Private Sub HandleSendUpdateMessage(oTalveRex As TalveRexument, updateBookmarks As Boolean, ByRef doNotResetActionInProgress As Boolean)

            ' For example, UseRenraRiaServices False with 3 merge fields takes the request path,
            ' while UseRenraRiaServices True with 3 merge fields and no VBA template takes the
            ' local path.
            If (Not oTalveRex.UseRenraRiaServices AndAlso oTalveRex.MergeFieldsAndAutoFieldsCount > 0) OrElse oTalveRex.AttachVBATemplate Then
                SendStandardMergefieldUpdateMessage(oTalveRex) : doNotResetActionInProgress = True

            Else
                ' No mergefields or uses the RenraRia Services, just switch to ready mode after checking content controls
                SetWordToReady(MergeDocumentContentControls(oTalveRex, Nothing))
                If oTalveRex.LeapEventsService IsNot Nothing Then
                    Call oTalveRex.LeapEventsService.SendUpdateDocumentEvent(oTalveRex.WordDocument)
                End If

            End If

            ' Manual request to update bookmark fields
            If (updateBookmarks) Then
                UpdateBookmarkFields(oTalveRex)
            End If
        End Sub

        ''' <summary>Gives the document's bookmark fields the matter values they map to.</summary>
        Private Sub UpdateBookmarkFields(oTalveRex As TalveRexument)
            Dim bookmarkFields = ServiceLocator.Resolve(Of ElriZa.Services.BookmarkField.IBookmarkFieldXMLService)().GetExistingBookmarkFieldsFromXML(oTalveRex.WordDocument)
            ' The matter value service is skipped when no bookmark fields could be read from the
            ' XML or the list is empty.
            If bookmarkFields IsNot Nothing AndAlso bookmarkFields.Count > 0 Then
                ServiceLocator.Resolve(Of ElriZa.Services.BookmarkField.IAlbeRelBookmarkService)().UpdateBookmarkFieldsValues(oTalveRex.GetTalveRexumentInfo(), bookmarkFields)
            End If
        End Sub

        ''' <summary>
        ''' Opens the field format dialog for the fields in the selection and applies the chosen
        ''' format. Content controls and legacy merge fields are collected together. The dialog is
        ''' told whether the first content control is a checkbox and how many fields of each kind
        ''' there are, and the result is written to both kinds with their own format strings.
        ''' </summary>
        Private Sub FormatFields()

            ' Format the current field or all fields of identical type in the document

            '*** Current Field or Selection
            '*** Current Field:  A MergeField, AutoField, or Field
            '*** Current Selection:  One or more MergeFields, AutoFields, or Fields
            '*** Current Selection:  Could be more than one type of field
            '*** Only acts on one document at a time

            '*** Get the current document
            Dim oTalveRex As TalveRexument = GetTalveRexument()
            ' GetTalveRexument has already warned the user if the window is in Read Mode, so a
            ' Nothing result simply ends the command.
            If oTalveRex Is Nothing Then Exit Sub

            Dim formatFacade As FieldFormatFacade = New FieldFormatFacade()
            Dim selectedFields = formatFacade.GetSelectedFields(oTalveRex)

            ' The document info passed to the format service comes from the collection entry
            ' matched by the LEAP_GUID in the active document's custom XML part, not from
            ' oTalveRex. A GUID with no collection entry throws, and the exception reaches
            ' WordEvent's Catch.
            Dim customPart As Microsoft.Office.Core.CustomXMLPart = BrilaTro.WordCustomPart.
                                                                    LEAPWordCustomPartTools.
                                                                    GetCustomPartByNameSpaceUri(Word.ActiveDocument, "http://LEAPWordCustomPart.com")

            Dim documentGUID As String = BrilaTro.WordCustomPart.
            LEAPWordCustomPartTools.
            ReadElementValue(customPart, "LEAP_GUID")

            Dim doc As TalveRexument = GetDocumentFromCollection(documentGUID)

            If IsNothing(doc) Then
                Throw New BrilaTroException("sDocumentGUID is NULL")
            End If


            If selectedFields IsNot Nothing Then
                Dim isMultipleChoice As Boolean = False
                'contentcontrol of the selected fields
                Dim selectedContentControl As Microsoft.Office.Interop.Word.ContentControl
                ' When ContentControls is Nothing, ?.Count yields Nothing, the comparison is not
                ' True, and isMultipleChoice stays False. Only the first control's type is
                ' checked, so a selection that starts with a checkbox marks the whole set as
                ' boolean.
                If selectedFields.ContentControls?.Count > 0 Then
                    selectedContentControl = selectedFields.ContentControls.FirstOrDefault()
                    If selectedContentControl IsNot Nothing Then
                        isMultipleChoice = selectedContentControl.Type = Microsoft.Office.Interop.Word.WdContentControlType.wdContentControlCheckBox
                    End If

                End If

                Dim fieldFormatService = ServiceLocator.Resolve(Of IFieldFormatService)()
                Dim uiApplicationFacadeService = New ElriZa.Robin.Facade.UIApplicationFacadeService()
                ' The current format string shown in the dialog is built from both kinds of
                ' selected field and from the matched document's info.
                Dim formattings As String = fieldFormatService.GetFormatString(selectedFields.ContentControls, selectedFields.Mergefields, doc.GetTalveRexumentInfo())

                ' If(x?.Count, 0) turns a missing list into a count of 0, so a selection with 2
                ' merge fields and no content controls passes 0 and 2.
                Dim formatFieldsOutput As ElriZa.Robin.FormatFields.FormatFieldsOutput = uiApplicationFacadeService.FormatFieldsDialog(
                    New ElriZa.Robin.FormatFields.FormatFieldsInput() With
                    {
                        .IsFieldTypeBoolean = isMultipleChoice,
                        .ContentControlsCount = If(selectedFields.ContentControls?.Count, 0),
                        .MergeFieldsCount = If(selectedFields.Mergefields?.Count, 0),
                        .WindowIcon = My.AutomationSettings.ApplicationIcon,
                        .WindowTitle = My.AutomationSettings.ApplicationName,
                        .FormatString = formattings
                    })

                ' A Nothing result means the dialog returned no choice, and no field changes.
                ' Otherwise content controls get formatString and legacy merge fields get
                ' mergeFieldFormatString, both from the same selected format.
                If formatFieldsOutput IsNot Nothing Then
                    fieldFormatService.FormatContentControls(selectedFields.ContentControls, formatFieldsOutput.SelectedFormat.formatString)

                    'LEGACY
                    fieldFormatService.FormatLegacyFields(selectedFields.Mergefields,
                                                formatFieldsOutput.SelectedFormat.mergeFieldFormatString)

                End If
            End If

        End Sub

        ''' <summary>
        ''' Runs one of the save actions after asking about open comments; a True result from that
        ''' prompt stops the save. The prompt fills statusReset ByRef, and when it is set the status
        ''' form is hidden in the Finally even if the save throws. The exception itself still
        ''' reaches WordEvent's Catch.
        ''' </summary>
        Private Sub PerformSaveDocumentActions(oAction As WordAutomationAction,
                                               oTalveRex As TalveRexument)

            Dim statusReset As Boolean = False
            If Not PromptUserToCloseCommentBeforeSavingDocument(oTalveRex, "Save Document", statusReset) Then
                Try
                    Select Case oAction
                        Case WordAutomationAction.FileSaveAs
                            FileSaveAs(oTalveRex)

                        Case WordAutomationAction.SaveDocumentAndClose
                            oTalveRex.SaveDocumentAndClose()

                        Case WordAutomationAction.RenameSaveAndClose
                            ' The document is saved and closed only when the rename dialog returns
                            ' Success, so cancelling the rename leaves it open and unsaved.
                            If WordInterfaceToUI.LaunchRenameDocument(oTalveRex) = LEAPFunctionResult.Success Then
                                oTalveRex.SaveDocumentAndClose()
                            End If

                        Case WordAutomationAction.SaveACopy
                            ' Both actions create a document on the matter. SaveACopy passes False
                            ' and SaveNewDocument passes True.
                            WordSaveFunctions.CreateNewDocumentOnMatter(oTalveRex, False)

                        Case WordAutomationAction.SaveNewDocument
                            WordSaveFunctions.CreateNewDocumentOnMatter(oTalveRex, True)

                        Case WordAutomationAction.SaveDocumentVersion
                            oTalveRex.SaveDocumentVersion()

                        Case WordAutomationAction.SaveNewTimeEntry
                            oTalveRex.SaveNewTimeEntry()
                    End Select

                Finally
                    If statusReset Then
                        Tools.StatusForm.StatusFormHide()
                    End If

                End Try
            End If
        End Sub


        ''' <summary>
        ''' Helper for callers outside WordEvent. It returns Nothing when the active document cannot
        ''' be wrapped, and also, after a warning, when the window is in Read Mode, so callers need
        ''' only one Nothing check.
        ''' </summary>
        Public Function GetTalveRexument() As TalveRexument

            Dim talveRexument As TalveRexument = Nothing

            If ReturnActiveDocumentAsTalveRexument(talveRexument, True) <> LEAPFunctionResult.Success Then
                Return Nothing
            End If

            ' Do we have view types?
            If talveRexument.WordDocument.Application.ActiveWindow.View.ReadingLayout Then
                System.Windows.Forms.MessageBox.Show($"{PublicInformation.ApplicationName} is unable to make changes on documents in the Read Mode view. " & Environment.NewLine & "Please change the document's view, then try again.", "Invalid Document View", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Nothing
            End If

            Return talveRexument


        End Function

        ''' <summary>
        ''' Standard is the record type for an ordinary refresh, as opposed to the First, Next,
        ''' Previous and Last types sent by the mail merge navigation members.
        ''' </summary>
        Private Sub SendStandardMergefieldUpdateMessage(oTalveRex As TalveRexument)
            SendUpdateDocumentRequest(oTalveRex, UpdateRecordType.Standard)
        End Sub

        ''' <summary>
        ''' Pastes the clipboard at the selection. For documents not on the RenraRia services, while
        ''' the external application runs, it then checks the pasted fields. Fields that pass the
        ''' basic integrity check are written to the new fields XML with FixFields set.
        ''' ActionInProgress is left at EditPaste for WordEvent to reset.
        ''' </summary>
        Private Sub LEAPEditPaste(ByRef oTalveRex As TalveRexument)

            Dim lPreMergeFieldCount As Integer
            Dim oSelection As Object
            Dim sFieldsCollection As New List(Of String)

            Try

                ' A True result from ExitConditionTWO means the command stops before anything is
                ' pasted.
                If ExitConditionTWO(oTalveRex) Then Exit Sub

                ActionInProgress(True) = WordAutomationAction.EditPaste
                oSelection = Word.WordApplication.Selection.Range
                oSelection.Paste()

                ' Pasted shapes also count toward the check below, so content with 2 shapes and no
                ' inline fields still runs it.
                If ShapeRangeExists(oSelection) Then lPreMergeFieldCount = oSelection.ShapeRange.Count

                '*** Does the document have any MergeFields or AutoFields
                If (oSelection.Fields.Count >= 1 Or lPreMergeFieldCount >= 1) And oTalveRex.UseRenraRiaServices = False And My.AutomationSettings.ApplicationRunning(False, "") Then

                    ' BrilaTro replace fields with content controls affects the mailmerge fields
                    Call SetFieldDisplay(oTalveRex)

                    '*** List Of Fields
                    oTalveRex.InvalidateDocumentFields()
                    ' VB's Or and And do not short-circuit, so the condition above calls
                    ' ApplicationRunning(False, "") even when nothing with fields was pasted. The
                    ' document's fields are invalidated before FieldIntegrityCheckBASIC fills
                    ' sFieldsCollection.
                    Call FieldIntegrityCheckBASIC(oTalveRex, sFieldsCollection)

                    '*** Missing fields are shown as asterisks and they are not added to collection.
                    '*** Therefore it seems that the number of fields in the pasted content equals the ones in Word.
                    If sFieldsCollection.Count > 0 Then
                        ' With 3 fields collected, FixFields becomes True and all 3 names go to
                        ' WriteCheckNewFieldsXML. With none collected, the document's FixFields
                        ' flag is left as it was.
                        oTalveRex.FixFields = True
                        Call WriteCheckNewFieldsXML(sFieldsCollection, oTalveRex, False)
                    End If
                End If

                ' Moves the start of the selection to the end of the pasted range, so the cursor
                ' sits after the new content.
                Word.WordApplication.Selection.Start = oSelection.[End]

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            Finally
                oSelection = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Switches merge field display and toggles forms design mode. A document that has merge or
        ''' auto fields but is no longer merged gets message 38 instead. ProtectDocument runs in the
        ''' Finally, so it is called on every exit, including the early exits before anything was
        ''' unprotected.
        ''' </summary>
        Private Sub ToggleFields(ByRef oTalveRex As TalveRexument)


            Try

                If ExitConditionONE(oTalveRex) Then Exit Sub

                If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 AndAlso oTalveRex.DocumentNoLongerMerged Then
                    CallMessages(38)
                    Exit Sub
                End If

                ActionInProgress(True) = WordAutomationAction.ToggleFields

                ' Field code display is turned off for the window first, and only form letter
                ' merge documents then flip ViewMailMergeFieldCodes. A document with 0 merge or
                ' auto fields skips both steps and only toggles forms design.
                If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 Then

                    '*** Disable Field Codes
                    Word.WordApplication.ActiveWindow.View.ShowFieldCodes = False

                    If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                        oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = Not CBool(oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes)
                    End If
                End If

                '*** Toggle The Design Mode
                If UnprotectDocument(oTalveRex) = LEAPFunctionResult.Success Then
                    ' Forms design is toggled only on an unprotected document, so a failed
                    ' unprotect leaves design mode unchanged while the method still reports ready.
                    oTalveRex.WordDocument.ToggleFormsDesign()
                End If

                SetWordToReady(LEAPFunctionResult.Success)

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            Finally
                Call ProtectDocument(oTalveRex)

            End Try

        End Sub

        ''' <summary>
        ''' Flips the saved ShadeContentControlFields setting and applies it to the active document.
        ''' The setting is read, changed, written back and saved, so it persists for later
        ''' documents, but only this document's fields are highlighted or unhighlighted now. A True
        ''' value after the flip highlights all fields; False removes all highlighting.
        ''' </summary>
        Private Sub ToggleShading(ByRef oTalveRex As TalveRexument)
            Try
                If ExitConditionONE(oTalveRex) Then Exit Sub
                If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 AndAlso oTalveRex.DocumentNoLongerMerged Then
                    CallMessages(38)
                    Exit Sub
                End If

                ActionInProgress(True) = WordAutomationAction.ToggleShading
                Dim automationSettingsService As IAutomationSettingsService = ServiceLocator.Resolve(Of IAutomationSettingsService)()
                Dim wordSettings As AutomationWordSettings = automationSettingsService.GetWordSettings()
                wordSettings.ShadeContentControlFields = Not wordSettings.ShadeContentControlFields
                automationSettingsService.UpdateWordSettings(wordSettings)
                automationSettingsService.SaveAutomationSettings()
                Dim sourceDoc As TalveRexumentInfo = oTalveRex.GetTalveRexumentInfo
                If wordSettings.ShadeContentControlFields Then
                    _fieldHighlightService.HighlightAllFields(sourceDoc)
                Else
                    _fieldHighlightService.UnhighlightAllFields(sourceDoc)
                End If
                SetWordToReady(LEAPFunctionResult.Success)

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Sub

        ''' <summary>
        ''' Shows or hides e-signature fields based on their current visibility, so two calls return
        ''' the document to its starting state.
        ''' </summary>
        Private Sub ToggleSignatures(ByRef oTalveRex As TalveRexument)

            Try

                If ExitConditionONE(oTalveRex) Then Exit Sub

                ActionInProgress(True) = WordAutomationAction.ToggleSignatures

                If oTalveRex.IsESignatureFieldsVisible Then
                    oTalveRex.HideESignatureFields()
                Else
                    oTalveRex.ShowESignatureFields()
                End If

                SetWordToReady(LEAPFunctionResult.Success)

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

        End Sub

        ''' <summary>
        ''' Runs the check fields dialog and then the legacy integrity check. Exit Try is used
        ''' instead of Exit Sub, so the final reset of ActionInProgress to None runs on every path,
        ''' including the gate exits and exceptions. If forms design mode is on, it is turned off
        ''' for the check and turned back on at the end of the normal path.
        ''' </summary>
        Private Sub CheckFields(ByRef oTalveRex As TalveRexument)
            Try
                If ExitConditionONE(oTalveRex) Then Exit Try
                If Not oTalveRex.UseRenraRiaServices AndAlso Not My.AutomationSettings.ApplicationRunning(True, "Check Fields") Then Exit Try

                Dim oWordDoc As Microsoft.Office.Interop.Word.Document = oTalveRex.WordDocument
                Dim showFormsDesign As Boolean = oWordDoc.FormsDesign

                If showFormsDesign Then
                    oWordDoc.ToggleFormsDesign()
                End If

                ' The status bar first shows the bindings fix while the dialog runs, then
                ' CheckFields while the legacy check runs.
                ActionInProgress(True) = WordAutomationAction.FixContentControlBindings
                Dim uiFacade As ElriZa.Robin.Facade.UIApplicationFacadeService = New ElriZa.Robin.Facade.UIApplicationFacadeService
                Dim checkFieldsOutput As ElriZa.Robin.CheckFields.CheckFieldsOutput =
                    uiFacade.PerformCheckFields(
                        New ElriZa.Robin.CheckFields.CheckFieldsInput() With
                        {
                            .CurrentDocument = oTalveRex.GetTalveRexumentInfo(),
                            .Region = My.AutomationSettings.LEAPServerLocation.ToString(),
                            .CurrencyCode = My.AutomationSettings.CurrencyCode,
                            .WindowIcon = System.Drawing.Bitmap.FromHicon(My.AutomationSettings.ApplicationIcon.Handle)
                        })
                ' Only fields the dialog reports as changed are rebound; a Nothing output or an
                ' empty ChangedFields list leaves the content controls untouched.
                If checkFieldsOutput IsNot Nothing AndAlso checkFieldsOutput.ChangedFields.Count > 0 Then
                    'rebind content controls
                    MergeDocumentContentControls(oTalveRex, checkFieldsOutput.ChangedFields)
                End If

                ActionInProgress(True) = WordAutomationAction.CheckFields
                ' Documents on the RenraRia services skip the legacy check. Other documents
                ' invalidate their fields and run the complete integrity check with the True
                ' argument.
                If oTalveRex.UseRenraRiaServices = False Then
                    oTalveRex.InvalidateDocumentFields()
                    Call FieldIntegrityCheck_COMPLETE(oTalveRex, Nothing, True)
                End If

                If showFormsDesign Then
                    oWordDoc.ToggleFormsDesign()
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            ' Written through the property with a status update, so the status bar shows "Ready",
            ' the Description of None.
            ActionInProgress(True) = WordAutomationAction.None
        End Sub


        ''' <summary>
        ''' Sends a refresh request for the document with the given record type. The custom XML part
        ''' is marked with UserRequestedUpdate = True. For form letter merge documents, the field
        ''' code display of the window and of the mail merge is stored on the document before
        ''' UpdateTalveRexumentXMLONE writes the XML. ActionInProgress stays at SendUpdateMessage
        ''' when this returns, and HandleSendUpdateMessage keeps it that way by telling WordEvent
        ''' not to reset.
        ''' </summary>
        Public Sub SendUpdateDocumentRequest(ByRef oTalveRex As TalveRexument, ByRef oUpdateType As UpdateRecordType)

            Try

                If ExitConditionONE(oTalveRex) Then Exit Sub
                ' A document not on the RenraRia services needs the external application; a False
                ' result from ApplicationRunning with "Update" ends the request.
                If Not oTalveRex.UseRenraRiaServices AndAlso Not My.AutomationSettings.ApplicationRunning(True, "Update") Then Exit Sub

                ActionInProgress(True) = WordAutomationAction.SendUpdateMessage
                Dim oCustomPart As Microsoft.Office.Core.CustomXMLPart = oTalveRex.LEAPWordCustomPart
                BrilaTro.WordCustomPart.LEAPWordCustomPartTools.WriteOneElement(oCustomPart, "UserRequestedUpdate", "True")

                ' MainDocumentType is compared as an Integer against wdFormLetters. Other merge
                ' document types keep whatever display flags were stored before.
                If CInt(oTalveRex.WordDocument.MailMerge.MainDocumentType) = wdFormLetters Then
                    oTalveRex.ActiveWindowFieldCodes = Word.WordApplication.ActiveWindow.View.ShowFieldCodes
                    oTalveRex.MailMergeFieldCodes = oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes
                End If

                WordXMLToLEAP.UpdateTalveRexumentXMLONE(oTalveRex, oUpdateType)

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

        End Sub

        ''' <summary>
        ''' Sends the document to the Teams integration service as a request built from its
        ''' DocumentId and matter GUID. A new document, or one that has changed, must be saved
        ''' first, and any answer other than Yes at the save prompt ends the method without sending.
        ''' Once the status form has been shown, the Finally hides it on every path.
        ''' </summary>
        Public Sub SendDocumentToTeams(ByRef oTalveRex As TalveRexument)
            Dim StatusFormShown As Boolean = False
            Try

                ' Save the document if required
                If oTalveRex.Origin = "New" OrElse HasDocumentChanged(oTalveRex) Then

                    ' Only a document whose Origin is "New", or that HasDocumentChanged reports as
                    ' changed, is prompted; an unchanged saved document is sent at once.
                    Dim userResponse = oTalveRex.PromptUserToSaveChanges(MsgBoxStyle.YesNoCancel)
                    If userResponse = MsgBoxResult.Yes Then
                        If PromptUserToCloseCommentBeforeSavingDocument(oTalveRex, "Save Document") OrElse
                            oTalveRex.SaveDocument(False, True, True) = LEAPFunctionResult.Success Then

                            Tools.StatusForm.StatusFormShow("Sending to Teams")
                            StatusFormShown = True
                            ' Fixed five-second pause, with the status form showing, before the
                            ' request is built.
                            Threading.Thread.Sleep(5000)
                        Else
                            Exit Sub
                        End If
                    Else
                        Exit Sub

                    End If

                End If

                Dim teamsRequest As TeamsSendDocumentRequest

                ' The factory picks the communication service for the TeamsIntegration type, and
                ' the request is sent in its string form.
                Dim leapCommunicationService As ILeapCommunicationService = ServiceLocator.Resolve(Of LeapCommunicationServiceFactory)().Resolve(CommunicationServiceType.TeamsIntegration)
                teamsRequest = New TeamsSendDocumentRequest(oTalveRex.DocumentId, oTalveRex.MatterGUID.ToString())
                leapCommunicationService.SendMessage(teamsRequest.ToString())


            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            Finally
                If StatusFormShown Then Tools.StatusForm.StatusFormHide()

            End Try

        End Sub

        ''' <summary>
        ''' Requests the document's field list by saving the field list XML, under the same gates as
        ''' an update request; ActionInProgress is left at FieldList when this returns.
        ''' </summary>
        Public Sub SendFieldListRequest(ByRef oTalveRex As TalveRexument)

            Try

                If ExitConditionONE(oTalveRex) Then Exit Sub
                If Not oTalveRex.UseRenraRiaServices AndAlso Not My.AutomationSettings.ApplicationRunning(True, "Field_List") Then Exit Sub

                ActionInProgress(True) = WordAutomationAction.FieldList
                Call WordXMLToLEAP.SaveFieldListXML(oTalveRex)

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

        End Sub

        ''' <summary>
        ''' Runs fill-in prompts on documents that have merge or auto fields; with a count of 0, the
        ''' Case 0 branch does nothing. The fields are unlocked, the fill-ins run with AskQuestions
        ''' on, and a precedent interview follows for documents with AttachVBATemplate set. The
        ''' fields are then locked again with the shared RefreshFields flag set around that pass.
        ''' </summary>
        Private Sub RunFillins(ByRef oTalveRex As TalveRexument)

            Try


                ' Not ExitConditionONE(...) = True parses as Not (x = True), so the body runs only
                ' when the exit condition is False.
                If Not ExitConditionONE(oTalveRex) = True Then
                    Select Case oTalveRex.MergeFieldsAndAutoFieldsCount

                        Case 0
                        Case Else

                            If oTalveRex.DocumentNoLongerMerged Then
                                CallMessages(38)
                                Exit Sub

                            End If

                            ActionInProgress(True) = WordAutomationAction.RunFillins

                            If oTalveRex.LockType = WordLockTypes.None Then
                                'Run fillins for the whole document
                                Dim iRangeStart As Long = Word.WordApplication.Selection.Start
                                Dim iRangeEnd As Long = Word.WordApplication.Selection.[End]
                            End If

                            'Unlock all fields
                            WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.UnlockFields, True)

                            'Run fillins
                            oTalveRex.AskQuestions = True
                            oTalveRex.RunFillins()
                            ' ShowPrecedentInterviewDialogs is turned on only after RunFillins
                            ' returns, and before the optional precedent interview.
                            oTalveRex.ShowPrecedentInterviewDialogs = True

                            'RUN PRECEDENT INTERVIEW
                            If oTalveRex.AttachVBATemplate Then
                                ' Performing Precedent Interview when running_Fillins
                                oTalveRex.RunPrecedentInterview()
                            End If

                            ' Refresh all fields
                            RefreshFields = True
                            ' RefreshFields is True only while this lock pass runs.
                            WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.LockFields, True)
                            RefreshFields = False
                    End Select
                End If

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

        End Sub

        ''' <summary>
        ''' Sends the multiple print request, then keeps the print XML on the document only when the
        ''' document has content controls; a document with legacy fields alone keeps no copy.
        ''' </summary>
        Public Sub MultiplePrint(ByRef oTalveRex As TalveRexument, multiplrPrintXml As XElement)
            Try
                Call WordXMLToLEAP.SendMultiplePrintRequest(oTalveRex, multiplrPrintXml)
                Dim customXmlService = ServiceLocator.Resolve(Of ICustomXmlService)()
                Dim hasContentControls As Boolean = customXmlService.HasContentControls(CType(oTalveRex.WordDocument, Microsoft.Office.Interop.Word.Document))

                If hasContentControls Then
                    oTalveRex.MultiplePrintXml = multiplrPrintXml
                End If
            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try
        End Sub

        ''' <summary>
        ''' Save As outside the matter. It shows a file dialog, refuses the document's own path,
        ''' exports PDFs directly, and for Word formats writes a detached copy while keeping the
        ''' open document bound to its original file. The copy is saved under the new name, the
        ''' original is saved back under its old name, and the copy is reopened hidden, stripped of
        ''' its identifiers and merge settings, saved and closed. Every exit from the Try, including
        ''' the early ones, reaches the cleanup that restores the default view, sends a timing
        ''' event, sets Word ready and hides the status form.
        ''' </summary>
        Private Sub FileSaveAs(ByRef oTalveRex As TalveRexument)

            Dim sReferenceName As String = String.Empty
            Dim sNewDocName As String = String.Empty
            Dim lStartPosition As Long, lEndPosition As Long
            Dim oWord As Object = Nothing
            Dim oWordDocument As Object = Nothing
            Dim dlgSaveAs As SaveFileDialog = New SaveFileDialog
            Dim sFilter As String = String.Empty

            Dim sw As Stopwatch = Stopwatch.StartNew()

            Try
                If ExitConditionTWO(oTalveRex) Then Exit Try
                ActionInProgress(True) = WordAutomationAction.FileSaveAs

                ' Get the Active Document Info
                oWord = oTalveRex.WordDocument

                ' An OfficeVersion of 12 or above offers .docx, .doc and .pdf; older hosts get
                ' .doc only. Each format argument appears twice, so the first entry reads "Word
                ' Document (*.docx)|*.docx".
                If My.AutomationSettings.HostApplication.OfficeVersion >= 12 Then
                    sFilter = String.Format("Word Document ({0})|{0}|Word 97 - 2003 Document ({1})|{1}|PDF ({2})|{2}",
                                    "*.docx", "*.doc", "*.pdf")
                Else
                    sFilter = "Word Document (*.doc)|*.doc"
                End If

                With dlgSaveAs
                    .Title = My.AutomationSettings.ApplicationName & " Save As ..."
                    .Filter = sFilter
                    ' The dialog starts with the current name minus its extension, so
                    ' "Letter.docx" becomes "Letter".
                    .FileName = Path.GetFileNameWithoutExtension(CStr(oWord.Name))

                    If .ShowDialog() = DialogResult.OK Then

                        '*** This workaround is needed to overcome mailmerge bug
                        '*** This issue should be tested after upgrading to a newer version of the product
                        Tools.StatusForm.StatusFormShow("Saving Document. Please Wait ...")
                        ' Saving over the open document's own path is refused with a message, and
                        ' Exit Try then skips to the shared cleanup.
                        If oWord.FullName = .FileName Then
                            MsgBox(String.Format("{0} can't overwrite the existing document", PublicInformation.ApplicationName) & vbNewLine &
                                                     "Please specify a different filename or location",
                                       MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground,
                                       My.AutomationSettings.ApplicationName)

                            If oWord.FullName <> .FileName Then
                                For Each oWordDocument In Word.WordApplication.Documents
                                    If oWordDocument.FullName = .FileName Then
                                        oWordDocument.Close(False)
                                        Exit For
                                    End If
                                Next
                            End If
                            Exit Try
                        End If

                        ' sReferenceName keeps the original full path so the open document can be
                        ' saved back to it after the copy is written.
                        sNewDocName = .FileName
                        sReferenceName = oWord.FullName

                        ' Variable is not compliant with versions before 2007 and file extension should match with the selected format
                        If UCase(Path.GetExtension(sNewDocName)) = ".PDF" Then

                            ' A .pdf name is compared in upper case, so ".Pdf" also matches. It is
                            ' exported from the whole document with no bookmarks, and the method
                            ' skips all the Word-format steps.
                            oWord.ExportAsFixedFormat(OutputFileName:=sNewDocName,
                                                      ExportFormat:=Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF,
                                                      OpenAfterExport:=False,
                                                      OptimizeFor:=Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint,
                                                      Range:=Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument,
                                                      From:=1,
                                                      [To]:=1,
                                                      Item:=Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentContent,
                                                      IncludeDocProps:=True,
                                                      KeepIRM:=True,
                                                      CreateBookmarks:=Microsoft.Office.Interop.Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks,
                                                      DocStructureTags:=True,
                                                      BitmapMissingFonts:=True,
                                                      UseISO19005_1:=False)

                            Exit Try
                        End If

                        ' The selection is recorded before the Save As round trip and restored at
                        ' the end.
                        lStartPosition = WordApplication.Selection.Start
                        lEndPosition = WordApplication.Selection.[End]

                        ' The merge main document type is cleared and the attached template is
                        ' marked saved before the new file is written.
                        oWord.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument
                        oWord.AttachedTemplate.Saved = True

                        ' The format for saving back to the original path is 12 when that path
                        ' ends in .DOCX and 0 otherwise; both values go straight to
                        ' DocumentSaveAs.
                        Dim oWordFormat As Integer
                        If sReferenceName.ToUpper.EndsWith(".DOCX") Then
                            oWordFormat = 12
                        Else
                            oWordFormat = 0
                        End If

                        ' A .docx target gets the XML document format; any other extension passes
                        ' WordSaveFormat.None instead of an explicit format.
                        If sNewDocName.ToUpper.EndsWith(".DOCX") Then
                            DocumentSaveAs(oTalveRex.WordDocument, sNewDocName, WordSaveFormat.wdFormatXMLDocument)
                            Threading.Thread.Sleep(500)
                        Else 'For other save formats,exclude the format, to handle dot(.) in file name issue
                            DocumentSaveAs(oTalveRex.WordDocument, sNewDocName, WordSaveFormat.None)
                            Threading.Thread.Sleep(500)
                        End If
                        ' Saving back under sReferenceName leaves the open document pointing at
                        ' its original file, so only the separately opened copy carries the new
                        ' name.
                        DocumentSaveAs(oTalveRex.WordDocument, sReferenceName, oWordFormat)

                        Threading.Thread.Sleep(500)
                        ' Open's twelfth argument is Visible, so False opens the copy without
                        ' showing a window. Fixed pauses of 500 and 2000 ms separate this call
                        ' from its neighbours.
                        oWordDocument = Word.WordApplication.Documents.Open(sNewDocName, , , , , , , , , , , False)
                        Threading.Thread.Sleep(2000)

                        ' For documents with merge or auto fields, the copy and the original are
                        ' each turned back into form letters attached to the text data source at
                        ' MergeFilePath if they are no longer merge documents. Field codes are
                        ' then hidden, and every field in the copy is locked through a temporary
                        ' TalveRexument wrapper.
                        If (oTalveRex.MergeFieldsAndAutoFieldsCount > 0) Then
                            If (CInt(oWordDocument.MailMerge.MainDocumentType) = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument) Then
                                oWordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters
                                oWordDocument.MailMerge.OpenDataSource(oTalveRex.MergeFilePath, Microsoft.Office.Interop.Word.WdOpenFormat.wdOpenFormatText, , , False)
                            End If

                            If (CInt(oWord.MailMerge.MainDocumentType) = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument) Then
                                oTalveRex.WordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters
                                oTalveRex.WordDocument.MailMerge.OpenDataSource(oTalveRex.MergeFilePath, Microsoft.Office.Interop.Word.WdOpenFormat.wdOpenFormatText, , , False)
                            End If

                            With Word.WordApplication.ActiveWindow.View
                                .ShowFieldCodes = False
                            End With

                            oWordDocument.MailMerge.ViewMailMergeFieldCodes = False

                            Dim mergeDocument As TalveRexument = New TalveRexument(oWordDocument, Nothing)
                            EnumerateDocumentFields(mergeDocument, ElriZaActions.LockAllFields, True)
                        End If


                        ' Removing LEAP_GUID and LEAPUniqueCode from the copy's custom part stops
                        ' lookups that read LEAP_GUID, such as those that call
                        ' GetDocumentFromCollection, from matching the copy to the original's
                        ' entry.
                        Dim customPart As Microsoft.Office.Core.CustomXMLPart = BrilaTro.WordCustomPart.
                                                        LEAPWordCustomPartTools.
                                                        GetCustomPartByNameSpaceUri(oWordDocument, "http://LEAPWordCustomPart.com")

                        BrilaTro.WordCustomPart.
                                                LEAPWordCustomPartTools.
                                                DeleteElement(customPart, "LEAP_GUID")

                        BrilaTro.WordCustomPart.
                                                LEAPWordCustomPartTools.
                                                DeleteElement(customPart, "LEAPUniqueCode")

                        ' The copy is finalised as a plain document: not a merge document, no
                        ' style update on open, no attached template. It is then saved and closed
                        ' without a further prompt.
                        oWordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument
                        oWordDocument.UpdateStylesOnOpen = False
                        oWordDocument.AttachedTemplate = String.Empty
                        oWordDocument.AttachedTemplate.Saved = True

                        DocumentSave(oWordDocument)
                        Threading.Thread.Sleep(500)

                        oWordDocument.Saved = True
                        oWordDocument.Close(False)
                        oWordDocument = Nothing


                        ' Restores the selection range recorded before the Save As round trip.
                        WordApplication.Selection.Start = lStartPosition
                        WordApplication.Selection.End = lEndPosition


                        With WordApplication.ActiveWindow.View

                            .ShowFieldCodes = False

                        End With

                        If oWord.MailMerge.MainDocumentType = wdFormLetters Then
                            oWord.MailMerge.ViewMailMergeFieldCodes = False


                        End If
                    End If
                End With

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

            ' Runs after every exit from the Try. A LEAPDefaultView value that parses as a number
            ' becomes the window's view type; for example, a stored "3" sets View.Type to 3, and
            ' unparsable text leaves the view alone.
            If Not oTalveRex Is Nothing Then
                Dim dValue As Double
                Dim documentCustomPart As Microsoft.Office.Core.CustomXMLPart = oTalveRex.LEAPWordCustomPart
                If Double.TryParse(BrilaTro.WordCustomPart.LEAPWordCustomPartTools.ReadElementValue(documentCustomPart, "LEAPDefaultView"), dValue) Then
                    oTalveRex.WordDocument.ActiveWindow.View.Type = dValue
                End If
            End If

            If Not oTalveRex Is Nothing Then
                ' Sends the elapsed stopwatch time as a FileSaveAs timing event.
                sw.SendTimeEventToGoogle("FileSaveAs", LEAPSource.NordeDor)
            End If

            ' The copy variable is still set only if an exception occurred between opening and
            ' closing the copy, and in that case the copy is closed here.
            If Not IsNothing(oWordDocument) Then oWordDocument.Close()

            oWord = Nothing
            oWordDocument = Nothing
            dlgSaveAs = Nothing

            SetWordToReady(LEAPFunctionResult.Success)
            Tools.StatusForm.StatusFormHide()

        End Sub

        ''' <summary>
        ''' Only launches the delete dialog; any exception goes to WordEvent's Catch.
        ''' </summary>
        Private Sub DeleteDocument(ByRef oTalveRex As TalveRexument)

            WordInterfaceToUI.LaunchDeleteDocument(oTalveRex)

        End Sub

        ''' <summary>
        ''' Toggles an enclosures note at a bookmark named ENCLOSURES. If the bookmark does not
        ''' exist, the current selection becomes the bookmark. The text then alternates between the
        ''' document's EnclosuresText and an empty string.
        ''' </summary>
        Private Sub EnclosuresText(ByRef oTalveRex As TalveRexument)

            Dim sEnclosuresText As String
            Dim oEnclosures As Object

            Try


                If ExitConditionTWO(oTalveRex) Then Exit Sub

                ActionInProgress(True) = WordAutomationAction.EnclosuresText

                '*** Check if the Enclosures field already exists
                If oTalveRex.WordDocument.Bookmarks.Exists("ENCLOSURES") = False Then
                    With Word.WordApplication.Selection
                        oEnclosures = oTalveRex.WordDocument.Range(.Start, .[End])
                    End With
                    ' Len above 1 means existing text is selected: a selected word of 5 characters
                    ' is refused with message 40, while an insertion point of length 0 becomes the
                    ' bookmark.
                    If Len(oEnclosures.Text) > 1 Then
                        'Enclosures Text is Occupied, Please Enter Other Document / Text
                        CallMessages(40)
                        Exit Sub
                    End If
                    oEnclosures.Bookmarks.Add("ENCLOSURES")
                Else
                    oEnclosures = oTalveRex.WordDocument.Bookmarks.Item("ENCLOSURES").Range

                End If

                sEnclosuresText = oTalveRex.EnclosuresText
                ' An empty EnclosuresText falls back to "Encl.", so the first toggle on an empty
                ' ENCLOSURES range writes "Encl." and the next one clears it.
                If sEnclosuresText = String.Empty Then sEnclosuresText = "Encl."
                ' Assigning Range.Text replaces the bookmarked content and can remove the
                ' bookmark, so the bookmark is added again over the range after both the clear and
                ' the fill.
                If oEnclosures.Text = sEnclosuresText Then
                    oEnclosures.Text = String.Empty
                    oEnclosures.Bookmarks.Add("ENCLOSURES")
                Else
                    oEnclosures.Text = sEnclosuresText
                    oEnclosures.Bookmarks.Add("ENCLOSURES")
                End If

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oEnclosures = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Turns selected fields into plain text. Selected content controls, or the control that
        ''' encloses the cursor, are removed with their contents kept, unless there are more than
        ''' CONTENT_CONTROL_LIMIT of them. If the selection then holds no Word fields, legacy fields
        ''' are converted across the whole document. Otherwise each selected field is converted in
        ''' place: merge fields are replaced by their result text and other fields are unlinked.
        ''' </summary>
        Private Sub ConvertFieldsToText(ByRef oTalveRex As TalveRexument)
            Dim fieldList As List(Of Microsoft.Office.Interop.Word.Field) = New List(Of Microsoft.Office.Interop.Word.Field)

            Try
                If ExitConditionTWO(oTalveRex) Then Exit Sub
                Dim ucList As List(Of Microsoft.Office.Interop.Word.ContentControl) = New List(Of Microsoft.Office.Interop.Word.ContentControl)
                ucList = GetSelectedContentControls()

                ' For example, 2500 selected controls exceed the limit of 2000: the message is
                ' shown, none are deleted, and the field conversion below still runs.
                If ucList.Count > CONTENT_CONTROL_LIMIT Then
                    System.Windows.Forms.MessageBox.Show(String.Format(My.Resources.MessageContentControlLimit, CONTENT_CONTROL_LIMIT),
                                                     My.AutomationSettings.ApplicationName,
                                                     MessageBoxButtons.OK,
                                                     MessageBoxIcon.Information)
                Else
                    'delete all selected content controls
                    Dim automationSettings As AutomationWordSettings = ServiceLocator.Resolve(Of IAutomationSettingsService)().GetWordSettings()
                    Dim docWrapper As IWordDocumentProvider = oTalveRex.GetTalveRexumentInfo()

                    Try
                        ' Shading is removed before the deletions and restored in the Finally, so
                        ' it comes back even if a deletion throws; Delete(False) keeps each
                        ' control's contents in place.
                        If automationSettings.ShadeContentControlFields Then
                            _fieldHighlightService.UnhighlightAllFields(docWrapper)
                        End If

                        For Each ucItem In ucList
                            ucItem.Delete(False)
                        Next
                    Finally
                        If automationSettings.ShadeContentControlFields Then
                            _fieldHighlightService.HighlightAllFields(docWrapper)
                        End If
                    End Try
                End If
                'convert any mergefields/field codes to text that are in the selection
                '*** If Selection then can apply to just the current selection
                If WordApplication.Selection.Fields.Count = 0 Then
                    'The selection doesn't contain any fields, look for legacy fields in whole document
                    Dim deleteContentControls As Boolean = ucList.Count = 0
                    ' deleteContentControls is True only when the selection held no content
                    ' controls, for example a cursor outside any control. When controls were
                    ' handled above, the whole-document pass is told not to delete content
                    ' controls.
                    EnumerateDocumentFields(oTalveRex, ElriZaActions.ConvertToText, deleteContentControls)
                    Exit Sub
                End If


                ActionInProgress(True) = WordAutomationAction.ConvertFieldsToText

                ' Fields are copied into a list before any change and then processed from last to
                ' first, so deleting or unlinking a field never happens while the live Fields
                ' collection is being enumerated.
                For Each oField In WordApplication.Selection.Fields
                    fieldList.Add(oField)
                Next

                _logger.Debug(String.Format("Converting {0} field/s to text", fieldList.Count))

                For i As Integer = fieldList.Count - 1 To 0 Step -1
                    Dim strText As String = String.Empty
                    Dim oField As Object = Nothing

                    oField = fieldList(i)
                    If Not IsNothing(oField) Then
                        ' For a merge field, the result range is captured before Delete and its
                        ' text is then set to the saved result, so the displayed value stays as
                        ' plain text; a Nothing result text leaves an empty string.
                        If oField.Type = WordFieldTypes.wdFieldMergeField Then
                            If Not IsNothing(oField.Result.Text) Then strText = oField.Result.Text.ToString

                            Dim oResult As Object = oField.Result

                            oField.Delete()

                            oResult.Text = strText
                        Else
                            oField.Unlink()

                            ' Other fields are unlinked, and unlinked once more if the field
                            ' object is still valid afterwards.
                            If WordApplication.IsObjectValid(oField) Then
                                oField.Unlink()
                            End If
                        End If
                    End If
                Next

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

        End Sub

        ''' <summary>
        ''' Removes every content control in the selection, keeping their contents unless
        ''' deleteContents is True. With none selected it shows the no-fields message, and the loop
        ''' then has nothing to remove.
        ''' </summary>
        Private Sub DeleteContentControlsFromSelection(Optional deleteContents As Boolean = False)
            'first check if selection contains content controls
            If CType(WordApplication.Selection.Range.ContentControls, Microsoft.Office.Interop.Word.ContentControls).Count = 0 Then
                System.Windows.Forms.MessageBox.Show(My.Resources.MessageSelectionContainsNoFields,
                                                     My.AutomationSettings.ApplicationName,
                                                     MessageBoxButtons.OK,
                                                     MessageBoxIcon.Information)
            End If

            For Each ucItem As Microsoft.Office.Interop.Word.ContentControl In CType(WordApplication.Selection.Range.ContentControls, Microsoft.Office.Interop.Word.ContentControls)
                ucItem.Delete(deleteContents)
            Next
        End Sub

        ''' <summary>
        ''' Returns the content controls inside the selection or, when there are none, the control
        ''' that contains the selection. A selection outside any control yields an empty list, never
        ''' Nothing.
        ''' </summary>
        Private Function GetSelectedContentControls() As List(Of Microsoft.Office.Interop.Word.ContentControl)
            Dim selectedContentControls = New List(Of Microsoft.Office.Interop.Word.ContentControl)
            If CType(WordApplication.Selection.Range.ContentControls, Microsoft.Office.Interop.Word.ContentControls).Count > 0 Then
                For Each value In CType(WordApplication.Selection.Range.ContentControls, Microsoft.Office.Interop.Word.ContentControls)
                    Dim controls As Microsoft.Office.Interop.Word.ContentControl = value
                    selectedContentControls.Add(controls)
                Next
            ElseIf WordApplication.Selection.Range.ParentContentControl IsNot Nothing Then
                selectedContentControls.Add(WordApplication.Selection.Range.ParentContentControl)
            End If

            Return selectedContentControls
        End Function

        ''' <summary>
        ''' Inserts a field described by oXML into the Word document. The managed document is found
        ''' through the LEAP_GUID in the document's custom part, and if it is not found the insert
        ''' stops with an error. The field display state can be captured first, and the display
        ''' sequence is chosen from the XML. Signature fields also get a signature entry in custom
        ''' XML before InsertFieldXML inserts the field and a request-sent event is raised.
        ''' </summary>
        Public Sub InsertFieldIntoDocument(ByRef oXML As XElement, oWordDocument As Object, bCaptureFieldDisplayState As Boolean,
                                           isSignatureField As Boolean)
            Try
                Dim customPart As Microsoft.Office.Core.CustomXMLPart = BrilaTro.WordCustomPart.LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(oWordDocument, "http://LEAPWordCustomPart.com")
                Dim sDocumentGUID As String = BrilaTro.WordCustomPart.LEAPWordCustomPartTools.ReadElementValue(customPart, "LEAP_GUID")
                Dim objDocument As TalveRexument = GetDocumentFromCollection(sDocumentGUID)

                If IsNothing(objDocument) Then
                    Throw New BrilaTroException("Unable to locate the LEAP Document")
                End If

                ' When requested, the window's field code display and, for form letters, the mail
                ' merge field code view are stored on the document object.
                If bCaptureFieldDisplayState Then
                    objDocument.ActiveWindowFieldCodes = Word.WordApplication.ActiveWindow.View.ShowFieldCodes

                    ' Disable ViewMailMergeFieldCodes
                    If objDocument.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then objDocument.MailMergeFieldCodes = objDocument.WordDocument.MailMerge.ViewMailMergeFieldCodes

                End If

                'Changes to insert fields in subbodies
                Dim displaySequence As String = oXML.<TableOrder>.Value

                ' TableOrder is the default sequence. For TableCode "-4", a non-empty
                ' DisplaySequence above 1 replaces it: TableOrder "1" with DisplaySequence "3"
                ' gives "3", while DisplaySequence "1" keeps TableOrder. VB's And evaluates both
                ' sides, but CDbl runs only in the inner If, after the value is known to be
                ' non-empty.
                If (oXML.<TableCode>.Value = "-4") And (Not String.IsNullOrEmpty(oXML.<DisplaySequence>.Value)) Then
                    If (CDbl(oXML.<DisplaySequence>.Value) > 1) Then
                        displaySequence = oXML.<DisplaySequence>.Value
                    End If

                End If

                If isSignatureField Then
                    ' The JSON path is fetched synchronously through .Result on the content
                    ' service task, so this line blocks until the task completes; a non-numeric
                    ' display sequence makes CInt throw into the Catch.
                    Dim jsonPathFormulae As String = ServiceLocator.Resolve(Of IContentService)().GetJsPathOfMergeField(objDocument.LEAPAuthToken, oXML.<TableId>.Value, oXML.<FieldId>.Value, CInt(displaySequence)).Result
                    Dim signature As LeapSignature = New LeapSignature()
                    ' The signature written to the document's custom XML carries Id "NEW", the
                    ' field's DocName and the fetched path.
                    signature.Id = "NEW"
                    signature.FieldName = oXML.<DocName>.Value
                    signature.Path = jsonPathFormulae
                    Dim customXml As ICustomXmlPartService = New ElriZa.Content.Interop.CustomXmlPartService()
                    Call customXml.AddSignatureCustomXml(objDocument.WordDocument, signature)
                End If

                ' The table code, chosen sequence, field code and format from the XML are passed
                ' on as strings, together with the signature flag.
                WordXMLToLEAP.InsertFieldXML(oXML.<TableCode>.Value, displaySequence, oXML.<FieldCode>.Value, oXML.<FieldFormat>.Value, objDocument, isSignatureField)

                ' The event text is the Description of InsertField, "Inserting field ...".
                RaiseEventRequestSent(Tools.Toolbox.ReturnEnumDescription(WordActions.WordAutomationAction.InsertField))
            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try
        End Sub

        ''' <summary>
        ''' Inserts a matter value as a DOCVARIABLE field. The DocName element is a JSON path looked
        ''' up in oMatterJSON. Its value goes into a document variable named "JS." plus the token's
        ''' path, and the field at the selection refers to that name; a token at path Matter.Name,
        ''' for example, is stored in variable "JS.Matter.Name". A path that matches nothing leaves
        ''' JSValue Nothing, so the next line throws and the Catch shows the error.
        ''' </summary>
        Public Sub InsertJSONObjectFieldIntoDocument(ByRef oXML As XElement, oWordDocument As Object, oMatterJSON As JObject)
            Dim over As Object = Nothing
            Try
                Dim JSValue As JValue = oMatterJSON.SelectToken(oXML.<DocName>.Value)
                DocumentVariable.WordDocumentVariableTools.SetDocumentVariable(oWordDocument, "JS." & JSValue.Path, VerifyStringValue(CStr(JSValue.Value)))
                over = oWordDocument.Application.Selection.Range

                ' PreserveFormatting True keeps the formatting applied to the field when the field
                ' is updated.
                oWordDocument.Application.Selection.Fields.Add(Range:=over, Type:=Microsoft.Office.Interop.Word.WdFieldType.wdFieldDocVariable, Text:="JS." & JSValue.Path, PreserveFormatting:=True)

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try
        End Sub

        ''' <summary>
        ''' Rebinds legacy fields only in documents for which IsUsingNewFields returns True;
        ''' ActionInProgress stays at FixLegacyFieldsBindings when this returns.
        ''' </summary>
        Private Sub FixLegacyFieldsBindings(ByRef oTalveRex As TalveRexument)

            Try

                If ExitConditionONE(oTalveRex) Then Exit Sub

                ActionInProgress(True) = WordAutomationAction.FixLegacyFieldsBindings
                If oTalveRex.IsUsingNewFields() Then
                    Dim legacyAlbeRelConverter As LegacyAlbeRelConverter = New LegacyAlbeRelConverter()
                    Call legacyAlbeRelConverter.FixLegacyAlbeRels(oTalveRex.WordDocument)
                End If

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

        End Sub

        ''' <summary>
        ''' Replaces matter references in the document. A document with content controls goes
        ''' through the content control path first, and a True result from that path ends the
        ''' method. Otherwise the legacy request is sent, the document is flagged to replace the
        ''' default reference and to force a rename, and the status bar shows a waiting message.
        ''' </summary>
        Async Function ReplaceReferencesAsync(oTalveRex As TalveRexument, replacementXml As XElement) As Threading.Tasks.Task
            Try
                If ServiceLocator.Resolve(Of ICustomXmlService)().HasContentControls(CType(oTalveRex.WordDocument, Microsoft.Office.Interop.Word.Document)) Then
                    Dim userResponse As Boolean = Await WordContentControls.WordContentControls.ReplaceReferencesAsync(oTalveRex, replacementXml)
                    If userResponse = True Then Exit Function
                End If
                WordXMLToLEAP.SendReplaceReferenceRequest(oTalveRex, replacementXml)
                oTalveRex.ReplaceDefaultReference = True
                oTalveRex.ForceRenameDocument = True
                Word.StatusBarText = "Replacing reference. Please Wait ..."
            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oTalveRex = Nothing
            End Try
        End Function

    End Module

End Namespace
