' Gathers the Friend constants and enumerations used by the Word automation code in this
' namespace, with no executable logic. The module holds plain constants in three groups: Win32
' values, application codes and message text, and copies of Word object-model numbers. The enums
' below give typed names for email modes, field types, lock states, save formats, view types and
' protection types. Many numbers repeat across groups, so a value alone does not always show which
' constant produced it.
Namespace OfficeApplications.Word

    ''' <summary>
    ''' Members of a VB Module are shared and promoted into the enclosing namespace, so a name such
    ''' as MAX_PATH resolves here without the module prefix. A second constant with the same name in
    ''' another module of this namespace would make unqualified references ambiguous.
    ''' </summary>
    Module WordDeclarations

#Region "Win32 API Constants"

        'Form Positioning.
        Friend Const X_AXIS As Byte = 0
        ''' <summary>
        ''' Together with X_AXIS these are Byte values 0 and 1, usable to pick the horizontal or
        ''' vertical entry of a two-element coordinate pair.
        ''' </summary>
        Friend Const Y_AXIS As Byte = 1
        ''' <summary>
        ''' Divisor for centring: with a 1024-pixel screen and a 600-pixel form, (1024 - 600) / 2
        ''' gives a left offset of 212.
        ''' </summary>
        Friend Const CENTRE_DIVIDE_BY_2 As Integer = 2

        ''' <summary>
        ''' Same value as the Win32 ShowWindow command that shows a window at its normal size and
        ''' position.
        ''' </summary>
        Friend Const SW_SHOWNORMAL As Integer = 1

        ' used to open file in native format i.e. msword for word, msexcel for excel etc.
        Friend Const NATIVE_FORMAT As Integer = 0
#End Region

#Region "Constants"

        ''' <summary>
        ''' Win32 sentinel for a failed handle, held as a 32-bit Integer, so a comparison with an
        ''' IntPtr handle needs a conversion first.
        ''' </summary>
        Friend Const INVALID_HANDLE_VALUE As Integer = -1
        ''' <summary>
        ''' Process access rights are bit flags: PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ gives
        ''' &amp;H410, which asks for both querying a process and reading its memory.
        ''' </summary>
        Friend Const PROCESS_QUERY_INFORMATION As Integer = &H400
        Friend Const PROCESS_VM_READ As Integer = &H10
        ''' <summary>
        ''' Windows path-length limit in characters, counting the terminating null, suitable for
        ''' sizing buffers passed to native path calls.
        ''' </summary>
        Friend Const MAX_PATH As Integer = 260
        ''' <summary>
        ''' Button image identifiers. Several repeat, 13 for both convert-fields-to-text and fill-in
        ''' and 721 for both email attachments and subject, so buttons given those pairs show the
        ''' same image.
        ''' </summary>
        Friend Const TOGGLE_FIELDS_BUTTON_ICON As Integer = 240
        Friend Const INSERT_FIELD_BUTTON_ICON As Integer = 127
        Friend Const FORMAT_FIELDS_BUTTON_ICON As Integer = 417
        Friend Const UPDATE_BUTTON_ICON As Integer = 159
        Friend Const CONVERT_FIELDS_TO_TEXT_BUTTON_ICON As Integer = 13
        Friend Const EMAIL_CC_BUTTON_ICON As Integer = 259
        Friend Const EMAIL_CC_TEXTBOX_WIDTH As Integer = 250
        Friend Const EMAIL_TO_TEXTBOX_WIDTH As Integer = 513
        Friend Const EMAIL_ATTACHMENTS_LISTBOX_WIDTH As Integer = 253
        Friend Const FAX_TO_LISTBOX_WIDTH As Integer = 519
        ''' <summary>
        ''' Fixed widths for the email and fax boxes sit around this value; -1 is a sentinel that
        ''' can't be confused with any real width.
        ''' </summary>
        Friend Const SET_LISTBOX_WIDTH_TO_LONGEST_ITEM As Integer = -1
        Friend Const EMAIL_ATTACHMENTS_BUTTON_ICON As Integer = 721
        Friend Const FAX_ATTACHMENTS_BUTTON_ICON As Integer = 258
        Friend Const FAX_ATTACHMENTS_LISTBOX_WIDTH As Integer = 541
        Friend Const SUBJECT_ICON As Integer = 721
        Friend Const SUBJECT_TEXTBOX_WIDTH As Integer = 566
        Friend Const INSERT_ASK_BUTTON_ICON As Integer = 1676
        Friend Const ASK_BUTTON_ICON As Integer = 1954
        Friend Const FILLIN_BUTTON_ICON As Integer = 13
        Friend Const DELETE_DOCUMENT_BUTTON_ICON As Integer = 67
        Friend Const RENAME_DOCUMENT_BUTTON_ICON As Integer = 44
        Friend Const SAVE_DOCUMENT_BUTTON_ICON As Integer = 3
        Friend Const CANCEL_DOCUMENT_BUTTON_ICON As Integer = 1088
        Friend Const SEND_FAX_BUTTON_ICON As Integer = 45
        Friend Const SEND_EMAIL_BUTTON_ICON As Integer = 262
        Friend Const EMAIL_TO_BUTTON_ICON As Integer = 2568
        Friend Const FAX_TO_BUTTON_ICON As Integer = 1982
        Friend Const IF_THEN_ELSE_BUTTON_ICON As Integer = 194
        Friend Const MULTIPLE_PRINT_BUTTON_ICON As Integer = 3414
        Friend Const APPLY_CONTAINER_BUTTON_ICON As Integer = 695
        Friend Const REPLACE_REFERENCES_BUTTON_ICON As Integer = 237
        Friend Const ENCLOSURES_TEXT_BUTTON_ICON As Integer = 274
        Friend Const FEEDBACK_ICON As Integer = 731
        ''' <summary>
        ''' These four values are distinct powers of two, so they work as bit flags: all of them
        ''' combined with Or give 1 + 2 + 4 + 16 = 23, and a single flag is tested with And.
        ''' </summary>
        Friend Const AMYUNI_CONCATENATE As Integer = 4
        Friend Const AMYUNI_EMBED_FONTS As Integer = 16
        Friend Const AMYUNI_USE_FILE_NAME As Integer = 2
        Friend Const AMYUNI_NO_PROMPT As Integer = 1

        ''' <summary>
        ''' From here most Integer constants are message or status codes rather than sizes. They are
        ''' not unique across the module (2, 1 and 0 each carry several meanings), so a code should
        ''' only be compared with constants from the same group.
        ''' </summary>
        Friend Const CANCEL_OPERATION_USE_BUTTONS As Integer = 28

        Friend Const REASON_FOR_MODIFICATION As Integer = 22

        ''' <summary>
        ''' Validation codes for field prompts and bookmarks. Each rule has its own number, so a
        ''' caller can report exactly which check failed.
        ''' </summary>
        Friend Const FILLIN_PROMPT_MUST_NOT_BE_AN_EMPTY_STRING As Integer = 21
        Friend Const DEFAULT_ANSWER_MUST_NOT_BE_AN_EMPTY_STRING As Integer = 18
        Friend Const BOOKMARK_MUST_NOT_BE_AN_EMPTY_STRING As Integer = 16
        Friend Const BOOKMARK_MUST_NOT_CONTAIN_SPACES As Integer = 17
        Friend Const BOOKMARK_MUST_ONLY_CONTAIN_ALPHA_CHARACTERS As Integer = 19

        Friend Const ENSURE_VALID_FROM_DATE As Integer = 9
        Friend Const ENSURE_VALID_TO_DATE As Integer = 10

        Friend Const MUST_PROVIDE_REASON As Integer = 5

        Friend Const SELECT_A_VALID_EMAIL_ADDRESS As Integer = 25
        Friend Const EMAIL_ADDRESS_COULDNT_BE_FOUND As Integer = 26
        Friend Const CANT_PREVIEW_ATTACHMENT As Integer = 27
        Friend Const FILENAME_CANT_BE_AN_EMPTY_STRING As Integer = 29
        Friend Const STAFF_MEMBERS_LIST_COULD_NOT_BE_FOUND As Integer = 30
        Friend Const FAX_NUMBER_DATA_COULDNT_BE_FOUND As Integer = 33
        Friend Const EMAIL_AND_FAX_DATA_COULDNT_BE_FOUND As Integer = 32
        Friend Const PRECEDENT_FILENAME_CANT_BE_EMPTY_STRING As Integer = 31
        Friend Const COULDNT_FIND_ANY_FIELD_DATA As Integer = 34
        Friend Const REPLACE_REFERENCES_MATTER_FILE_DOESNT_EXIST As Integer = 36
        Friend Const PRECEDENT_FILENAME_CANT_BE_NAMED_NEW As Integer = 37
        Friend Const DOCUMENT_IS_NO_LONGER_MERGED As Integer = 38
        Friend Const DOCUMENT_IS_NOT_A_LEAP_DOCUMENT As Integer = 39
        Friend Const INVALID_ENCLOSURES_RANGE As Integer = 40
        Friend Const CANNOT_SEND_PRECEDENT_IN_MODIFY_MODE As Integer = 41
        Friend Const CALCULATIONS_OPEN_PRECEDENT_IN_MODIFY_MODE As Integer = 20
        Friend Const FIELD_DATA_XML_FILE_DOESNT_EXIST As Integer = 35
        Friend Const INVALID_XML_GET_ATTACHMENTS As Integer = 43
        ''' <summary>
        ''' Shares 43 with INVALID_XML_GET_ATTACHMENTS, so a code of 43 can't tell the two cases
        ''' apart.
        ''' </summary>
        Friend Const INVALID_XML_DATA_GET_ATTACHMENTS As Integer = 43
        Friend Const COULDNT_CONNECT_TO_OUTLOOK As Integer = 49
        Friend Const INVALID_PROFILE As Integer = 51
        Friend Const INVALID_READY_STATUS As Integer = 50
        Friend Const NO_EMAIL_ADDRESSES_SPECIFIED As Integer = 48
        Friend Const NO_MERGE_FILE_ATTACHMENT_ON_DISK As Integer = 46
        Friend Const COULDNT_CREATE_MERGED_PDF As Integer = 54
        Friend Const PDF_DOESNT_EXIST As Integer = 53
        Friend Const FAX_COVER_SHEET_DOESNT_EXIST As Integer = 52
        Friend Const DOCUMENT_TYPE_MUST_EQUAL_FAX As Integer = 55
        Friend Const CANNOT_SEND_FAX_IN_MODIFY_MODE As Integer = 56
        Friend Const SEND_TYPE_MUST_EQUAL_EMAIL As Integer = 57
        Friend Const FILENAME_CANNOT_BE_A_RESERVED_NAME As Integer = 58

        Friend Const ATTACHMENTS_LIST_COULDNT_BE_FOUND As Integer = 11
        Friend Const ATTACHMENT_ALREADY_EXISTS As Integer = 8
        Friend Const ATTACHMENT_ALREADY_EXISTS_IN_LIST As Integer = 15
        Friend Const ATTACHMENTS_FILE_DOESNT_EXIST As Integer = 14
        Friend Const PDF_FILENAME_CANNOT_BE_EMPTY_STRING As Integer = 6
        Friend Const PDF_FILENAME_CANNOT_CONTAIN_INVALID_CHARACTERS As Integer = 7
        ''' <summary>
        ''' PERMISSION_DENIED_ERROR equals 70, the VB runtime error number for Permission denied.
        ''' PERMISSION_DENIED_ERROR_MESSAGE, 47, belongs to the message-code series instead.
        ''' </summary>
        Friend Const PERMISSION_DENIED_ERROR As Integer = 70
        Friend Const PERMISSION_DENIED_ERROR_MESSAGE As Integer = 47
        Friend Const ENGLISH As Integer = 1
        Friend Const MULTIPLE_CARDS_MUST_EXIST As Integer = 24
        Friend Const MATTERS_FILE_DOESNT_EXIT As Integer = 23
        ''' <summary>
        ''' Both are 0, so the two constants differ only by name and can't be told apart by value.
        ''' </summary>
        Friend Const CHECK_ACROBAT_IS_RUNNING As Integer = 0
        Friend Const ACROBAT_MUST_DIE As Integer = 0
        ''' <summary>
        ''' SEND_TYPE_FAX holds the same text as LEAP_FAX. ATTACHMENT_TYPE_PDF includes the dot and
        ''' is upper case, so an extension must be upper-cased first (".pdf" to ".PDF") for an
        ''' ordinal comparison to match.
        ''' </summary>
        Friend Const SEND_TYPE_FAX As String = "FAX"
        Friend Const ATTACHMENT_TYPE_PDF As String = ".PDF"
        Friend Const ATTACHMENT_TYPE_FAX As Integer = 0
        Friend Const ATTACHMENT_TYPE_EMAIL As Integer = 1

        ''' <summary>
        ''' Outcomes of checking the BODY bookmark: 0 when the bookmark is absent, 1 when it exists
        ''' but is empty.
        ''' </summary>
        Friend Const BODY_BOOKMARK_DOESNT_EXIST As Integer = 0
        Friend Const BODY_BOOKMARK_IS_EMPTY As Integer = 1

        Friend Const NO_ASK_FIELDS_IN_DOCUMENT As Integer = 4

        'Notification New Custom Error Codes for Apply Mapping
        Friend Const NO_DOCUMENT_CONTAINERS As Integer = 2
        ''' <summary>
        ''' This code and NO_DOCUMENT_CONTAINERS are both 2, as is FIELD_EXISTS_IN_MERGE_FILE, so
        ''' each is meaningful only in the operation that returns it.
        ''' </summary>
        Friend Const INSERT_FIELD_INVALID_INSERTION_POINT As Integer = 2

        Friend Const FIELD_DOESNT_EXIST_IN_MERGE_FILE As Integer = 1
        Friend Const FIELD_EXISTS_IN_MERGE_FILE As Integer = 2
        Friend Const BODY_BOOKMARK As String = "BODY"

        ''' <summary>
        ''' Small ordinals starting at 0 for container, field and file attributes.
        ''' CONTAINERS_FILE_DOESNT_EXIST, 3, is a status code placed inside the same run.
        ''' </summary>
        Friend Const CONTAINER_CODE_UNIQUE As Integer = 0
        Friend Const CONTAINER_DESCRIPTION As Integer = 1
        Friend Const CONTAINERS_FILE_DOESNT_EXIST As Integer = 3
        Friend Const FIELD_CODE As Integer = 0
        Friend Const FIELD_NAME As Integer = 1
        Friend Const FIELD_FORMAT As Integer = 2

        Friend Const FILE_NAME As Integer = 0
        Friend Const FILE_CODE As Integer = 1
        Friend Const FILE_ORDER As Integer = 2
        Friend Const FILE_DESCRIPTION As Integer = 3

        Friend Const FILE_TYPE As Integer = 4

        ''' <summary>
        ''' WM_CLOSE is the Win32 message that asks a window to close, and KEY_QUERY_VALUE is the
        ''' registry right for reading values. WM_CLOSE equals PROCESS_VM_READ (&amp;H10), but
        ''' window messages and access rights are unrelated number spaces.
        ''' </summary>
        Friend Const WM_CLOSE As Integer = &H10
        Friend Const KEY_QUERY_VALUE As Integer = &H1

        ''' <summary>
        ''' Literal message text, unlike the Integer codes above, so these can be shown or logged
        ''' directly.
        ''' </summary>
        Friend Const UNKNOWN_XML_NODE_COUNT As String = "Unknown XML node count"

        Friend Const DOCUMENT_DOESNT_EXIST As String = "The Document does not exist"
        Friend Const INVALID_INTERNAL_DOCUMENT_OBJECT_KEY As String = "The Key for the internal Document object could not be found"

        Friend Const APPLICATION_IS_NOTHING As String = "Object Word.Application Is Nothing"
        Friend Const DOCUMENT_IS_NOTHING As String = "Object oDocument Is Nothing"

        ''' <summary>
        ''' This value, ERROR_5941 and COMMAND_FAILED hold error numbers as strings, so they only
        ''' match an error number that has been converted to text.
        ''' </summary>
        Friend Const DOCUMENT_NOT_FOUND_ERROR_CODE As String = "1009"

        Friend Const PRECEDENT_XML_DOESNT_EXIST As String = "The Precedent XML does not exist"
        Friend Const UPDATE_XML_MESSAGE_DOESNT_EXIST As String = "The Update XML message does not exist"
        Friend Const OPEN_XML_MESSAGE_DOESNT_EXIST As String = "The Open XML message does not exist"
        ''' <summary>
        ''' Expected node counts for the full and short update message forms; 27 and 9 differ, so
        ''' the count alone tells the two forms apart.
        ''' </summary>
        Friend Const FULL_UPDATE_NODE_COUNT As Integer = 27
        Friend Const SHORT_UPDATE_NODE_COUNT As Integer = 9
        ''' <summary>
        ''' DOCUMENT_NATIVE_FORMAT, FORMAT_HTML and FORMAT_HTML_FILTERED equal wdFormatDocument,
        ''' wdFormatHTML and wdFormatFilteredHTML below (0, 8 and 10), so either name passes the
        ''' same number to Word.
        ''' </summary>
        Friend Const DOCUMENT_NATIVE_FORMAT As Integer = 0
        Friend Const DOCUMENT_MERGED As Integer = 2
        Friend Const FORMAT_HTML As Integer = 8
        Friend Const FORMAT_HTML_FILTERED As Integer = 10

        ''' <summary>
        ''' Upper-case tokens, including the underscore in E_MAIL, so text must have the same
        ''' spelling and case to match under an ordinal comparison.
        ''' </summary>
        Friend Const LEAP_OUTBOUND As String = "OUTBOUND"
        Friend Const LEAP_EMAIL As String = "E_MAIL"
        Friend Const LEAP_FAX As String = "FAX"
        Friend Const LEAP_CALCULATIONS As String = "CALCULATIONS"

        ''' <summary>
        ''' Bookmark names, written without spaces because Word bookmark names can't contain them.
        ''' </summary>
        Friend Const LEAP_CURSOR_START_POSITION As String = "LEAPCursorStartPosition"
        Friend Const LEAP_CURSOR_END_POSITION As String = "LEAPCursorEndPosition"

        ''' <summary>
        ''' XML names are case-sensitive, so these upper-case strings must match the element and
        ''' attribute names in the XML exactly.
        ''' </summary>
        Friend Const XML_ACTION As String = "ACTION"
        Friend Const XML_ACTION_HEADER As String = "BUILDATTACHMENTS"

        Friend Const XML_CODE_DOCUMENT As String = "CODE_DOCUMENT"
        Friend Const XML_VISIBLE_FIELD_CODES As String = "VISIBLEFIELDCODES"
        Friend Const XML_PATH_TO_IVIEW32 As String = "PATHTO_IVIEW32"
        Friend Const XML_LOCKED As String = "LOCKED"
        Friend Const XML_ATTACHMENT_CODE_DOCUMENT As String = "ATTACHMENT_CODE_DOCUMENT"
        Friend Const XML_ATTACHMENT_PATH As String = "ATTACHMENTPATH"
        Friend Const XML_ATTACHMENT_MERGE_PATH As String = "ATTACHMENTMERGEPATH"
        Friend Const XML_ATTACHMENT As String = "ATTACHMENT"

        Friend Const TEMPLATE_DOESNT_EXIST As String = "The Template does not exist"
        Friend Const MERGE_FILE_DOESNT_EXIST As String = "The Merge File does not Exist"
        Friend Const COULDNT_FIND_DOCUMENT As String = "The requested Document could not be found"
        Friend Const DOCUMENT_GUIDI_IS_NULL As String = "sDocumentGUID is NULL"
        ''' <summary>
        ''' Same numbers as DOCUMENT_PDF_INDIVIDUAL (1) and DOCUMENT_PDF_MERGED (2), so the two
        ''' pairs compare equal.
        ''' </summary>
        Friend Const MERGED_PDF_ATTACHMENT As Integer = 2
        Friend Const INDIVIDUAL_PDF_ATTACHMENT As Integer = 1

        ''' <summary>
        ''' Same value as CANT_PREVIEW_ATTACHMENT, 27.
        ''' </summary>
        Friend Const CANT_PREVIEW_ATTACHMENT_CODE As Integer = 27

        Friend Const UNKNOWN As String = "UNKNOWN"

        ''' <summary>
        ''' The fix-fields choice uses 1 and 2 rather than a Boolean, so a value of 0 matches
        ''' neither; the two queue constants below are simply named True and False.
        ''' </summary>
        Friend Const AUTOMATICALLY_FIX_FIELDS As Integer = 1
        Friend Const DO_NOT_AUTOMATICALLY_FIX_FIELDS As Integer = 2
        Friend Const LEAP_JOBS_IN_QUEUE As Boolean = True
        Friend Const NO_LEAP_JOBS_IN_QUEUE As Boolean = False

        Friend Const ERROR_5941 As String = "5941"
        Friend Const COMMAND_FAILED As String = "4198"
        Friend Const CHECK_IN_DOCUMENT As String = "Check_In_Document"

        Friend Const PRECEDENT_PREFIX_LENGTH As Integer = 10
        Friend Const PRECEDENT_CHANGE_FLAG_UPDATED As String = "UPDATE"
        Friend Const PRECEDENT_CHANGE_FLAG_NOT_UPDATED As String = "CANCEL"

        ''' <summary>
        ''' Reserved precedent filename, paired with the message code
        ''' PRECEDENT_FILENAME_CANT_BE_NAMED_NEW (37).
        ''' </summary>
        Friend Const INVALID_PRECEDENT_FILENAME As String = "NEW"

        ''' <summary>
        ''' Protection levels are held as the strings "1" and "2", each paired with its own password
        ''' constant. Comparing them with an Integer or a WordLockTypes value needs a conversion
        ''' first.
        ''' </summary>
        Friend Const DELETED_PROTECTION As String = "1"
        Friend Const DELETE_PASSWORD As String = "DELETE"

        Friend Const VIEW_LOCKED_PROTECTION As String = "2"
        Friend Const VIEW_PASSWORD As String = "VIEW"

        Friend Const MATTER_CLIENT_NAME As String = "Client_Name"

        Friend Const MATTER_TYPE_STATUS As Integer = 3

        Friend Const DOCUMENT_PDF_INDIVIDUAL As Integer = 1
        Friend Const DOCUMENT_PDF_MERGED As Integer = 2

        Friend Const USER_CANCELLED As String = "Cancelled"
        Friend Const USER_PROCEEDED As String = "Proceeded"

        Friend Const RUN_NAME_CHANGE_PERFORMED As Integer = 2

        Friend Const PAPER_ORIENTATION As Integer = 1
        ''' <summary>
        ''' 9 is the Windows paper-size code for A4.
        ''' </summary>
        Friend Const PAPER_SIZE_A4 As Integer = 9

        ''' <summary>
        ''' Upper-case bookmark names, in the same style as BODY_BOOKMARK.
        ''' </summary>
        Friend Const ENCLOSURES_BOOKMARK As String = "ENCLOSURES"
        Friend Const CARBONCOPY_BOOKMARK As String = "CC"

#End Region

#Region "Microsoft Word 2010 Constants"

        ''' <summary>
        ''' Copies of Word object-model enumeration values, so code can pass plain Integers to Word.
        ''' Values repeat because they come from different Word enumerations: wdStory and
        ''' wdEvenPagesHeaderStory are both 6, and the four wdExport options are all 0.
        ''' </summary>
        Friend Const wdAlertsNone As Integer = 0
        Friend Const wdCell As Integer = 12
        Friend Const wdCentimeters As Integer = 1
        Friend Const wdCharacter As Integer = 1
        Friend Const wdDoNotSaveChanges As Integer = 0
        Friend Const wdDialogFilePrint As Integer = 88
        Friend Const wdDialogFilePrintSetup As Integer = 97
        Friend Const wdDialogFileSaveAs As Integer = 84
        Friend Const wdEndOfRangeColumnNumber As Integer = 17
        Friend Const wdEnglishAUS As Integer = 3081
        Friend Const wdEvenPagesFooterStory As Integer = 8
        Friend Const wdEvenPagesHeaderStory As Integer = 6
        Friend Const wdExportAllDocument As Integer = 0
        Friend Const wdExportDocumentContent As Integer = 0
        Friend Const wdExportCreateNoBookmarks As Integer = 0
        Friend Const wdExportFormatPDF As Integer = 17
        Friend Const wdExportOptimizeForPrint As Integer = 0
        Friend Const wdFirstPageFooterStory As Integer = 11
        Friend Const wdFirstPageHeaderStory As Integer = 10
        Friend Const wdFormatDocument As Integer = 0
        Friend Const wdFormatDocumentDefault As Integer = 16
        Friend Const wdFormatFilteredHTML As Integer = 10
        Friend Const wdFormatHTML As Integer = 8
        Friend Const wdFormatXMLDocument As Integer = 12
        Friend Const wdFormLetters As Integer = 0
        Friend Const wdGoToBookmark As Integer = -1
        Friend Const wdGoToField As Integer = 7
        Friend Const wdKeyCategoryCommand As Integer = 1
        Friend Const wdKeyCategoryMacro As Integer = 2
        ''' <summary>
        ''' Modifier keys are bit values added to a key code, so Ctrl+Shift+F3 is 512 + 256 + 114 =
        ''' 882.
        ''' </summary>
        Friend Const wdKeyControl As Integer = 512
        Friend Const wdKeyF2 As Integer = 113
        Friend Const wdKeyF3 As Integer = 114
        Friend Const wdKeyShift As Integer = 256
        Friend Const wdMaximumNumberOfColumns As Integer = 18
        ''' <summary>
        ''' Comparison operators for IF merge fields, covering 0 to 7 with no gaps.
        ''' </summary>
        Friend Const wdMergeIfEqual As Integer = 0
        Friend Const wdMergeIfGreaterThan As Integer = 3
        Friend Const wdMergeIfGreaterThanOrEqual As Integer = 5
        Friend Const wdMergeIfIsBlank As Integer = 6
        Friend Const wdMergeIfIsNotBlank As Integer = 7
        Friend Const wdMergeIfLessThan As Integer = 2
        Friend Const wdMergeIfLessThanOrEqual As Integer = 4
        Friend Const wdMergeIfNotEqual As Integer = 1
        ''' <summary>
        ''' wdNoProtection and wdNotAMergeDocument both use -1 for "none". The wdProtectionType enum
        ''' also has a wdNoProtection member, but enum members need qualification, so the bare name
        ''' resolves to this constant.
        ''' </summary>
        Friend Const wdNoProtection As Integer = -1
        Friend Const wdNormalDocument As Integer = 0
        Friend Const wdNotAMergeDocument As Integer = -1
        Friend Const wdOpenFormatText As Integer = 4
        Friend Const wdPaneNone As Integer = 0
        Friend Const wdPrimaryFooterStory As Integer = 9
        Friend Const wdPrimaryHeaderStory As Integer = 7
        Friend Const wdPropertyAuthor As Integer = 3
        Friend Const wdPropertyCompany As Integer = 21
        Friend Const wdRed As Integer = 6
        Friend Const wdReplaceAll As Integer = 2
        Friend Const wdReplaceNone As Integer = 0
        Friend Const wdReplaceOne As Integer = 1
        Friend Const wdSendToPrinter As Integer = 1
        Friend Const wdStartOfRangeColumnNumber As Integer = 16
        Friend Const wdStatisticCharacters As Integer = 3
        Friend Const wdStatisticCharactersWithSpaces As Integer = 5
        Friend Const wdStatisticLines As Integer = 1
        Friend Const wdStatisticPages As Integer = 2
        Friend Const wdStatisticParagraphs As Integer = 4
        Friend Const wdStatisticWords As Integer = 0
        Friend Const wdStory As Integer = 6
        Friend Const wdWord2013 As Integer = 15
        Friend Const wdWithInTable As Integer = 12

#End Region

    End Module

    ''' <summary>
    ''' No explicit values, so the members are 0 to 4 in declaration order. Inserting a member
    ''' shifts every later value, which matters wherever these numbers are stored or compared as
    ''' Integers.
    ''' </summary>
    Friend Enum WordEmailTypes

        Attachment
        PDF
        Content
        Body
        Link

    End Enum

    ''' <summary>
    ''' Mostly Word field type numbers, but the last five members are border, line-style and
    ''' header/footer values. Because .NET allows duplicate enum values, wdBorderTop equals
    ''' wdFieldEmpty (-1), wdLineStyleDashSmallGap equals wdFieldRef (3) and wdLineStyleSingle
    ''' equals wdHeaderFooterPrimary (1). Converting such a number back to a name may therefore
    ''' return either member.
    ''' </summary>
    Friend Enum WordFieldTypes
        wdFieldAddin = 81
        wdFieldAddressBlock = 93
        wdFieldAdvance = 84
        wdFieldAsk = 38
        wdFieldAuthor = 17
        wdFieldAutoNum = 54
        wdFieldAutoNumLegal = 53
        wdFieldAutoNumOutline = 52
        wdFieldAutoText = 79
        wdFieldAutoTextList = 89
        wdFieldBarCode = 63
        wdFieldBidiOutline = 92
        wdFieldComments = 19
        wdFieldCompare = 80
        wdFieldCreateDate = 21
        wdFieldData = 40
        wdFieldDatabase = 78
        wdFieldDate = 31
        wdFieldDDE = 45
        wdFieldDDEAuto = 46
        wdFieldDocProperty = 85
        wdFieldDocVariable = 64
        wdFieldEditTime = 25
        wdFieldEmbed = 58
        wdFieldEmpty = -1
        wdFieldExpression = 34
        wdFieldFileName = 29
        wdFieldFileSize = 69
        wdFieldFillIn = 39
        wdFieldFootnoteRef = 5
        wdFieldFormCheckBox = 71
        wdFieldFormDropDown = 83
        wdFieldFormTextInput = 70
        wdFieldFormula = 49
        wdFieldGlossary = 47
        wdFieldGoToButton = 50
        wdFieldGreetingLine = 94
        wdFieldHTMLActiveX = 91
        wdFieldHyperlink = 88
        wdFieldIf = 7
        wdFieldImport = 55
        wdFieldInclude = 36
        wdFieldIncludePicture = 67
        wdFieldIncludeText = 68
        wdFieldIndex = 8
        wdFieldIndexEntry = 4
        wdFieldInfo = 14
        wdFieldKeyWord = 18
        wdFieldLastSavedBy = 20
        wdFieldLink = 56
        wdFieldListNum = 90
        wdFieldMacroButton = 51
        wdFieldMergeField = 59
        wdFieldMergeRec = 44
        wdFieldMergeSeq = 75
        wdFieldNext = 41
        wdFieldNextIf = 42
        wdFieldNoteRef = 72
        wdFieldNumChars = 28
        wdFieldNumPages = 26
        wdFieldNumWords = 27
        wdFieldOCX = 87
        wdFieldPage = 33
        wdFieldPageRef = 37
        wdFieldPrint = 48
        wdFieldPrintDate = 23
        wdFieldPrivate = 77
        wdFieldQuote = 35
        wdFieldRef = 3
        wdFieldRefDoc = 11
        wdFieldRevisionNum = 24
        wdFieldSaveDate = 22
        wdFieldSection = 65
        wdFieldSectionPages = 66
        wdFieldSequence = 12
        wdFieldSet = 6
        wdFieldShape = 95
        wdFieldSkipIf = 43
        wdFieldStyleRef = 10
        wdFieldSubject = 16
        wdFieldSubscriber = 82
        wdFieldSymbol = 57
        wdFieldTemplate = 30
        wdFieldTime = 32
        wdFieldTitle = 15
        wdFieldTOA = 73
        wdFieldTOAEntry = 74
        wdFieldTOC = 13
        wdFieldTOCEntry = 9
        wdFieldUserAddress = 62
        wdFieldUserInitials = 61
        wdFieldUserName = 60
        wdFieldBibliography = 97
        wdFieldCitation = 96
        wdBorderHorizontal = -5
        wdBorderTop = -1
        wdLineStyleDashSmallGap = 3
        wdLineStyleSingle = 1
        wdHeaderFooterPrimary = 1
    End Enum

    ''' <summary>
    ''' Unlocked is an alias of None (0), so the two names compare equal and ToString may return
    ''' either; 1 to 4 are the distinct lock states.
    ''' </summary>
    Public Enum WordLockTypes
        None = 0
        DeletedDocument = 1
        LockedForEditing = 2
        ViewDocument = 3
        LockedExternally = 4
        Unlocked = None
    End Enum

    ''' <summary>
    ''' None and wdFormatDocument are both 0, so a value of 0 can't tell "no format chosen" from
    ''' Word's document format. The other members carry Word save-format numbers, for example 17 for
    ''' PDF.
    ''' </summary>
    Public Enum WordSaveFormat
        None = 0
        wdFormatXMLDocument = 12
        wdFormatDocumentDefault = 16
        wdFormatDocument = 0
        wdFormatPDF = 17
        wdFormatFilteredHTML = 10
    End Enum

    ''' <summary>
    ''' Word view numbers; only 1, 3 and 7 have names, so casting any other Integer gives an unnamed
    ''' value.
    ''' </summary>
    Public Enum WordViewType
        wdNormalView = 1
        wdPrintView = 3
        wdReadingView = 7
    End Enum

    ''' <summary>
    ''' Word document protection types, where -1 means unprotected and 0 allows only revisions, so 0
    ''' is not the "none" value in this enum.
    ''' </summary>
    Friend Enum wdProtectionType
        wdAllowOnlyComments = 1
        wdAllowOnlyFormFields = 2
        wdAllowOnlyReading = 3
        wdAllowOnlyRevisions = 0
        wdNoProtection = -1
    End Enum

End Namespace
