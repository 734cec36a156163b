' Holds the add-in's shared constants and a few shared read-write values: document-variable names,
' date and time patterns, numeric result codes, status messages, XPath roots and namespace URIs
' for custom XML parts, and default font and colour objects. Members of a module can be used
' anywhere in the project without qualification. Friend members are visible only inside this
' assembly, while the Public ones can be used outside it. The three values at the end are fields,
' not constants, so any caller can replace them and every later reader sees the new value.
Imports System.Drawing

Public Module DeclarationConstants


#Region "Api Declarations"

    ''' <summary>
    ''' 13 is the character code of a carriage return.
    ''' </summary>
    Friend Const ASCII_CODE As Integer = 13

#End Region

#Region "Constants"
    Public Const DEFAULT_SAVE_TO_MATTER_TEXT As String = "Save to Matter"
    Friend Const DOCUMENT_CREATED As String = "CREATED"
    Friend Const FILE_EXT_XML As String = ".xml"
    ''' <summary>
    ''' The pattern has no separators and produces 21 digits, with seven of them for fractions of a
    ''' second, so stamps compare as text in time order.
    ''' </summary>
    Friend Const FILE_FOLDER_DATE_STAMP_FORMAT As String = "yyyyMMddHHmmssfffffff" '24 hour version of "yyyyMMddhhmmssfffffff"
    ''' <summary>
    ''' This is the only constant here without an As clause, so its type is inferred from the
    ''' literal as String.
    ''' </summary>
    Friend Const LEAP_IS_USING_NEW_FIELDS = "LEAPIsUsingNewFields"
    Friend Const LEAP_CODE_UNIQUE_VARIABLE_NAME As String = "LEAPUniqueCode"
    Friend Const LEAP_FIRM_CODE As String = "LEAPFirmCode"
    Friend Const LEAP_IS_PRECEDENT As String = "LEAPIsPrecedent"
    Friend Const LEAP_TEMP_PATH As String = "LEAPTempPath"
    Friend Const LEAP_DEFAULT_TABLE_VARIABLE_NAME As String = "LEAPDefaultTable"
    Friend Const LEAP_DATE_FORMAT As String = "dd/MM/yyyy"
    ''' <summary>
    ''' The US and CA patterns are both month-first with no zero padding, while the default and UK
    ''' patterns are day-first with two-digit day and month.
    ''' </summary>
    Friend Const LEAP_DATE_FORMAT_US As String = "M/d/yyyy"
    Friend Const LEAP_DATE_FORMAT_CA As String = "M/d/yyyy"
    Friend Const LEAP_DATE_FORMAT_UK As String = "dd/MM/yyyy"
    ''' <summary>
    ''' Numeric result codes 44, 45 and 46 must stay distinct from each other.
    ''' </summary>
    Friend Const LEAP_DIDNT_RETURN_EXPECTED_ATTACHMENTS As Integer = 44
    Friend Const LEAP_DIDNT_WRITE_ATTACHMENT_MERGE_FILE_TO_DISK As Integer = 46
    Friend Const LEAP_DIDNT_WRITE_ATTACHMENT_TO_DISK As Integer = 45
    Friend Const LEAP_GUID As String = "LEAP_GUID"
    Friend Const LEAP_LOG_NAME As String = "Contoso Practice Systems Event Log"
    Friend Const LEAP_NO As String = "NO"
    Friend Const LEAP_NULL As String = "NULL"
    Friend Const LEAP_PDF_PASSWORD As String = "<PDF_PASSWORD>"
    Friend Const LEAP_TIME_FORMAT As String = "HH:mm:ss"
    Friend Const LEAP_TOOLTIP_DELAY As Integer = 20000
    Friend Const LEAP_YES As String = "YES"
    ''' <summary>
    ''' The prefix is three characters long, and the period is part of it.
    ''' </summary>
    Friend Const LEAP_JSON_FIELD_PREFIX As String = "JS."
    ''' <summary>
    ''' These four integers equal the Office command-bar enumeration members they are named after,
    ''' so code can pass plain numbers instead of the interop enums.
    ''' </summary>
    Friend Const msoButtonCaption As Integer = 2
    Friend Const msoButtonIconAndCaption As Integer = 3
    Friend Const msoBarTop As Integer = 1
    Friend Const msoControlButton As Integer = 1
    ''' <summary>
    ''' Used to indicate the doc type of a form to print.
    ''' </summary>
    Friend Const PRINT_A_FORM_DOCUMENT_TYPE As String = "ofmx"
    ''' <summary>
    ''' The path includes the full hive name, the form taken by Registry.GetValue and SetValue.
    ''' </summary>
    Friend Const REG_PATH_LEAP_LOCAL_MACHINE As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Contoso Practice Systems"
    ''' <summary>
    ''' Each status message ends with a tab character, and any code that compares against these
    ''' strings must include it.
    ''' </summary>
    Friend Const STATUS_MESSAGE_DOCUMENT_OPEN As String = "Opening Document. Please Wait ..." & ChrW(9)
    Friend Const STATUS_MESSAGE_DOCUMENT_UPDATING As String = "Updating Document. Please Wait ..." & ChrW(9)
    Friend Const STATUS_MESSAGE_WORKBOOK_OPEN As String = "Opening Workbook. Please Wait ..." & ChrW(9)
    Friend Const STATUS_MESSAGE_WORKBOOK_UPDATING As String = "Updating Document. Please Wait ..." & ChrW(9)
    Friend Const WORD_FILE_EXTENSION_DOT_DOC As String = ".DOC"
    Friend Const WORD_FILE_EXTENSION_DOT_DOCX As String = ".DOCX"

    'Custom Parts - Xpaths

    Friend Const LEAPWORDCUSTOMPART_ROOT_XPATH As String = "/ns0:LEAPWordCustomPart[1]"
    ''' <summary>
    ''' Each root XPath selects the first root element under prefix ns0, so that prefix must be
    ''' mapped to the matching namespace URI from the list below before the query runs.
    ''' </summary>
    Friend Const QUABETIXCUSTOMPART_ROOT_XPATH As String = "/ns0:QuabeTix[1]"
    Friend Const LEAPWORDAPPCUSTOMPART_ROOT_XPATH As String = "/ns0:TalveRexumentData[1]"

    ''' <summary>
    ''' The table id is stored as text, not as a number.
    ''' </summary>
    Friend Const CUSTOM_FIELD_TABLE_ID As String = "-4"

    Friend Const ACCOUNTING_DATA_TYPE As String = "Accounting_Data"
    Friend Const LEAP_DATA_TYPE_ARRAY As String = "Array"
    Friend Const LEAP_DATA_TYPE_OBJECT As String = "Object"

    'Display an error if vbError display Unexpected Error
    '1. Application is Busy
    '2. The File appears to be corrupt

    'Custom Parts - Name Space

    Friend Const WINDOW_STATE_MINIMIZED As Integer = 2
    Friend Const APPLICATION_BUSY As Long = -2147417846
    Friend Const APPLICATION_BUSY_MESSAGE As String = "The message filter indicated that the application is busy."
    Friend Const FILE_APPEARS_TO_BE_CORRUPTED As Long = -2146822496
    Friend Const LEAP_ACCOUNTING_DATA_CUSTOMXMLPART_NAMESPACE_PREFIX As String = "http://LEAPAccountingData.com"
    ''' <summary>
    ''' This namespace is Public, unlike the other part namespaces, so it can be reached from
    ''' outside the assembly.
    ''' </summary>
    Public Const LEAP_WORD_CUSTOMXMLPART As String = "http://LEAPWordCustomPart.com"
    Friend Const LEAP_MACROFIELDS_CUSTOMXMLPART As String = "http://QuabeTix.com"
    Friend Const LEAP_WORDAPP_CUSTOMXMLPART As String = "http://TalveRexumentData.com"
    Friend Const LEAP_SIGNATURES_CUSTOMXMLPART As String = "http://LEAPSignatures.com"
    Friend Const CORTO_PROMPT_RUNNER_CUSTOMXMLPART As String = "http://CortoPromptRunner.com"
    Friend Const LEAP_PROTECT_PASSWORD As String = "<PROTECT_PASSWORD>"


    'Set the colour to recreate the record gray
    Friend LEAP_GRAY As Color = Color.FromArgb(240, 240, 240)

    'Word UNDERLINED FONT String (RTF)
    Friend LEAP_RTF_UNDERLINED As Object = New Font("", 8, FontStyle.Underline)
    'Word REGULAR FONT String (RTF)
    Friend LEAP_RTF_REGULAR As Object = New Font("", 8, FontStyle.Regular)

#End Region

End Module
