' Lists the actions the program names, each one except Unknown tagged with a System.ComponentModel
' Description holding a text code, for example "OPEN_DOCUMENT" for OpenDocument. The code often
' differs from the member name and mixes upper snake case with capitalised words, so code that
' reads the attribute sees only that text, exactly as written. Values are implicit and count up
' from 0 in declaration order. Adding a member anywhere but the end therefore renumbers every
' later member, which matters wherever these numbers are stored or compared.
Imports System.ComponentModel

Public Enum ElriZaActions
    ''' <summary>
    ''' Unknown has no Description; as value 0 it is what an unset ElriZaActions variable holds.
    ''' </summary>
    Unknown
    <Description("Activate_Document")> ActivateDocument
    <Description("Appointment_Not_Found")> AppointmentNotFound
    <Description("Apply_Container")> ApplyContainer
    <Description("AUTO_FIELDS_EXIST")> AutoFieldsExist
    <Description("CANCEL_DOCUMENT")> CancelDocument
    ''' <summary>
    ''' CancelDocument and CancelDocumentTC have Descriptions that differ only in letter case, so
    ''' only a case-sensitive text comparison can tell the two apart.
    ''' </summary>
    <Description("Cancel_Document")> CancelDocumentTC
    <Description("Change_Matter")> ChangeMatter
    <Description("Change_Appointment")> ChangeAppointment
    <Description("CHECK_ALL_FIELDS")> CheckAllFields
    <Description("CHECK_NEW_FIELDS")> CheckNewFields
    <Description("CLOSE_DOCUMENT")> CloseDocument
    ''' <summary>
    ''' The Description reverses the member name's word order: DocumentCompare is tagged
    ''' Compare_Documents.
    ''' </summary>
    <Description("Compare_Documents")> DocumentCompare
    <Description("COMPLETE_TASK")> CompleteTask
    <Description("UNCOMPLETE_TASK")> UnCompleteTask
    <Description("CONVERT_GUID_TO_BARCODE")> ConvertGUIDToBarcode
    <Description("CONVERT_TO_TEXT")> ConvertToText
    <Description("Create_Appointment")> CreateAppointment
    <Description("Create_Email")> CreateEmail
    <Description("Create_Email_Without_Outlook_Focus")> CreateEmailNoFocus
    <Description("CREATE_PDF")> CreatePDF
    <Description("CREATE_TASK")> CreateTask
    <Description("OPEN_AND_CREATE_TASK")> OpenAndCreateTask
    <Description("DELETED_DOCUMENT")> DeletedDocument
    <Description("Delete_Appointment")> DeleteAppointment
    <Description("Delete_Document")> DeleteDocument
    <Description("DELETE_TASK")> DeleteTask
    <Description("Discard_Document")> DiscardDocument
    <Description("Document_Imported")> DocumentImported
    <Description("Multiple_Print_Completed")> MultiplePrintCompleted
    <Description("EDIT_PRECEDENT")> EditPrecedent
    ''' <summary>
    ''' This Description describes when the action happens rather than echoing the member name
    ''' ExpediteOpenDocument.
    ''' </summary>
    <Description("OPENED_AFTER_USER_SELECTED_A_PRECEDENT")> ExpediteOpenDocument
    <Description("FEEDBACK")> Feedback
    <Description("Field_List")> FieldList
    <Description("GETATTACHMENTS")> GetAttachments
    <Description("HIGHLIGHT_FIELDS")> HighlightFields
    <Description("Import_Document")> ImportDocument
    <Description("INSERT_FIELD")> InsertField
    <Description("LOCK_ALL_FIELDS")> LockAllFields
    <Description("LOCK_ASK_FILLIN_FIELDS")> LockAskFillinFields
    <Description("LOCK_FIELDS")> LockFields
    <Description("LOCK_FIELDS_MULTIPLE_PRINT")> LockFieldsMultiplePrint
    <Description("LOCKED_FOR_EDITING")> LockForEditing
    <Description("LOCK_STANDARD_MERGE_FIELDS")> LockStandardMergeFields
    <Description("Finalise_Mailing")> FinaliseMailingsDocument
    <Description("Process_Mailing")> ProcessMailingsDocument
    <Description("MODIFY_PRECEDENT")> ModifyPrecedent
    <Description("Multiple_Print")> MultiplePrint
    <Description("MULTIPLE_PRINT_EACH_RECORD_IN_MERGE_FILE")> MultiplePrintEachRecordInMergeFile
    <Description("MULTIPLE_PRINT_MAILINGS")> MultiplePrintMailings
    <Description("Open_Appointment")> OpenAppointment
    <Description("Open_And_Create_Appointment")> OpenAndCreateAppointment
    <Description("Open_Email")> OpenEmail
    <Description("OPEN_AND_UPDATE_DOCUMENT")> OpenAndUpdateDocument
    <Description("OPEN_CALCULATIONS")> OpenCalculations
    <Description("OPEN_DOCUMENT")> OpenDocument
    <Description("OPEN_DOCUMENT_SIMPLE")> OpenDocumentSimple
    <Description("OPEN_FILE_AFTER_REQUEST_FROM_DOC_APP")> OpenFileAfterRequestFromDocApp
    <Description("OPEN_TASK")> OpenTask
    <Description("OPEN_WORD_EMAIL")> OpenWordEmail
    <Description("PASTE_INTO_CONTAINER_THEN_MERGE")> PasteIntoContainerThenMerge
    <Description("PRINT_AND_CLOSE")> PrintAndClose
    <Description("PRINT_AND_SAVE")> PrintAndSave
    ''' <summary>
    ''' PreviewMailingsDocument is tagged Mail_Merge, a text that does not mention previewing.
    ''' </summary>
    <Description("Mail_Merge")> PreviewMailingsDocument
    <Description("REFRESH_TASK")> RefreshTask
    <Description("REFRESH_APPOINTMENT")> RefreshAppointment
    <Description("REMOVE_FIELDS")> RemoveFields
    <Description("Remove_From_Matter")> RemoveFromMatter
    <Description("Replace_Field_References")> ReplaceReferences
    <Description("REQUEST_EMAIL")> RequestEmail
    <Description("REVERSE_DELETION")> ReverseDeletion
    <Description("RUN_FILLINS")> RunFillins
    <Description("Save_Appointment")> SaveAppointment
    ''' <summary>
    ''' TaskXMLActions.SaveNewTimeEntry carries the same Save_New_Time_Entry text, so the text alone
    ''' does not show which enum a value came from.
    ''' </summary>
    <Description("Save_New_Time_Entry")> SaveNewTimeEntry
    <Description("SAVE_AS_THEN_CLOSE")> SaveAsThenClose
    <Description("Save_Document")> SaveDocument
    <Description("Save_Email_Draft")> SaveEmailDraft
    <Description("Save_Email")> SaveEmail
    <Description("SELECT_CONTAINER")> SelectContainer
    <Description("SPELL_CHEKER")> SpellChecker
    <Description("UNLINK_LEAP_MERGE_FIELDS")> UnlinkLEAPMergeFields
    <Description("UNLOCK_ALL_FIELDS")> UnlockAllFields
    <Description("UNLOCK_ASK_FILLIN_FIELDS")> UnlockAskFillinFields
    <Description("UNLOCK_FIELDS")> UnlockFields
    <Description("UNLOCK_STANDARD_MERGE_FIELDS")> UnlockStandardMergeFields
    <Description("UPDATE_DOCUMENT")> UpdateDocument
    ''' <summary>
    ''' This is another pair that differs only by case: UpdateDocument is tagged UPDATE_DOCUMENT and
    ''' UpdateDocumentTC is tagged Update_Document.
    ''' </summary>
    <Description("Update_Document")> UpdateDocumentTC
    <Description("VIEW_DOCUMENT")> ViewDocument
    <Description("ADD_FILE")> AddFile
    <Description("Save_New_Document")> SaveNewDocument
    <Description("Save_Copy_Of_Document")> SaveCopyDocument
    ''' <summary>
    ''' SaveLinkCopyForEmail is tagged Email_Link.
    ''' </summary>
    <Description("Email_Link")> SaveLinkCopyForEmail
    <Description("LeapAuth_Token")> LeapAuthToken
    <Description("Open_Matter")> OpenMatter
    <Description("Document_Saved")> DocumentSaved
    <Description("Create_Meeting")> CreateMeeting
    <Description("Update_Appointment")> UpdateAppointment
    ''' <summary>
    ''' AssignAppointmentToMatter is tagged Assign_To_Matter, which does not mention appointments.
    ''' </summary>
    <Description("Assign_To_Matter")> AssignAppointmentToMatter
    <Description("Close_Email")> CloseEmail
    <Description("Prepare_Word_Mailing")> PrepareWordMailing
    <Description("Precedent_Usage")> PrecedentUsage
    <Description("Open_Attachment")> OpenAttachment
    <Description("Open_And_Overwrite_Body")> OpenAndOverwriteBody
    <Description("EDIT_DOCUMENT")> EditDocument
    <Description("VIEW_PRECEDENT")> ViewPrecedent
    <Description("GET_EMAIL")> GetEmail
    ''' <summary>
    ''' This pairs PelvaVik with email text, just as OutlookObjectType sets Email equal to PelvaVik.
    ''' </summary>
    <Description("COMPOSE_NEW_EMAIL")> ComposeNewPelvaVik
End Enum
