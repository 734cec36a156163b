Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml
Imports System.Xml.Linq
Imports HtmlAgilityPack
Imports ElriZa.Content.Interop
Imports ElriZa.Content.Models
Imports ElriZa.Services
Imports ElriZa.Services.BookmarkField
Imports ElriZa.Services.Communication
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Contracts.PipeCommunication
Imports ElriZa.Services.DI
Imports ElriZa.Services.Events
Imports ElriZa.Services.Extensions
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Utilities
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.Tools
Imports BrilaTro.WordContentControls
Imports BrilaTro.WordCustomPart
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization
Imports WordUpdateDocument

''' <summary>
''' Object that represents a document either opened within the Word Automation session or one that 
''' is yet to be opened
''' </summary>
Public Class TalveRexument

    Private _SignatureTables As List(Of ILEAPTable) = Nothing
    Private ReadOnly _tokenService As ITokenService
    Private ReadOnly _logger As ILogger

    Property SignatureTables() As List(Of ILEAPTable)
        Get
            Return _SignatureTables
        End Get
        Set(ByVal value As List(Of ILEAPTable))
            _SignatureTables = value
        End Set
    End Property

    Private m_SignatureColorVisible As WdColor = WdColor.wdColorRed
    Private m_SignatureColorHidden As WdColor = WdColor.wdColorWhite
    ''' <summary>
    ''' Matches names that end in "sig_place" or in "sig_" plus underscore-separated parts plus
    ''' "place". For example "Party_sig_place" and "Party_sig_2_place" match, but
    ''' "sig_placeholder" does not. The pattern is anchored at the end only.
    ''' </summary>
    Private m_SignatureSuffixRegex As String = "(sig_([a-zA-Z0-9]+_+)*place)$"

    Public ReadOnly Property LEAPAuthToken() As String
        Get
            Return _tokenService.CurrentToken?.AuthToken
        End Get
    End Property

    ''' <summary>
    ''' Property used to track if Document has Invoice Table and is integrated with some third party billing application
    ''' </summary>
    Property IsThirdPartyAppIntegrated() As Boolean = False

    ''' <summary>
    ''' Whenever the Accounting data is read or the accounting data file is loaded then
    ''' the path is stored in the XmlData property
    ''' </summary>
    Property AccountingXmlData() As XElement = Nothing

    ''' <summary>
    ''' Used to track when document is WB RapidPay HTML document
    ''' </summary>
    Property IsUsingHTMLRapidPayReference() As Boolean = False

    Property IsWordBill As Boolean

    Property IsInvoice As Boolean

    Property IsAccountingDocument As Boolean

    Property AttachVBATemplate As Boolean

    ''' <summary>
    ''' When false, merge method will not fire
    ''' </summary>
    Property DocumentNotMerged() As Boolean = False

    ''' <summary>
    ''' Property that indicates a matter is either billable or non-billable.
    ''' Used for building of SessionId recording billable time with MTR
    ''' </summary>
    Property IsBillable() As Boolean = True

    Property allowsAutoTimeDetection As Boolean

    ''' <summary>
    ''' Enumerate the no of autotext entries in normal.dotm for the AutoText QAT (In Word Helper)
    ''' </summary>
    Property AutoTextEntries As Integer?

    ''' <summary>
    ''' Returns whether a document already has Word or Office Add-ins
    ''' attached
    ''' </summary>
    ''' <value>Boolean</value>
    Property IsWordAppAttached() As Boolean = False

    Property IsOfficeAddInsAttached() As Boolean = False

    ''' <summary>
    ''' Returns the state of e-signature field visibility for a given document.
    ''' Information is unavailable on FileOpen/DocumentOpen event (Unless a post
    ''' open call is made to Word app or there was a Word->LEAP value update at the document level
    ''' that can be picked up by this variable.
    ''' If Word App is connected client side, information may be available at the Word app level (LEAP Insert body bookmark event)
    ''' In this event we rely on Word app and the API to return a value to this variable
    ''' </summary>
    Property IsESignatureFieldsVisible() As Boolean = False

    ''' <summary>
    ''' Indicates whether we should attempt to show signatures after an
    ''' update request.  Expected documents are those that have visible
    ''' e signatures fields at the time the document is closed
    ''' </summary>
    Property ShowESignaturesAfterUpdate() As Boolean = False


    Property SessionId As String

    Public Property PrecedentName As String

    Public Property PrecedentCode As String

    Public Property FirmName As String

    Public Property DateOpened As Date?

    Property CardId As String

    ''' <summary>
    ''' Used to bypass field check and paste document contents into blank page and fire merge for Word application
    ''' </summary>
    Property PasteIntoContainerThenMerge() As Boolean = False

    ''' <summary>
    ''' The temporary json data
    ''' </summary>
    Property ApplyContainerTempData() As JObject = Nothing

    ''' <summary>
    ''' The json bookmark content data
    ''' </summary>
    Property ApplyContainerBookmarkContentData() As JObject = Nothing

    Property UserFullName As String

    ''' <summary>
    ''' Stores the email value returned my MTR for use in cases where LEAP Login is not used or unavailable
    ''' </summary>
    Property Email As String

    Property DocumentId As String

    Public Property MultiplePrintXml As XElement

    Public Property MatterTypeId As String

    Public Property State As String


    Property IsAutoSave As Boolean


    ''' <summary>
    ''' All the conditional fields here.
    ''' Also there is a behaviour of replacing
    ''' the value of the duplicate key which comes
    ''' in a particular order
    ''' </summary>
    Property IfFields() As ObjectListDictionary = New ObjectListDictionary

    Property IsRenraRiaDocument As Boolean = False

    Property UseRenraRiaServices As Boolean = False

    Property ConditionalFieldViewManager As IConditionalFieldViewManager = New ConditionalFieldViewManager

    Property InvoiceId As String

    Property TimeTrackerOverride As Boolean = False

    Property UsedByPrecedentId As String = String.Empty

    Property UsedByPrecedentName As String = String.Empty

    Property PrecedentClass As String = String.Empty

    Property DocumentVersionId As String = String.Empty

    Property TOTP As String = String.Empty

    Private _IsTimeRecordedMatter As Boolean?

    Public Property TimeRecordedMatter As Boolean
        Get
            If Not _IsTimeRecordedMatter.HasValue Then
                ' The flag is fetched once and cached. An empty matter gives False without a
                ' lookup, and the setter overrides the cached value.
                _IsTimeRecordedMatter = IIf(Not MatterGUID = Guid.Empty, TimeTracking.GetTimeRecordedMatterFlag(MatterGUID), False)
            End If
            Return _IsTimeRecordedMatter.Value
        End Get
        Set(ByVal value As Boolean)
            _IsTimeRecordedMatter = value
        End Set
    End Property

    Property StaffGUID As Guid

    Property AdvancedActivityProperties As AutoTimeOverrides = Nothing

    Public Function GetTalveRexumentInfo() As TalveRexumentInfo
        Dim oInfo As New TalveRexumentInfo
        With oInfo
            .DefaultTableId = DefaultTableId
            .DefaultTableOrder = DefaultTableOrder
            .DefaultPersonInstance = DefaultPersonInstance
            ' An empty matter is sent as an empty string, not as an all-zero GUID.
            .MatterId = IIf(MatterGUID = Guid.Empty, String.Empty, MatterGUID.ToString)
            .WordDocument = CType(WordDocument, Document)
            .Region = My.AutomationSettings.LEAPServerLocation.ToString.ToLower
            .FirmId = My.AutomationSettings.FirmGUID.ToString
            .IsPrecedent = IsPrecedent
            .CurrencyCode = My.AutomationSettings.CurrencyCode
            .Origin = Origin
            .UserServer = My.UserInformation.UserInformation.GetUserServerString
            .SessionId = SessionId
            .InternalGuid = InternalGUID.ToString
            .CardId = CardId
            .DocumentId = DocumentId
            .PrecedentId = PrecedentId
            .OriginatingPrecedentId = OriginatingPrecedentId
            .MatterTypeId = MatterTypeId
            .State = State
            ' Lets code holding the info object call back into this document for paste, close
            ' and version saves.
            .AutomationActionHandler = AddressOf PerformAction
            .UserId = My.UserInformation.UserInformation.UserGUID.ToString
            .LeapLockedDocument = LeapLockedDocument
            .LEAPProtectPassword = LEAPProtectPassword
            .IfFields = IfFields
            .ConditionalFieldViewManager = ConditionalFieldViewManager
            .FolderId = FolderId
            .Name = Name
            .CodeUnique = CodeUnique
            .CallBack = CallBack
            .IsRenraRiaDocument = IsRenraRiaDocument
            .InvoiceId = InvoiceId
            .UseRenraRiaServices = UseRenraRiaServices
            .WordStyleId = WordStyleId
            .DocumentCreationDate = DocumentCreationDate
            .UsedByPrecedentId = UsedByPrecedentId
            .UsedByPrecedentName = UsedByPrecedentName
            .PrecedentClass = PrecedentClass
            .DocumentVersionId = DocumentVersionId
            .TOTP = TOTP
        End With
        Return oInfo
    End Function

    Public Sub PerformAction(automationAction As AutomationActions)
        Select Case automationAction
            Case AutomationActions.PasteWithFields
                Word.PasteWithFieldsSendUpdateRequest()
            Case AutomationActions.CloseDocument
                CloseDocument()
            Case AutomationActions.SaveDocumentVersion
                Try
                    ' The flag is cleared only for the length of this save, so the save keeps
                    ' the current version id. Finally restores it even if the save throws.
                    m_GenerateNewDocumentVersionId = False
                    SaveDocumentVersion()
                Finally
                    m_GenerateNewDocumentVersionId = True
                End Try
        End Select
    End Sub

    Public Sub CountAutoTextEntries()
        Try
            If Me.WordDocument IsNot Nothing Then
                ' Counts the entries in the Normal template, not in this document.
                AutoTextEntries = Word.WordApplication.NormalTemplate.AutoTextEntries.Count
                _logger.Debug($"Number of AutoTextEntries in Normal.dotm on initialise is {AutoTextEntries}")
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
        End Try
    End Sub

    Private m_oAction As ElriZaActions = ElriZaActions.Unknown
    Private m_bForceBodyBookmark As Boolean

    Property IsDocx As Boolean = False

    Property ListMergeFields As List(Of MergeField) = New List(Of MergeField)

    Property Source As LEAPSource = LEAPSource.NordeDor

    ReadOnly Property LEAPWordAppPart As CustomXMLPart
        Get
            Try
                ' This finds or creates the part. The first read on a document without the
                ' part adds an empty one. After an error the getter returns Nothing.
                For Each oCustomXMLPart In WordDocument.CustomXMLParts
                    If oCustomXMLPart.BuiltIn = False AndAlso oCustomXMLPart.NamespaceURI = "http://TalveRexumentData.com" Then
                        Return CType(oCustomXMLPart, CustomXMLPart)
                    End If
                Next

                Return WordDocument.CustomXMLParts.Add(String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><TalveRexumentData xmlns=""{0}""></TalveRexumentData>", "http://TalveRexumentData.com"))
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Get
    End Property

    ReadOnly Property LEAPWordCustomPart As CustomXMLPart
        Get
            Try
                For Each oCustomXMLPart In WordDocument.CustomXMLParts
                    If oCustomXMLPart.BuiltIn = False AndAlso oCustomXMLPart.NamespaceURI = "http://LEAPWordCustomPart.com" Then
                        Return CType(oCustomXMLPart, CustomXMLPart)
                    End If
                Next

                Return WordDocument.CustomXMLParts.Add(String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><LEAPWordCustomPart xmlns=""{0}""></LEAPWordCustomPart>", "http://LEAPWordCustomPart.com"))
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Get
    End Property

    ReadOnly Property QuabeTixCustomPart As CustomXMLPart
        Get
            Try
                For Each oCustomXMLPart In WordDocument.CustomXMLParts
                    If oCustomXMLPart.BuiltIn = False AndAlso oCustomXMLPart.NamespaceURI = "http://QuabeTix.com" Then
                        Return CType(oCustomXMLPart, CustomXMLPart)
                    End If
                Next

                Return WordDocument.CustomXMLParts.Add(String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><QuabeTix xmlns=""{0}""></QuabeTix>", "http://QuabeTix.com"))
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Get
    End Property

    Public Property CustomElementsDictionary As New Dictionary(Of String, String)

    ReadOnly Property DocumentFieldsCustomPart As CustomXMLPart
        Get
            Try
                For Each oCustomXMLPart In WordDocument.CustomXMLParts
                    If oCustomXMLPart.BuiltIn = False AndAlso oCustomXMLPart.NamespaceURI = "http://TalveRexumentFields.com" Then
                        Return CType(oCustomXMLPart, CustomXMLPart)
                    End If
                Next

                Return WordDocument.CustomXMLParts.Add("<?xml version=""1.0"" encoding=""utf-8"" ?><AlbeRels xmlns=""http://TalveRexumentFields.com""></AlbeRels>")
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Get
    End Property

    ReadOnly Property SignatureFieldsCustomPart As CustomXMLPart
        Get
            Try
                For Each oCustomXMLPart In WordDocument.CustomXMLParts
                    If oCustomXMLPart.BuiltIn = False AndAlso oCustomXMLPart.NamespaceURI = "http://LEAPSignatures.com" Then
                        Return CType(oCustomXMLPart, CustomXMLPart)
                    End If
                Next

                ' Like the other part getters, reading this property can add a part to the
                ' document.
                Return WordDocument.CustomXMLParts.Add("<?xml version=""1.0"" encoding=""utf-8"" ?><LEAPSignatures xmlns=""http://LEAPSignatures.com""></LEAPSignatures>")
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Get
    End Property

#Region " Document Accounting Custom XML Part "
    ReadOnly Property DocumentAccountingCustomPart As CustomXMLPart
        Get
            Try
                'Try to get the existing part
                For Each oCustomXMLPart In WordDocument.CustomXMLParts
                    If oCustomXMLPart.BuiltIn = False AndAlso oCustomXMLPart.NamespaceURI = "http://LEAPAccountingData.com" Then
                        Return CType(oCustomXMLPart, CustomXMLPart)
                    End If
                Next

                'Otherwise return a new custom xml part
                Return WordDocument.CustomXMLParts.Add("<?xml version=""1.0"" encoding=""utf-8"" ?><AlbeRels xmlns=""http://LEAPAccountingData.com""></AlbeRels>")
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Get
    End Property
#End Region

    Property MatterData As MatterData

    Property Action() As ElriZaActions
        Get
            'Return the action to perform
            Return m_oAction
        End Get
        Set(ByVal Value As ElriZaActions)
            ' Each action also sets its matching lock type and protection. A view or deleted
            ' document also gets its password here.
            m_oAction = Value

            'Set associated settings.
            Select Case m_oAction
                Case ElriZaActions.LockForEditing
                    Me.LockType = WordLockTypes.LockedForEditing
                    Me.ProtectionType = OfficeApplications.Word.wdProtectionType.wdAllowOnlyFormFields

                Case ElriZaActions.ViewDocument
                    Me.LockType = WordLockTypes.ViewDocument
                    Me.LEAPProtectPassword = "VIEW"
                    Me.ProtectionType = OfficeApplications.Word.wdProtectionType.wdAllowOnlyFormFields

                Case ElriZaActions.DeletedDocument
                    Me.LockType = WordLockTypes.DeletedDocument
                    Me.LEAPProtectPassword = "DELETE"
                    Me.ProtectionType = OfficeApplications.Word.wdProtectionType.wdAllowOnlyReading
            End Select
        End Set
    End Property

    Public Sub SetLockedForEditing()
        Me.LockType = WordLockTypes.LockedForEditing
        Me.ProtectionType = OfficeApplications.Word.wdProtectionType.wdAllowOnlyFormFields
    End Sub

    Property NewMatterGUID As Guid = Guid.Empty

    Property SavingLinkCopy() As Boolean = False
    Property CallBack As XElement = Nothing
    Property ActiveWindowFieldCodes As Boolean = False
    Property ApplicationCloseInProgress As Boolean = False
    Property AskQuestions As Boolean = False
    Property LeapLockedDocument As Boolean = False

    Property WordStyleId As String

    Property DocumentCreationDate As DateTime

    Private m_oAttachedTemplate As FileInfo
    Public ReadOnly Property AttachedTemplate() As FileInfo
        Get
            Return Me.m_oAttachedTemplate
        End Get
    End Property

    ''' <summary>
    ''' Whether or not the document is checked out automatically once opened
    ''' </summary>
    Property AutoCheckOut As Boolean = False

    ''' <summary>
    ''' The number of field placeholders in the Word document that are auto filled with data from LEAP.
    ''' These are the fields that ask the user questions (Asks and Fillins).
    ''' </summary>
    Public ReadOnly Property AutoFieldCount() As Integer
        Get
            EnsureDocumentFieldsEnumerated()

            'Enumerate all the fields (Asks and Fillins) in the Word document.
            If IsNothing(Me.DocumentFields) OrElse Me.DocumentFields.Count = 0 Then
                Return 0
            End If

            Return (From oRecord In Me.DocumentFields Where oRecord.Type = WordFieldTypes.wdFieldAsk Or oRecord.Type = WordFieldTypes.wdFieldFillIn Select oRecord).Count
        End Get
    End Property

    Public ReadOnly Property MergeFieldsAndAutoFieldsCount() As Integer
        Get
            EnsureDocumentFieldsEnumerated()

            ' Enumerate all the fields (MergeFields, Asks and Fillins) in the Word document.
            If IsNothing(Me.DocumentFields) OrElse Me.DocumentFields.Count = 0 Then
                Return 0
            End If

            Return (From oRecord In Me.DocumentFields Where oRecord.Type = WordFieldTypes.wdFieldMergeField Or oRecord.Type = WordFieldTypes.wdFieldAsk Or oRecord.Type = WordFieldTypes.wdFieldFillIn Select oRecord).Count

        End Get
    End Property

    Private ReadOnly Property DocVariableFields As List(Of TalveRexumentField)
        Get
            EnsureDocumentFieldsEnumerated()
            Dim oDocVariables = (From oRecord In Me.DocumentFields Where oRecord.Type = WordFieldTypes.wdFieldDocVariable Select oRecord).ToList()
            Return oDocVariables
        End Get
    End Property

    ''' <summary>
    ''' Gets JavaScript doc variables from Word document fields
    ''' </summary>
    Public ReadOnly Property JSDocVariables As List(Of String)
        Get
            ' Duplicates are removed and names keep the order in which they were first seen.
            Dim uniqueDocVars As New List(Of String)
            For Each docVarField In DocVariableFields
                Dim stringCode As String = docVarField.Field.Code.Text
                Dim varName As String = ExtractJSDocVarName(stringCode)
                If varName <> String.Empty Then
                    If Not uniqueDocVars.Contains(varName) Then
                        uniqueDocVars.Add(varName)
                    End If
                End If
            Next
            Return uniqueDocVars
        End Get
    End Property

    Private Function ExtractJSDocVarName(code As String) As String
        If code.Contains("JS.") Then
            Try
                Dim start = code.IndexOf("JS.")
                Dim lastIndex = code.IndexOf(" ", start)
                ' "JS." must appear after position 0 and be followed by a space. For example,
                ' the code " DOCVARIABLE JS.Client.Name \* MERGEFORMAT" gives
                ' "JS.Client.Name". A code with no space after the name gives an empty string.
                If start > 0 AndAlso lastIndex > 0 AndAlso lastIndex > start Then
                    Return code.Substring(start, lastIndex - start)
                Else
                    Return String.Empty
                End If
            Catch ex As Exception
                _logger.[Error](ex, Nothing)
                Return String.Empty
            End Try
        Else
            Return String.Empty
        End If
    End Function

    Public ReadOnly Property MergeFieldCount() As Integer
        Get
            EnsureDocumentFieldsEnumerated()

            ' Enumerate all the merge fields in the Word document.
            If IsNothing(Me.DocumentFields) OrElse Me.DocumentFields.Count = 0 Then
                Return 0
            End If

            Return (From oRecord In Me.DocumentFields Where oRecord.Type = WordFieldTypes.wdFieldMergeField Select oRecord).Count

        End Get
    End Property

    ''' <summary>
    ''' Whether or not the document is automatically being closed or the contents are
    ''' being pasted into a container and merged, in either of these cases we do not
    ''' want to fire the FileXXXX events
    ''' </summary>
    Public ReadOnly Property ClosingOrPasting As Boolean
        Get
            ' Closing, cancelling and paste-then-merge all suppress the FileXXXX events.
            Dim bClosingOrPasting As Boolean = False

            If (m_oAction = ElriZaActions.CloseDocument Or m_oAction = ElriZaActions.CancelDocument Or PasteIntoContainerThenMerge) Then
                bClosingOrPasting = True
            End If

            Return bClosingOrPasting
        End Get
    End Property

    ''' <summary>
    ''' Whether or not the document is affected by any errors that may have been encountered
    ''' while processing field data from LEAP
    ''' </summary>
    Property FixFields As Boolean = False

    Property DeletedDescription As String = String.Empty
    Property DeleteReason As Boolean = False
    Property DocumentJustOpened As Boolean = False

    ''' <summary>
    ''' The complete collection of document fields; used for caching the results of enumerating the document fields in the WordFieldEnumerator
    ''' </summary>
    Friend Property DocumentFields As New List(Of TalveRexumentField)

    ''' <summary>
    ''' Whether the document fields have been enumerated
    ''' </summary>
    Friend Property DocumentFieldsEnumerated As Boolean = False

    ''' <summary>
    ''' The collection of merge field names; store pre-open merge field names here after enumerating the document fields in the WordFieldEnumerator
    ''' </summary>
    Friend Property PreOpenMergeFieldNames As List(Of String) = Nothing

    Property DocumentPath As String = String.Empty
    Property DocumentInReadMode As Boolean = False

    Property CloseInProgress As Boolean = False
    Property CodeUnique As String = String.Empty
    Property EnclosuresText As String = String.Empty
    Property FieldsAreLocked As String = String.Empty
    Property FillinsHaveRun As Boolean = False

    Property ChangeTemplate As Boolean = False
    Property FolderId As String = String.Empty

    ''' <summary>
    ''' Whether or not the document has pending changes that require to be saved
    ''' </summary>
    Property RobinHavePendingChanges As Boolean = False
    ReadOnly Property ForceBodyBookmark() As Boolean
        Get
            Return m_bForceBodyBookmark
        End Get
    End Property

    Property ForceRenameDocument As Boolean = False
    Property ImportedDocument As Boolean = False

    Property NewDocument As Boolean = False
    Property CopyDocument As Boolean = False
    Property InsertFieldName As String = String.Empty

    Property InternalGUID As Guid
    Property IsPrecedent As Boolean
    Property IsContainer As Boolean
    Property RenraRiaDocument As Boolean = False

    Property Origin As String

    ''' <summary>
    ''' The original document lock. Stored against a view document action
    ''' </summary>
    Property LockType() As OfficeApplications.Word.WordLockTypes = WordLockTypes.None

    Property MailMergeFieldCodes As Boolean = False

    Property MailingDocument As Boolean = False

    Property MatterGUID() As Guid
        Get
            Return m_oMatterGUID
        End Get
        Set(ByVal value As Guid)
            ' Each assignment creates a new MatterData for the new matter. Code that writes
            ' m_oMatterGUID directly skips this step.
            m_oMatterGUID = value
            MatterData = New MatterData(Me)
        End Set
    End Property

    Private m_oMatterGUID As Guid = Guid.Empty

    ''' <summary>
    ''' The merge file path and filename which stores all the field data for the document
    ''' </summary>
    Property MergeFilePath() As String
        Get
            Return m_sMergeFilePath
        End Get
        Set(ByVal value As String)
            m_sMergeFilePath = value
        End Set
    End Property

    Private m_sMergeFilePath As String = String.Empty

    Property Name() As String
        Get
            ' The name is worked out lazily and cached. "**Unknown**" is also cached, so
            ' attaching a document later does not change the name unless it is set again.
            If String.IsNullOrEmpty(m_sName) Then
                If IsNothing(WordDocument) Then
                    m_sName = "**Unknown**"
                Else
                    'The name is the filename minus the extension only (Useful for objects not present in the LEAP database).
                    m_sName = Path.GetFileNameWithoutExtension(WordDocument.Name)
                End If
            End If
            Return m_sName
        End Get
        Set(ByVal value As String)
            m_sName = value
        End Set
    End Property
    Private m_sName As String = String.Empty

    ''' <summary>
    ''' The path to save the Word document as when a save request is first made
    ''' </summary>
    Property PathToSaveAs As String
        Get
            Return Me.m_sPathToSaveAs
        End Get
        Set(ByVal Value As String)
            Me.m_sPathToSaveAs = Value

            ' Only the exact upper-case endings ".DOCX" and ".DOC" count, because EndsWith
            ' here is ordinal and case-sensitive. For example "C:\Docs\Letter" becomes
            ' "C:\Docs\Letter.DOCX", while "C:\Docs\Letter.DOC" is kept as it is.
            Dim bDocXExtension As Boolean = True

            'If extension in property is not matching the document format extension, then fix
            If bDocXExtension <> m_sPathToSaveAs.EndsWith(".DOCX") AndAlso bDocXExtension <> m_sPathToSaveAs.EndsWith(".DOC") Then
                m_sPathToSaveAs += ".DOCX"
            End If
        End Set
    End Property
    Private m_sPathToSaveAs As String = String.Empty

    Private m_GenerateNewDocumentVersionId As Boolean = True

    Property PrecedentChangeFlag As String = String.Empty
    Property PrecedentOrDocumentChangeReason As String = String.Empty

    Friend Property ProtectionType() As OfficeApplications.Word.wdProtectionType = OfficeApplications.Word.wdProtectionType.wdNoProtection
    ''' <summary>
    ''' The 'Password' to lock/unlock the Word document (Used by LEAP)
    ''' </summary>
    ''' <remarks>Only has meaning to LEAP</remarks>
    Property LEAPProtectPassword As String = String.Empty

    ''' <summary>
    ''' The 'Password' to lock/unlock the Word document (Doesn't mean anything to LEAP)
    ''' </summary>
    ''' <remarks>Used by other bits of code external to the Word Automation (irrelevant of LEAP if you will)</remarks>
    Property ExternalProtectPassword As String = String.Empty

    Property OpenDocumentPassword As String = String.Empty

    Property PrecedentId As String = String.Empty
    Property OriginatingPrecedentId As String = String.Empty

    Property DefaultPersonInstance As String = String.Empty
    Property DefaultTableOrder As String = String.Empty
    Property DefaultTableId As String = String.Empty

    Property IsCustomPrecedent As Boolean = False
    Property CustomPrecedentId As String = String.Empty

    Property LatestVersionId As String = String.Empty

    Property ReplaceDefaultReference As Boolean = False
    Property RunFieldCheck As Boolean = False
    Property PasteWithFieldsRequiresFieldCheck As Boolean = False

    Property RunNameChange As Boolean = False

    ''' <summary>
    ''' The file information for the saved copy of the Word document (Word document with field codes)
    ''' </summary>
    Property SavedCopyFile As FileInfo = Nothing

    Property SaveWithCodes As Boolean = False
    Property ShowPrecedentInterviewDialogs As Boolean = True
    Property TableFields As String = String.Empty
    Property TableSizes As String = String.Empty

    Property TimeEntry As New Stopwatch

    Property ActiveTimeStopwatch As New Stopwatch

    Property ActiveTimeFragments As New List(Of ActiveTimeFragment)

    Property ActiveTimeFragmentsFromAutoTimerPane As New List(Of ActiveTimeFragment)

    ''' <summary>
    ''' New member variables to store the <see cref="TimeSpan"/> values
    ''' </summary>
    Property TimeElapsedBeforeAddedToLeap As TimeSpan
    Property TimeElapsedWhenStopped As TimeSpan

    Property IsTimerRunning As Boolean = True

    ''' <summary>
    ''' Whether the Timer is currently running the time
    ''' </summary>
    Property IsTimerPaused As Boolean

    ''' <summary>
    ''' Whether the Timer element is valid or  not
    ''' </summary>
    Property IsTimerValid As Boolean = True
    Property IsManuallyPaused As Boolean

    Property OriginalElapsedTimeWhenPaused As TimeSpan
    Property TimerLastUpdatedAt As DateTime
    Property UpdateWarning As Boolean = False
    Property UtilityFieldDisplay As Boolean = False
    Property UtilityFieldError As Boolean = False
    Property WindowHandle As IntPtr

    Private _WordDocument As Object = Nothing

    Public Property WordDocument() As Object
        Get
            Return _WordDocument
        End Get
        Set(ByVal Value As Object)
            Me._WordDocument = Value
        End Set
    End Property

    Public Property LeapEventsService As ElriZa.LeapEventsService.LeapEventsService = Nothing

    Public Property ElriZaApi As String = String.Empty
    Public Property LeapAuthApi As String = String.Empty
    Public Property DocsApi As String = String.Empty
    Public Property SchemaApi As String = String.Empty
    Public Property CalcApi As String = String.Empty
    Public Property DocBuilderApi As String = String.Empty

    Public Property ShowReasonForChange As Boolean = True

    Public Property DesktopOnly As String = String.Empty

    Public Property AutoTimeAction As AutoTimeActionType = AutoTimeActionType.Create

    ''' <summary>
    ''' Replaces the dictionary created by the property initialiser, so each instance starts
    ''' empty.
    ''' </summary>
    Public Sub New()
        _logger = LoggerFactory.Create(NameOf(TalveRexument))
        _tokenService = ServiceLocator.Resolve(Of ITokenService)()
        CustomElementsDictionary = New Dictionary(Of String, String)
    End Sub

    Public Sub New(ByVal oWordDocument As Object, ByVal oMatterGUID As Guid)
        _logger = LoggerFactory.Create(NameOf(TalveRexument))
        _tokenService = ServiceLocator.Resolve(Of ITokenService)()
        WordDocument = oWordDocument
        m_oMatterGUID = oMatterGUID
        InternalGUID = Guid.NewGuid()
        CodeUnique = InternalGUID.ToString()
        ImportedDocument = True

        If My.FilePaths.FilePaths.MergeFile(InternalGUID.ToString()) IsNot Nothing Then
            MergeFilePath = My.FilePaths.FilePaths.MergeFile(InternalGUID.ToString()).FullName
        Else
            MergeFilePath = String.Empty
        End If

        ' The custom part is cleared and its default table kept, then the new ids are written
        ' back. The dictionary is new here, so Add cannot find a duplicate key.
        Dim sDefaultTable As String = LEAPWordCustomPartTools.Clear(WordDocument, LEAPWordCustomPart)
        If sDefaultTable IsNot Nothing Then
            CustomElementsDictionary.Add("LEAPDefaultTable", sDefaultTable)
        End If
        CustomElementsDictionary.Add("LEAPUniqueCode", CodeUnique)
        CustomElementsDictionary.Add("LEAPDefaultView", CStr(WordDocument.ActiveWindow.View.Type))
        CustomElementsDictionary.Add("LEAP_GUID", InternalGUID.ToString())
        CustomElementsDictionary.Add("LEAPFirmCode", My.AutomationSettings.FirmGUID.ToString())

        LEAPWordCustomPartTools.WriteElements(LEAPWordCustomPart, CustomElementsDictionary)
        WordOpenAndUpdate.ClearAndCreateLEAPData(oWordDocument)
        ' MatterData is created last, after the custom parts have been rebuilt.
        m_oAttachedTemplate = New FileInfo(CStr(oWordDocument.AttachedTemplate.FullName))
        Me.MatterData = New MatterData(Me)
    End Sub

    Public Sub AutoSave()
        Try
            ' The save flag is reset in Finally so a failed auto-save does not leave it set.
            Word.DocumentSaveInProgress = True
            AutoSaveService.Save(GetTalveRexumentInfo())
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            Word.DocumentSaveInProgress = False
        End Try
    End Sub

    Public Function DocumentNoLongerMerged() As Boolean
        Dim bNoLongerMerged As Boolean
        Try
            ' Gives False when design services are in use, and also when the check throws.
            ' Word's MainDocumentType value 0 means a form-letters main document.
            bNoLongerMerged = Not UseRenraRiaServices AndAlso CInt(WordDocument.MailMerge.MainDocumentType) <> 0
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return bNoLongerMerged
    End Function

    ''' <summary>
    ''' Clears the cached document fields so they are enumerated again on next use
    ''' </summary>
    Friend Sub InvalidateDocumentFields()
        ' Also drops PreOpenMergeFieldNames, so the next enumeration builds it again.
        If DocumentFields IsNot Nothing Then
            DocumentFields.Clear()
        End If
        DocumentFieldsEnumerated = False
        PreOpenMergeFieldNames = Nothing
    End Sub

    ''' <summary>
    ''' Marks the cached document fields as enumerated with no fields
    ''' </summary>
    Friend Sub MarkDocumentFieldsEmpty()
        ' Unlike InvalidateDocumentFields, this leaves PreOpenMergeFieldNames as it is.
        If DocumentFields Is Nothing Then
            DocumentFields = New List(Of TalveRexumentField)
        Else
            DocumentFields.Clear()
        End If
        DocumentFieldsEnumerated = True
    End Sub

    ''' <summary>
    ''' Releases the cached document fields; fields that need a new enumeration are flagged as such
    ''' </summary>
    Friend Sub ReleaseDocumentFieldsComRefs()
        If DocumentFields IsNot Nothing Then
            ' Counts, document variables and field actions all read this list, so a list that
            ' held any field is enumerated again on next use. An empty list stays marked as
            ' enumerated, as the document had no fields to read.
            Dim bHadFields As Boolean = DocumentFields.Any()
            DocumentFields.Clear()
            If bHadFields Then
                DocumentFieldsEnumerated = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enumerates the document fields once and caches them
    ''' </summary>
    Friend Sub EnsureDocumentFieldsEnumerated()
        ' The result is cached; AutoFieldCount, MergeFieldCount and DocVariableFields all
        ' share this one pass over the document.
        If Not DocumentFieldsEnumerated Then
            If DocumentFields Is Nothing Then
                DocumentFields = New List(Of TalveRexumentField)
            Else
                DocumentFields.Clear()
            End If
            Dim oEnumerator As New WordFieldEnumerator(Me, ElriZaActions.Unknown)
            ' If enumeration fails, the flag stays False, so the next count or list access
            ' tries again.
            If oEnumerator.EnumerateFields() = LEAPFunctionResult.Success Then
                DocumentFieldsEnumerated = True
            End If
        End If
    End Sub

    Public Sub LockAsksAndFillins()
        Try
            If AutoFieldCount = 0 Then
                Exit Sub
            End If
            WordAutoFields.EnumerateDocumentFields(Me, ElriZaActions.LockAskFillinFields, True)
            _logger.Debug("Finished re-locking Asks and Fillins")
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Public Property UsingNewFields() As Tools.XML.XML.TriValue = BrilaTro.Tools.XML.XML.TriValue.Unknown

    Public Function IsUsingNewFields() As Boolean
        Dim bIsUsingNewFields As Boolean
        ' Yes and No are cached. A missing element is not cached, so the custom part is read
        ' again on the next call.
        If Me.UsingNewFields = BrilaTro.Tools.XML.XML.TriValue.Unknown Then
            If WordCustomPart.LEAPWordCustomPartTools.DoesElementExist(WordDocument, "LEAPIsUsingNewFields") = False Then
                bIsUsingNewFields = False
            Else
                If WordCustomPart.LEAPWordCustomPartTools.ReadElementValueUsingDocument(DirectCast(WordDocument, Document), "LEAPIsUsingNewFields") = "True" Then
                    Me.UsingNewFields = BrilaTro.Tools.XML.XML.TriValue.Yes
                    bIsUsingNewFields = True
                Else
                    Me.UsingNewFields = BrilaTro.Tools.XML.XML.TriValue.No
                    bIsUsingNewFields = False
                End If
            End If
        ElseIf Me.UsingNewFields = BrilaTro.Tools.XML.XML.TriValue.Yes Then
            bIsUsingNewFields = True
        Else
            bIsUsingNewFields = False
        End If
        Return bIsUsingNewFields
    End Function

#Region " ParseXML "
    Public Sub ParseXML(ByRef oXMLFile As XElement)

        Dim sAuthToken As String = String.Empty
        Dim sAuthCodeVerifier As String = String.Empty

        For Each oElement As XElement In oXMLFile.Elements
            ' Tag names are compared after upper-casing, so "matterid" and "MatterId" are
            ' handled the same way. Unknown elements are ignored. Elements are applied in
            ' document order, so a later element can overwrite a value that an earlier one
            ' set.
            Select Case oElement.Name.ToString.ToUpper
                Case "Action".ToUpper
                    ' Setting Action also sets LockType, ProtectionType and, for view or
                    ' deleted documents, LEAPProtectPassword. A Protect_Password or
                    ' Locked_For_Editing element placed later in the file overrides those
                    ' values.
                    Action = Toolbox.ReturnEnum(GetType(ElriZaActions), oElement.Value)
                Case "Ask_Questions".ToUpper
                    AskQuestions = oElement.Value.ToBoolean
                    ShowPrecedentInterviewDialogs = AskQuestions
                Case "AutoCheckOut".ToUpper
                    AutoCheckOut = oElement.Value.ToBoolean
                Case "Body_Bookmark_Exists".ToUpper
                    m_bForceBodyBookmark = oElement.Value.ToBoolean
                Case "CallBack".ToUpper
                    CallBack = oElement
                Case "Code_Document".ToUpper
                    CodeUnique = oElement.Value
                Case "Deleted_Description".ToUpper
                    DeletedDescription = oElement.Value
                Case "Delete_Reason".ToUpper
                    DeleteReason = oElement.Value.ToBoolean
                Case "Document_Path".ToUpper
                    DocumentPath = oElement.Value
                Case "Enclosures_Text".ToUpper
                    EnclosuresText = oElement.Value
                Case "ForceRename".ToUpper
                    ForceRenameDocument = oElement.Value.ToBoolean
                Case "Insert_Field_Name".ToUpper
                    InsertFieldName = oElement.Value
                Case "Accounting_Data_Path".ToUpper
                    If Tools.XML.XML.LoadXMLFile(AccountingXmlData, oElement.Value, False, 5, True) = LEAPFunctionResult.Success Then
                        IsAccountingDocument = True
                    End If
                Case "RenraRia_Document".ToUpper
                    RenraRiaDocument = oElement.Value.ToBoolean
                Case "Mailing_Document".ToUpper
                    MailingDocument = oElement.Value.ToBoolean
                Case "MatterId".ToUpper
                    ' Assigns the backing field instead of the MatterGUID property, so
                    ' MatterData is not rebuilt here. New Guid throws on a value that is not
                    ' in GUID format.
                    m_oMatterGUID = New Guid(oElement.Value)
                Case "Merge_File_Path".ToUpper
                    MergeFilePath = oElement.Value
                Case "Name".ToUpper
                    Name = oElement.Value
                Case "Origin".ToUpper
                    Origin = oElement.Value
                Case "Path_to_Save_As".ToUpper
                    PathToSaveAs = oElement.Value
                Case "Protect_Password".ToUpper
                    LEAPProtectPassword = oElement.Value
                Case "Precedent".ToUpper
                    IsPrecedent = oElement.Value
                Case "Replace_Default_Reference".ToUpper
                    ReplaceDefaultReference = oElement.Value.ToBoolean
                Case "Run_Field_Check".ToUpper
                    RunFieldCheck = oElement.Value.ToBoolean
                Case "Run_Name_Change".ToUpper
                    RunNameChange = oElement.Value.ToBoolean
                Case "Table_Fields".ToUpper
                    TableFields = oElement.Value
                Case "Table_Sizes".ToUpper
                    TableSizes = oElement.Value
                Case "Update_Warning".ToUpper
                    UpdateWarning = oElement.Value.ToBoolean
                Case "Utility_Field_Display".ToUpper
                    UtilityFieldDisplay = oElement.Value
                Case "Wordbill".ToUpper
                    ' SetIsInsertRapidpayVisible reads IsPrecedent, so it only sees the
                    ' Precedent value if that element comes before Wordbill in the file.
                    IsWordBill = oElement.Value.ToBoolean
                    If IsWordBill Then
                        SetIsInsertRapidpayVisible()
                    End If
                Case "Class".ToUpper
                    IsInvoice = If(oElement.Value = "Invoice", True, False)
                    PrecedentClass = oElement.Value
                Case "Locked_For_Editing".ToUpper
                    If Not String.IsNullOrWhiteSpace(oElement.Value) AndAlso oElement.Value.ToBoolean() = True Then
                        SetLockedForEditing()
                    End If
                Case "CardId".ToUpper
                    CardId = oElement.Value
                Case "JS_SessionId".ToUpper
                    SessionId = oElement.Value
                Case "WordStyleId".ToUpper
                    WordStyleId = oElement.Value
                Case "DocumentCreationDate".ToUpper
                    Dim tempCreationDate As DateTime
                    If (DateTime.TryParse(oElement.Value, tempCreationDate)) Then
                        DocumentCreationDate = tempCreationDate
                    End If
                Case "UsedByPrecedentId".ToUpper
                    UsedByPrecedentId = oElement.Value
                Case "UsedByPrecedentName".ToUpper
                    UsedByPrecedentName = oElement.Value
                Case "AuthCode".ToUpper
                    sAuthToken = oElement.Value
                Case "AuthCodeVerifier".ToUpper
                    sAuthCodeVerifier = oElement.Value
            End Select
        Next

        ' The token is replaced only when both the auth code and its verifier are present. If
        ' either one is blank, the current token is left unchanged.
        If (Not String.IsNullOrWhiteSpace(sAuthToken) AndAlso Not String.IsNullOrWhiteSpace(sAuthCodeVerifier)) Then
            _tokenService.UpdateCurrentToken(sAuthToken, sAuthCodeVerifier)
        End If

        ' This runs after the loop, so the order of the Accounting_Data_Path and Wordbill
        ' elements does not affect it.
        If IsAccountingDocument And Not IsWordBill Then
            LEAPLegalAidDocument.PopulateLegalAidDocument(AccountingXmlData, Me)
        End If

        ' Falls back to the file name of Document_Path without its extension. For example
        ' "C:\M\Advice.docx" gives "Advice".
        If String.IsNullOrEmpty(Name) Then
            Name = Path.GetFileNameWithoutExtension(DocumentPath)
        End If
    End Sub

    Private Sub SetIsInsertRapidpayVisible()

        Try
            Dim location = My.AutomationSettings.LEAPServerLocation
            ' IsInsertRapidpayVisible is an application-wide setting. It is turned off for
            ' anything that is not a WordBill precedent, and turned on only in the AU, UK and
            ' US regions.
            If Not Me.IsWordBill OrElse Not Me.IsPrecedent Then
                'Do not show, only for WordBill
                My.AutomationSettings.IsInsertRapidpayVisible = False
                Exit Sub
            End If

            ' In any other region the setting keeps its previous value.
            If location = ServerLocation.AU OrElse location = ServerLocation.UK OrElse location = ServerLocation.US Then

                If Me.IsPrecedent AndAlso Me.IsWordBill Then
                    My.AutomationSettings.IsInsertRapidpayVisible = True
                End If
            End If

        Catch ex As Exception
            _logger.[Error](ex, Nothing)
        End Try

    End Sub

#End Region

    '''<summary>This function handles the DocumentBeforeClose event.
    '''**The LEAPEvent_WindowDeactivate function MUST be called before this!**
    ''' </summary>
    Public Function DocumentBeforeClose() As LEAPFunctionResult
        ' This is a re-entrancy guard. When a close started by this class makes Word raise the
        ' close event again, the call returns Success without prompting a second time.
        Dim oLeapCloseResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        If CloseInProgress = True Or Word.CloseInProgress = True Then
            oLeapCloseResult = LEAPFunctionResult.Success
            Return oLeapCloseResult
        Else
            'Set the automated close boolean to true while the document is closed by the automation
            Word.AutomatedCloseInProgress = True

            ' The flag tells CancelDocument not to call WordDocument.Close, because Word is
            ' already closing the document. CloseDocument catches its own errors, so the flag
            ' is always reset.
            oLeapCloseResult = Me.CloseDocument
            Word.AutomatedCloseInProgress = False
            Return oLeapCloseResult

        End If
    End Function

    ''' <summary>
    ''' Closes the Word Automation document
    ''' </summary>
    Private Function CloseDocument() As LEAPFunctionResult
        'Set the default result
        Dim oLeapResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        ' The default of No means that view and deleted documents, and unchanged matter
        ' documents, close without a prompt and without a save. Their LEAP template is still
        ' saved through the No branch.
        Dim oMsgResult As MsgBoxResult = MsgBoxResult.No
        Dim bStatusFormDisplayed As Boolean = False

        Dim settings = WordMiscellaneous.GetWordSettings()
        'Main section.
        Try
            If LockType <> WordLockTypes.DeletedDocument AndAlso LockType <> WordLockTypes.ViewDocument Then
                Dim clientDocumentBehavior = settings.PromptDocumentBehaviorSelection
                ' When the document is not used by a precedent, or when the setting is Prompt,
                ' the user is only asked if the document changed or an auto-save is pending.
                ' Otherwise the client setting decides without asking.
                If (String.IsNullOrWhiteSpace(UsedByPrecedentId) Or clientDocumentBehavior = SaveDocumentBehavior.promptToSave) Then
                    'Saving a matter document.
                    If (WordMiscellaneous.HasDocumentChanged(Me) OrElse IsAutoSave) Then
                        'We either have some user changes; 
                        'Or this is an auto save event (we have fields with pending changes),
                        'Or we are saving for the first time (Auto-Save dry run only so no changes pending).
                        oMsgResult = PromptUserToSaveChanges(MsgBoxStyle.YesNoCancel)
                    End If
                Else
                    Select Case clientDocumentBehavior
                        Case SaveDocumentBehavior.promptToSave
                            oMsgResult = PromptUserToSaveChanges(MsgBoxStyle.YesNoCancel)
                        Case SaveDocumentBehavior.AlwaysSave
                            oMsgResult = MsgBoxResult.Yes
                        Case SaveDocumentBehavior.neverSave
                            oMsgResult = MsgBoxResult.No
                    End Select
                End If
            End If

            Select Case oMsgResult
                Case MsgBoxResult.Cancel
                    'Return to Word Screen.
                    If IsPrecedent Then
                        'Revert save with codes back to false.
                        SaveWithCodes = False
                        ' Cancel returns Failure and the document stays open. For precedents,
                        ' the field code display is switched off again before the user returns
                        ' to Word.
                        If Not Me.DocumentNotMerged AndAlso Not Me.DocumentNotMerged Then
                            If WordDocument.MailMerge.MainDocumentType = 0 Then
                                WordDocument.MailMerge.ViewMailMergeFieldCodes = False
                            End If
                        End If
                        Word.WordApplication.ActiveWindow.View.ShowFieldCodes = False
                    End If
                    Return oLeapResult
                Case MsgBoxResult.Yes
                    'Save the document.
                    If Not Word.PromptUserToCloseCommentBeforeSavingDocument(Me, "Save Document", bStatusFormDisplayed) Then
                        ' When the comment prompt returns True, the save is skipped and the
                        ' document still closes through CancelDocument.
                        If SaveDocument(False, True) <> LEAPFunctionResult.Success Then
                            'Return to Word Screen.
                            Return oLeapResult
                        End If
                    End If
                Case MsgBoxResult.No
                    Word.SaveLEAPTemplate(WordDocument)
            End Select

            CancelDocument()
            oLeapResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            If bStatusFormDisplayed Then
                StatusForm.StatusFormHide()
            End If
        End Try

        Return oLeapResult
    End Function

    ''' <summary>
    '''All things necessary to cancel the document.
    '''The document window is closed (with or without a message) and, potentially, removed from the sDoc array.
    ''' </summary>
    Public Sub CancelDocument(Optional ByVal bWriteMessage As Boolean = True, Optional ByVal bRemoveTalveRexumentFromCollection As Boolean = True, Optional ByVal bBringFrontEndToFront As Boolean = True)
        Dim oStopWatch = Stopwatch.StartNew
        'Local variable for XML message.
        Dim oCancelDocumentXMLMessage As XElement = Nothing
        Dim bCloseSuccessful As Boolean = True

        'MAIN SECTION
        Try
            'Timer has stopped time to count while we are closing down the document.
            Me.TimeEntry.Stop()
            Me.IsTimerRunning = False

            _logger.Debug($"[AUTOTIME] Time Recording STOPPED: {Me.TimeEntry.Elapsed}, Document: {Me.Name}")

            ' If the auto-timer pane recorded fragments, those replace the single
            ' whole-session fragment taken from TimeEntry. The active-time fragment is added
            ' in either case, and its stopwatch is reset so the time is not counted twice.
            If ActiveTimeFragmentsFromAutoTimerPane.Count = 0 Then
                Me.ActiveTimeFragments.Add(New ElriZa.Services.Contracts.Models.ActiveTimeFragment(DateTime.Now, TimeEntry.Elapsed))
            Else
                ActiveTimeFragments.AddRange(ActiveTimeFragmentsFromAutoTimerPane)
            End If

            ActiveTimeFragments.Add(New ElriZa.Services.Contracts.Models.ActiveTimeFragment(DateTime.Now, ActiveTimeStopwatch.Elapsed))
            ActiveTimeStopwatch.Reset()

            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.CancelDocument

            If bWriteMessage Then
                ' The cancel message is built before Close and before WordDocument is cleared,
                ' while the document state it reads is still available.
                oCancelDocumentXMLMessage = WordXMLToLEAP.GetCancelDocumentXML(Me, True)
            End If

            Me.CloseInProgress = True

            'Here to trap some error messages when closing documents implicitly, after a cascade has been completed.
            If WordDocument IsNot Nothing Then WordDocument.Saved = True
            ' Marking the document as saved first stops Word from showing its own save prompt
            ' during Close. When Word is already closing the document itself
            ' (AutomatedCloseInProgress), Close is not called again.
            If Word.AutomatedCloseInProgress = False Then
                Try
                    bCloseSuccessful = False
                    WordDocument.Close()
                    bCloseSuccessful = True
                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                End Try
            End If

            Me.CloseInProgress = False
            ' If Close failed, the method returns before the cancel message is sent and before
            ' the document leaves the collection. The Finally block then keeps the
            ' WordDocument reference because bCloseSuccessful is False.
            If bCloseSuccessful = False Then Exit Sub

            'Write the message XML out to file.
            If UseRenraRiaServices Then
                Dim input = oCancelDocumentXMLMessage.ToJObject()
                input.Add("HostApplication", My.AutomationSettings.HostApplication.ApplicationName)
                Dim response As String = input.ToString
                ServiceLocator.Resolve(Of LeapCommunicationServiceFactory)().Resolve(CommunicationServiceType.REST).SendMessage(response)
            Else
                If bWriteMessage Then Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oCancelDocumentXMLMessage)
            End If

            If Me.WordDocument IsNot Nothing Then
                Me.WordDocument = Nothing
            End If

            'Remove the document from the collection of currently opened documents.
            If bRemoveTalveRexumentFromCollection Then
                ' The document is added to the history before it is removed from the open
                ' collection, so it is always present in at least one of them.
                Word.DocumentCollectionHistory.Add(Me)
                Word.DocumentCollection.Remove(Me)
            End If

            'If necessary, bring the Front End application to the foreground.
            If Word.DocumentCollection.Count = 0 AndAlso Not UseRenraRiaServices Then
                ' The front end is brought forward only when this was the last open document
                ' and the design services are not in use.
                If bBringFrontEndToFront Then
                    If My.AutomationSettings.ApplicationRunning(False, "") Then
                        Toolbox.BringToFront()
                    End If
                End If
            End If

        Catch ex As Exception
            oStopWatch.Stop()
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            If oStopWatch.IsRunning Then
                oStopWatch.Stop()
            End If
            _logger.Debug($"CancelDocument: {oStopWatch.Elapsed}")
            'Set the ActionInProgress flag to none.
            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.None
            'Cleanup
            oCancelDocumentXMLMessage = Nothing
            If bCloseSuccessful Then
                If WordDocument IsNot Nothing Then
                    WordDocument = Nothing
                End If
            End If
        End Try
    End Sub

    Private Sub RemoveLegalAidData()
        Try
            For Each oContentControl As ContentControl In WordDocument.ContentControls
                Try
                    If oContentControl.Type = Microsoft.Office.Interop.Word.WdContentControlType.wdContentControlText _
                            Or oContentControl.Type = Microsoft.Office.Interop.Word.WdContentControlType.wdContentControlRichText Then
                        ' Text and rich-text controls are blanked to a single space, while "/"
                        ' and " " are kept. The accounting custom parts are then removed.
                        If oContentControl.Range.Text <> "/" AndAlso oContentControl.Range.Text <> " " Then
                            oContentControl.Range.Text = " "
                        End If
                    End If
                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                End Try
            Next
            For Each oCustomXMLPart As Object In WordDocument.CustomXMLParts
                If oCustomXMLPart.namespaceURI = "http://LEAPAccountingData.com" Then
                    oCustomXMLPart.Delete()
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Public Sub DocumentProtect()
        Try
            If LockType = WordLockTypes.DeletedDocument Then
                If Not Me.DocumentNotMerged AndAlso Not Me.DocumentNotMerged Then
                    If WordDocument.MailMerge.MainDocumentType = 0 Then
                        WordDocument.MailMerge.ViewMailMergeFieldCodes = False
                    End If
                End If
            End If

            ' Word's ProtectionType of -1 means no protection. Protection is applied only to
            ' an unprotected document that has a LEAP lock. NoReset keeps the form field
            ' contents.
            If LockType = WordLockTypes.None OrElse WordDocument.ProtectionType <> -1 Then
                Exit Sub
            Else
                'Protect the Word Document.
                WordDocument.Protect(ProtectionType, NoReset:=True, Password:=LEAPProtectPassword)
            End If
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

    Public Sub DocumentUnProtect()

        ' Unprotects only documents that LEAP locked, using LEAPProtectPassword.
        If WordDocument.ProtectionType <> OfficeApplications.Word.wdProtectionType.wdNoProtection Then
            If LockType <> WordLockTypes.None Then
                'Unprotect the Word Document.
                WordDocument.Unprotect(LEAPProtectPassword)
            End If
        End If

    End Sub

    ''' <summary>Inserts a Field into the document at the cursor location
    ''' </summary>
    Friend Sub InsertFieldOrTableIntoDocument()
        Dim oRange As Object = Nothing

        Try
            If String.IsNullOrEmpty(InsertFieldName) Then Exit Try

            oRange = Word.WordApplication.Selection.Range()

            ' A name listed in the semicolon-separated TableFields is inserted as a table fill
            ' field instead of an ordinary merge field.
            Dim oTableFields = WordStringManipulation.Split97(TableFields, ";", -1)
            If IsArray(oTableFields) Then
                Dim i As Integer
                For i = 0 To UBound(oTableFields)
                    If oTableFields(i) = InsertFieldName Then
                        InsertNewTableFillField()
                        Exit Try
                    End If
                Next
            End If

            Dim oDocument As Document = DirectCast(WordDocument, Document)
            Dim oField As Field = oDocument.Fields.Add(DirectCast(oRange, Range),
                WdFieldType.wdFieldMergeField,
                InsertFieldName, False)

            If IsSignatureRelatedField(InsertFieldName) Then
                ' The signature fields are shown first, so the new field is coloured to match
                ' the fields that are visible.
                If Not IsESignatureFieldsVisible Then
                    ShowESignatureFields()
                End If

                ' The new field is highlighted only when the custom XML part records it as a
                ' pending signature.
                If New CustomXmlPartService().UpdatePendingSignatureField(oDocument, InsertFieldName) Then
                    ' Custom XML holds the signature, so highlight the new field
                    ChangeFieldColor(oField, m_SignatureColorVisible)
                End If
            End If
        Catch ex As Exception
            ' InsertFieldName is cleared in Finally whatever happens, so each request inserts
            ' at most once.
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            InsertFieldName = ""
        End Try

        oRange = Nothing
    End Sub

    Private Sub InsertNewTableFillField()
        Dim oXMLFields As New List(Of TableStruct)
        Dim oRange As Object
        Try
            WordTables.ParseTableSizesAndFields(oXMLFields, Me)
            For Each oField As TableStruct In oXMLFields
                ' Field names are compared without regard to case. Only the first match is
                ' used.
                If String.Compare(oField.FieldName, InsertFieldName, True) = 0 Then

                    oRange = WordDocument.Range(Word.WordApplication.Selection.Start, Word.WordApplication.Selection.End)

                    ' The selection must start and end in column 1 of a table whose column
                    ' count equals the configured size. For example, a field set up for 3
                    ' columns needs the cursor in the first column of a 3-column table.
                    If oRange.Information(WdInformation.wdMaximumNumberOfColumns) = oField.ColumnSize And
                        oRange.Information(WdInformation.wdStartOfRangeColumnNumber) = 1 And
                        oRange.Information(WdInformation.wdEndOfRangeColumnNumber) = 1 And
                        oRange.Information(WdInformation.wdWithInTable) = True Then

                        WordDocument.MailMerge.Fields.Add(oRange, InsertFieldName)
                    Else
                        MsgBox("Invalid field insertion point - expecting a table with " & oField.ColumnSize & " columns",
                              MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oRange = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether a document is a wordbill or not by loading the accounting data and  looking at the RapidPay_footerHTML tag.
    ''' </summary>
    Friend Function IsHTMLRapidPayFooterRequired(ByVal dataXML As XElement) As Boolean
        Dim bIsReference As Boolean = False

        Try
            ' AccountingXmlData must hold a RapidPay_FooterHTML element that is not empty.
            If LoadAccountingDataXmlIfAvailable(dataXML) Then
                If AccountingXmlData.Elements("RapidPay_FooterHTML").Any AndAlso
                    Not String.IsNullOrEmpty(AccountingXmlData.Elements("RapidPay_FooterHTML").Value) Then
                    bIsReference = True
                End If
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return bIsReference
    End Function

    Public Function LoadAccountingDataXmlIfAvailable(ByVal dataXML As XElement) As Boolean
        Dim success As Boolean = False

        Try
            If dataXML.Elements("Accounting_Data_Path").Any Then
                If Tools.XML.XML.LoadXMLFile(AccountingXmlData, dataXML.Elements("Accounting_Data_Path").Value, False, 5, True) = LEAPFunctionResult.Success Then
                    IsAccountingDocument = True
                End If
                ' Success means AccountingXmlData holds data, which may remain from an earlier
                ' load if this one failed.
                If AccountingXmlData IsNot Nothing Then
                    success = True
                End If

            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return success
    End Function

    Friend Function PromptUserToSaveChanges(Optional ByVal oAvailableButtons As MsgBoxStyle = MsgBoxStyle.YesNoCancel) As MsgBoxResult
        'Prompt the user.
        Return MsgBox($"Save changes to '{Name}' ?", CInt(oAvailableButtons + MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground), My.AutomationSettings.ApplicationName)
    End Function

    Public Sub RemoveDodgyUserInfo()
        WordDocument.BuiltInDocumentProperties(3) = ""
        WordDocument.BuiltInDocumentProperties(21) = ""
    End Sub

    Public Sub RenameWordDocumentFile()
        ' change the file name before save
        Dim sNewName As String = String.Empty

        Try
            ' The field code display is stored here so ResetFieldDisplay can restore it after
            ' the save.
            ActiveWindowFieldCodes = Word.WordApplication.ActiveWindow.View.ShowFieldCodes

            If Not Me.DocumentNotMerged Then
                If WordDocument.MailMerge.MainDocumentType = 0 Then
                    MailMergeFieldCodes = WordDocument.MailMerge.ViewMailMergeFieldCodes
                End If
            End If

            ' When a shape holds field values with line breaks, merge fields are switched to
            ' codes and field codes are turned off before saving.
            If WordFieldCheckVBCRLF.CheckFieldValueVBCRLFInShape(WordDocument, False) Then

                If Not Me.DocumentNotMerged Then
                    If WordDocument.MailMerge.MainDocumentType = 0 Then
                        WordDocument.MailMerge.ViewMailMergeFieldCodes = True
                    End If
                End If

                Word.WordApplication.ActiveWindow.View.ShowFieldCodes = False
            End If

            'This line is required to handle logic page data file name changes.
            Word.SaveLEAPTemplate(WordDocument)
            'Making the call to the method, passing the name that needs to be 
            'updated to Word
            sNewName = Tools.FileSystem.FileSystem.ConstructFileName(WordDocument.Path, Tools.FileSystem.FileSystem.RemoveInvalidCharsFromFilename(Name, "_"c), Path.GetExtension(WordDocument.FullName), Tools.FileSystem.FileSystem.FileNameSuffix.Number)
            'Changing the variable name to the copy name. so that the UpdateName happens on the copy, not on the original doc.
            WordUpdateDocument.DocumentSaveAs(WordDocument, sNewName, WordSaveFormat.None)
            ' FileNameSuffix.Number adds a number when the name is taken, so DocumentPath
            ' takes whatever name was finally used.
            DocumentPath = sNewName
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

    Public Sub ResetFieldDisplay()
        'MAIN SECTION
        Try
            If LockType = WordLockTypes.DeletedDocument Then
                Exit Sub
            End If

            'Reset the Toggle and, if necessary, mail merge field code display settings.
            Word.WordApplication.ActiveWindow.View.ShowFieldCodes = Me.ActiveWindowFieldCodes
            If Me.DocumentNotMerged = False Then
                If WordDocument.MailMerge.MainDocumentType = 0 Then WordDocument.MailMerge.ViewMailMergeFieldCodes = Me.MailMergeFieldCodes
            End If
            ' These are cleared after the restore so the next capture starts fresh. Deleted
            ' documents are skipped.
            Me.ActiveWindowFieldCodes = False
            Me.MailMergeFieldCodes = False

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

#Region " RunFillins "
    ''' <summary>
    ''' Nothing is asked when AskQuestions is off, when there are no ask or fill-in fields, or
    ''' when no Word document is attached.
    ''' </summary>
    Public Sub RunFillins()
        Try
            If Me.AskQuestions = False Then
                _logger.Debug("RunFillins: Ask questions is FALSE")
                Exit Sub
            End If

            If Me.AutoFieldCount = 0 Then
                _logger.Debug("RunFillins: Auto Field count = 0")
                Exit Sub
            End If

            If IsNothing(WordDocument) Then
                _logger.Debug("RunFillins: Word document is NOTHING")
                Exit Sub
            End If

            Word.StatusBarText = "Asking questions."

            'Activate this Word document.
            _logger.Debug("Running the fillins for this document")
            ' The order matters. Ask and fill-in fields are unlocked so that updating the
            ' fields runs their prompts, and they are locked again afterwards so later updates
            ' do not ask again.
            WordDocument.Activate()

            'Unlock all the ASK and FILLIN fields.
            WordAutoFields.EnumerateDocumentFields(Me, ElriZaActions.UnlockAskFillinFields, True)

            'Update the Word fields.
            WordDocument.Fields.Update()

            'Set the Filings flag (only if there were any)
            If Me.AutoFieldCount > 0 Then
                ' Checked again after the update because the field cache may have been
                ' refreshed while the fields ran.
                Me.FillinsHaveRun = True
            End If

            'Remove the Ask flag.
            Me.AskQuestions = False

            'Lock all the ASK and FILLIN fields.
            WordAutoFields.EnumerateDocumentFields(Me, ElriZaActions.LockAskFillinFields, True)

            'Reset the status bar text.
            Word.StatusBarText = "Updating Document. Please Wait ..." & vbTab

            ' AskQuestions has been cleared by this point, so the questions are asked only
            ' once for each open.
            _logger.Debug("Finished running the fillins")

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub
#End Region


#Region " RunPrecedentInterview "
    ''' <summary>
    ''' A missing LEAPRunPrecedentInterview macro only logs at debug level. Any other failure is
    ''' logged as an error and is not rethrown.
    ''' </summary>
    Public Sub RunPrecedentInterview()
        Const MACRO_WORKSHEET_FUNCTION_NOT_AVAILABLE = -2147352573
        Try
            If Me.IsPrecedent And Me.Action = ElriZaActions.OpenAndUpdateDocument Then
                If Word.IsActiveDocumentALEAPWorbill() Then
                    Me.ShowPrecedentInterviewDialogs = True 'for wordbill create
                End If
            End If
            Word.WordApplication.Run("LEAPRunPrecedentInterview", Me.ShowPrecedentInterviewDialogs)
        Catch ex As System.Runtime.InteropServices.COMException
            If ex.ErrorCode <> MACRO_WORKSHEET_FUNCTION_NOT_AVAILABLE Then
                _logger.Error(ex, Nothing)
            Else
                _logger.Debug(ex, Nothing)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        Finally
            ' Runs in every case: dialogs are off for later runs, and the UserRequestedUpdate
            ' element is removed from the custom part.
            Me.ShowPrecedentInterviewDialogs = False
            LEAPWordCustomPartTools.DeleteElement(LEAPWordCustomPart, "UserRequestedUpdate")
        End Try
    End Sub
#End Region

    Public Sub SaveDocumentAndClose()

        Dim oStopWatch = Stopwatch.StartNew

        'MAIN SECTION
        Try

            Word.RaiseEventDisableToolbar()

            'Save the document.
            If SaveDocument(False, True, True) <> LEAPFunctionResult.Success Then
                ' The toolbar is enabled again on a failed save and the document stays open.
                ' The document is closed only after a successful save.
                Word.RaiseEventEnableToolbar()
            Else
                'Successful save, now do a close.
                CancelDocument()
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        ' The timing metric is sent whether or not the save succeeded.
        If oStopWatch.IsRunning Then
            oStopWatch.Stop()
        End If

        'Send time metric to Google
        oStopWatch.SendTimeEventToGoogle("SaveDocumentAndClose", LEAPSource.NordeDor)

    End Sub

    ''' <summary>
    ''' Return if the precedent can save the signatures
    ''' </summary>
    ''' <remarks>
    ''' All documents with signature fields automatically support signatures.
    ''' </remarks>
    Public Function SignaturesSupported() As Boolean
        ' Always returns True.
        Return True
    End Function

    Private Sub SaveBookmarkFields()

        Dim xmlService As ICustomXmlService = ServiceLocator.Resolve(Of ICustomXmlService)()
        Dim bookmarkFieldsXMLService As IBookmarkFieldXMLService = ServiceLocator.Resolve(Of IBookmarkFieldXMLService)()
        Dim pipeCommunicationService As ILeapCommunicationService = ServiceLocator.Resolve(Of LeapCommunicationServiceFactory)().Resolve(
            CommunicationServiceType.NamedPipe)
        Dim wordDoc = DirectCast(Me.WordDocument, Document)
        Dim existingBookmarkFields As IList(Of LeapBookmarkField) = bookmarkFieldsXMLService.
                                                                            GetExistingBookmarkFieldsFromXML(wordDoc)

        ' A payload is sent over the named pipe only when the document's XML already holds
        ' bookmark fields. The JSON uses camel-case property names.
        If existingBookmarkFields IsNot Nothing AndAlso existingBookmarkFields.Count > 0 Then
            Dim bookmarkFieldService As IAlbeRelBookmarkService = ServiceLocator.Resolve(Of IAlbeRelBookmarkService)()
            Dim payload As Pipe2LeapPayload = bookmarkFieldService.
                                                    GetBookmarkFieldPayload(wordDoc, Me.MatterGUID.ToString())
            Dim response As String = JsonConvert.SerializeObject(
                payload,
                New JsonSerializerSettings() With {
                    .ContractResolver = New CamelCasePropertyNamesContractResolver()
            })
            pipeCommunicationService.SendMessage(response)
        End If
    End Sub

#Region " SaveDocument "
    ''' <summary>
    ''' Returns Failure on every early exit, because the function result is set to Failure at
    ''' the start and to Success only at the end.
    ''' </summary>
    Public Function SaveDocument(ByVal bSaveVersion As Boolean, Optional ByVal bSendToFrontend As Boolean = True, Optional ByVal isSaveAndClose As Boolean = False) As LEAPFunctionResult
        Dim oSaveTalveRexumentXMLMessage As XElement
        Dim oStopWatch = Stopwatch.StartNew
        SaveDocument = LEAPFunctionResult.Failure

        'MAIN SECTION
        Try
            'Set the ActionInProgress flag to save
            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.SaveDocument

            ' ActionInProgress is set before this check, and the Finally block resets it on
            ' every path, including this exit.
            If WordMiscellaneous.ExitConditionONE(Me) Then Exit Function

            If IsAccountingDocument AndAlso IsPrecedent Then
                ' Legal aid content is stripped only from accounting precedents, and before
                ' the save, so the saved file no longer carries the accounting data or the
                ' text in its content controls.
                RemoveLegalAidData()
            End If

            'Do the WIN Save.
            Dim result = WordMiscellaneous.WordAutoSaveDocument(Me, bSaveVersion, isSaveAndClose, m_GenerateNewDocumentVersionId)
            ' When the Word save fails, nothing is sent to the front end and the saved flag is
            ' left unchanged.
            If result <> LEAPFunctionResult.Success Then Exit Function

            WordDocument.Saved = True
            FillinsHaveRun = False

            'Write the XML message to the Front End.
            If bSendToFrontend Then
                ' With design services the message goes out as JSON over REST with the host
                ' name added. Otherwise it is written as XML to the automation output file,
                ' and only while the front end is running.
                If UseRenraRiaServices Then
                    Dim input = WordXMLToLEAP.GetSaveTalveRexumentXML(Me).ToJObject
                    input.Add("HostApplication", My.AutomationSettings.HostApplication.ApplicationName)
                    Dim response As String = input.ToString
                    ServiceLocator.Resolve(Of LeapCommunicationServiceFactory)().Resolve(CommunicationServiceType.REST).SendMessage(response)
                Else
                    ' The file on disk has already been saved at this point, so exiting here
                    ' leaves a local save that the front end was never told about.
                    If Not My.AutomationSettings.ApplicationRunning(True, "Save") Then Exit Function
                    oSaveTalveRexumentXMLMessage = WordXMLToLEAP.GetSaveTalveRexumentXML(Me)
                    Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oSaveTalveRexumentXMLMessage)
                End If

                'Reset the ORIGIN attribute to "Existing" after the document is saved.
                'That way, any subsequent saves of the same document will not create a new history entry.
                If Me.Origin = "New" Then
                    ' Later saves of the same document are reported as changes to an existing
                    ' document and do not create another new-history entry.
                    Me.Origin = "Existing"
                End If

                ' AutoTimeAction by default is create(0). When Saving after creation
                ' we set it to modify and if we are viewing this action is tagged to "View"
                ' so, equating that to "modify" if we make changes and save so that we send the
                ' right history reason value for create/modify
                If Me.AutoTimeAction = AutoTimeActionType.View Then
                    ' A document opened for viewing and then saved is reported as modified.
                    Me.AutoTimeAction = AutoTimeActionType.Modify
                End If

                ' Bookmark fields are sent for matter documents only, never for precedents.
                If Not Me.IsPrecedent Then
                    SaveBookmarkFields()
                End If
            End If

            'Successful result.
            SaveDocument = LEAPFunctionResult.Success
        Catch ex As Exception
            oStopWatch.Stop()
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' The toolbar is enabled again in Finally, so callers that disabled it before
            ' saving get it back even when the save fails.
            If oStopWatch.IsRunning Then
                oStopWatch.Stop()
            End If

            'Tell front end that it can save now
            Word.RaiseEventEnableToolbar()

            'Set the saved file information to "Nothing" - so that it is automatically cleaned up by the garbage collector at a future date.
            Me.SavedCopyFile = Nothing

            'Set the ActionInProgress flag to none.
            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.None
            'Cleanup
            oSaveTalveRexumentXMLMessage = Nothing
            oStopWatch = Nothing
        End Try
    End Function
#End Region

#Region "Delete ESignature Fields"
    ''' <summary>
    ''' Determines which signature fields have been deleted
    ''' from the document and then cleans up any signature
    ''' custom xml nodes that are related to those fields
    ''' </summary>
    Public Sub CleanUpMergeFieldSignatureCustomXml()
        Dim mergeFieldNames As List(Of String) = GetSignatureMergeFields()
        Dim contentControlService As New CustomXmlPartService()
        contentControlService.CleanUpMergeFieldSignatureCustomXml(DirectCast(WordDocument, Document), mergeFieldNames)
    End Sub

    Private Function GetSignatureMergeFields() As List(Of String)
        Dim signatureFieldNames As New List(Of String)

        For Each oMergeField As MailMergeField In DirectCast(WordDocument, Document).MailMerge.Fields

            If oMergeField.Type = WdFieldType.wdFieldMergeField Then
                If oMergeField.Code.Text IsNot Nothing Then
                    Dim fieldName As String = oMergeField.Code.Text.Trim()

                    If IsSignatureRelatedField(fieldName) Then
                        ' Removes the MERGEFIELD keyword so that only the name is passed on.
                        ' For example "MERGEFIELD Party_sig_place" becomes "Party_sig_place".
                        signatureFieldNames.Add(fieldName.Replace("MERGEFIELD", "").Trim())
                    End If
                End If
            End If
        Next

        Return signatureFieldNames
    End Function
#End Region

#Region "Highlight ESignature Fields"

    Private Sub ChangeSignatureColor(ByVal fieldColor As WdColor)
        For Each oField As Field In DirectCast(WordDocument, Document).Fields

            If oField.Type = WdFieldType.wdFieldMergeField Then
                Dim fieldName As String = oField.Code.Text.Trim()

                If IsSignatureRelatedField(fieldName) Then
                    ChangeFieldColor(oField, fieldColor)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The test runs against the trimmed field code, so a code with a switch after the name,
    ''' such as "\* MERGEFORMAT", does not match.
    ''' </summary>
    Private Function IsSignatureRelatedField(fieldName As String) As Boolean
        Return Regex.IsMatch(fieldName, m_SignatureSuffixRegex)
    End Function

    Private Sub ChangeFieldColor(oField As Field, ByVal fieldColor As WdColor)
        Dim fieldRange = oField.Code.Duplicate

        ' The range is widened by one character on each side so that the field's delimiters
        ' get the same colour as the code and the result.
        fieldRange.Start -= 1
        fieldRange.End += 1

        ' The font is only changed when the colour differs. Hidden is turned on only for the
        ' hidden colour: CInt(True) gives -1, which Word reads as True.
        If fieldRange.Font.Color <> fieldColor Then
            fieldRange.Font.Color = fieldColor
            fieldRange.Font.Hidden = CInt(fieldColor = m_SignatureColorHidden)
        End If

        ' The result range is coloured separately, so the field looks the same whether codes
        ' or results are shown.
        fieldRange = oField.Result.Duplicate

        fieldRange.Start -= 1
        fieldRange.End += 1

        If fieldRange.Font.Color <> fieldColor Then
            fieldRange.Font.Color = fieldColor
            fieldRange.Font.Hidden = CInt(fieldColor = m_SignatureColorHidden)
        End If
    End Sub

    ''' <summary>
    ''' Sets the signature field visibility and shows SignatureFields
    ''' </summary>
    Public Sub ShowESignatureFields()
        IsESignatureFieldsVisible = True
        ShowOrHideESignatureFields()
    End Sub

    ''' <summary>
    ''' Sets the signature field visibility and hides SignatureFields
    ''' </summary>
    Public Sub HideESignatureFields()
        IsESignatureFieldsVisible = False
        ShowOrHideESignatureFields()
    End Sub

    ''' <summary>
    ''' Shows or hides the SignatureFields with the appropriate prefix
    ''' </summary>
    Private Sub ShowOrHideESignatureFields()
        Dim contentControlService As ICustomXmlService = ServiceLocator.Resolve(Of ICustomXmlService)()
        Dim hasSignatureFields As Boolean = contentControlService.HasSignatures(DirectCast(WordDocument, Document))

        If hasSignatureFields Then
            ' Visible fields are red and hidden ones are white with the Hidden font set.
            ' Nothing changes unless the custom XML reports signatures.
            Dim signatureColor As WdColor = If(IsESignatureFieldsVisible, m_SignatureColorVisible, m_SignatureColorHidden)

            WordContentControls.WordContentControls.ChangeContentControlSignatureColors(DirectCast(WordDocument, Document), signatureColor)
            ' Content controls and merge fields are recoloured together so both kinds of
            ' signature placeholder stay in step.
            ChangeSignatureColor(signatureColor)
        End If
    End Sub

    ''' <summary>
    ''' Goes through all nodes inside the LeapWordTableFields custom part
    ''' and checks for their associated content control.
    ''' When the part has no element nodes left, deletes the LeapWordTableFields part itself.
    ''' </summary>
    Public Sub CleanUpLeapWordTableFields()
        Dim CustomXmlNodeList As New List(Of CustomXMLNode)
        Try
            Dim LeapWordTableFieldsCustomPart As CustomXMLPart = LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(DirectCast(WordDocument, Document), "http://LEAPWordTableFields.com")
            If LeapWordTableFieldsCustomPart Is Nothing Then
                Return
            End If
            'STEP: 01 Traverse the LeapWordTableFields CustomXmlPart and save the custom node with no associate content control in the list
            For Each oXmlNode As CustomXMLNode In From xmlNodes As CustomXMLNode In LeapWordTableFieldsCustomPart.DocumentElement.ChildNodes Where xmlNodes.NodeType = MsoCustomXMLNodeType.msoCustomXMLNodeElement
                ' Each element node is identified by its Id attribute, which is looked for
                ' inside content control tags.
                Dim nodeIdValue As String = oXmlNode.SelectSingleNode("@Id").Text
                Dim bFound As Boolean = False
                For Each nCC As ContentControl In From cc1 As ContentControl In CType(WordDocument.ContentControls, ContentControls) Where cc1.Type <> Microsoft.Office.Interop.Word.WdContentControlType.wdContentControlRepeatingSection
                    If nCC.Tag IsNot Nothing Then
                        If nCC.Tag.Contains(nodeIdValue) Then 'corresponding CC found
                            bFound = True
                            Exit For
                        End If
                    End If
                Next
                If Not bFound Then CustomXmlNodeList.Add(oXmlNode)
            Next
            For Each oOrphanNode As CustomXMLNode In CustomXmlNodeList
                oOrphanNode.Delete()
            Next
            'STEP: 02 If there are no more nodes within the part then remove the part as it is no longer needed
            If LeapWordTableFieldsCustomPart.DocumentElement.ChildNodes.Count = 0 Or
                (LeapWordTableFieldsCustomPart.DocumentElement.ChildNodes.Count = 1 AndAlso LeapWordTableFieldsCustomPart.DocumentElement.FirstChild.NodeType = MsoCustomXMLNodeType.msoCustomXMLNodeText) Then
                ' The part is deleted when it has no children, or when its only child is a
                ' text node, which means no element nodes are left.
                LeapWordTableFieldsCustomPart.Delete()
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub
#End Region

#Region " WaitForThread "
    Private Sub WaitForThread(ByVal oThread As Thread)
        Dim iCount As Integer = 0

        Try
            _logger.Debug("WaitForThread - waiting 10 seconds for save response.")

            'Spin our wheels until the thread service finished.
            Do While oThread.ThreadState <> Threading.ThreadState.Stopped
                ' 20 checks of 500 ms give a 10 second limit. After that the method returns
                ' and the thread keeps running.
                If iCount = 20 Then 'Retry for 10 seconds.
                    _logger.Debug("Service did Not respond within 10 seconds, file Not saved To LEAP Online.")
                    Exit Do
                End If
                Thread.Sleep(500)
                iCount += 1
            Loop
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
#End Region

#Region "Save Document Variations"

    Public Sub SaveDocumentVersion()
        'Save the document as a new version and send the save message.

        Dim oStopWatch = Stopwatch.StartNew

        Try

            Word.RaiseEventDisableToolbar()

            'Do the WIN Save and the XML Send.
            ' SaveDocument catches its own errors and returns Failure, so the pending-changes flag is cleared
            ' only when the save returns Success.
            If SaveDocument(True) = LEAPFunctionResult.Success Then Me.RobinHavePendingChanges = False

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally

            'Ensure the Import attribute is set to false.
            Me.ImportedDocument = False
            ' Leave disabled until the End of 'SaveDocumentVersion'; otherwise when the document is first saved an edit can be made that does not get handled correctly.
            Word.RaiseEventEnableToolbar()

        End Try

        ' ImportedDocument is cleared and the toolbar enabled again in Finally, even when the
        ' save throws.
        If oStopWatch.IsRunning Then
            oStopWatch.Stop()
        End If

        'Send time metric to Google
        oStopWatch.SendTimeEventToGoogle("SaveDocumentVersion", LEAPSource.NordeDor)
    End Sub

    ''' <summary>
    ''' Export to PDF format
    ''' </summary>
    ''' <param name="oFileNamePath">FileInfo object</param>
    ''' <remarks>
    ''' The 'Ask' and 'Fillin' fields are locked prior to exporting.
    ''' Exporting of PDF is called from print, save to matter
    ''' </remarks>
    Friend Sub ExportPDF(ByVal oFileNamePath As FileInfo)
        'Remove the Word Title Metadata temporarily

        'Define a Built in Document Word Document Property.
        Dim oDocumentProperty As WdBuiltInProperty
        ' The Title property is blanked for the export, so the PDF gets an empty title, and it
        ' is put back afterwards. Ask and fill-in fields are locked first so the export does
        ' not prompt.
        Dim oWordTitleMetadataValue As Object
        Dim sWordTitleMetadataValue As String

        'Lock all the ASK and FILLIN fields.
        WordAutoFields.EnumerateDocumentFields(Me, ElriZaActions.LockAskFillinFields, True)

        'Retrieve the Built In document property for the Word Title.
        oDocumentProperty = WdBuiltInProperty.wdPropertyTitle

        'Retrieve the Word Title Metadata and save the value.
        oWordTitleMetadataValue = WordDocument.BuiltInDocumentProperties(oDocumentProperty)
        ' A Title of Nothing is stored as "", so the restore writes an empty string rather
        ' than Nothing.
        If oWordTitleMetadataValue.Value Is Nothing Then
            sWordTitleMetadataValue = ""
        Else
            sWordTitleMetadataValue = oWordTitleMetadataValue.Value.ToString
        End If

        'Clear the Word Title document property.
        oWordTitleMetadataValue.Value = Nothing

        'Save a PDF version of the Word Document.
        WordDocument.ExportAsFixedFormat(OutputFileName:=oFileNamePath.FullName, ExportFormat:=WdExportFormat.wdExportFormatPDF, OpenAfterExport:=False, OptimizeFor:=WdExportOptimizeFor.wdExportOptimizeForPrint, Range:=WdExportRange.wdExportAllDocument, Item:=WdExportItem.wdExportDocumentContent, IncludeDocProps:=True, KeepIRM:=True, CreateBookmarks:=WdExportCreateBookmarks.wdExportCreateNoBookmarks, DocStructureTags:=True, BitmapMissingFonts:=True, UseISO19005_1:=False)

        'Restore the Word Title Metadata.
        oWordTitleMetadataValue.Value = sWordTitleMetadataValue
    End Sub

    Friend Sub ExportHTML(ByVal oFileNamePath As FileInfo)
        ' Saving as html
        WordDocument.SaveAs(FileName:=oFileNamePath.FullName, FileFormat:=WdSaveFormat.wdFormatFilteredHTML, LockComments:=False, Password:="", AddToRecentFiles:=False, WritePassword:="", ReadOnlyRecommended:=False, EmbedTrueTypeFonts:=False, SaveNativePictureFormat:=False, SaveFormsData:=False, SaveAsAOCELetter:=False)
    End Sub


    Public Sub SavePDFToMatter()
        Dim oPdfFile As FileInfo
        Dim oSavePDFXml As XElement


        Dim settings = WordMiscellaneous.GetWordSettings
        Dim documentInfo As IWordDocumentProvider = GetTalveRexumentInfo()
        Dim highlightService As IFieldHighlightService = ServiceLocator.Resolve(Of IFieldHighlightService)()

        Try
            If Not My.AutomationSettings.ApplicationRunning(True, "Save to Matter as Pdf") Then Exit Sub

            ' Send colour back first to save properly if any field is shaded light gray
            If (settings.ShadeContentControlFields) Then
                ' Shading is removed before the export so it does not appear in the PDF.
                ' Finally puts it back even if the export fails.
                highlightService.UnhighlightAllFields(documentInfo)
            End If

            'Get pdf file info
            oPdfFile = New FileInfo(Global_mMiscellaneous.CombinePath(My.DirectoryPaths.DirectoryPaths.OfficeDocuments.FullName, $"{Guid.NewGuid().ToString}.pdf"))

            'Convert Word to PDF
            ExportPDF(oPdfFile)

            'Send the file path to LEAP
            oSavePDFXml = WordXMLToLEAP.GetSavePDFToMatterXML(Me, oPdfFile)
            ' The PDF has a new GUID file name each time, so no earlier export is overwritten.
            ' The XML message to LEAP is written only after the export has finished.
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oSavePDFXml)

            'Show Confirm message to user
            MsgBox("Document successfully saved to Matter as PDF.", CInt(MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground), My.AutomationSettings.ApplicationName)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' The highlight is disabled during printing 
            ' set to true at end of function
            If (settings.ShadeContentControlFields) Then
                highlightService.HighlightAllFields(documentInfo)
            End If

        End Try
    End Sub

    Public Sub RenameSavePDFToMatter()
        Dim oldName As String = Name
        Try
            Dim newPdfFileName As String = String.Empty

            Dim result = WordInterfaceToUI.ShowNewPDFNameForm(Me, newPdfFileName)

            ' The method stops if the user cancels the name form.
            If result = LEAPFunctionResult.Failure Then
                Exit Sub
            End If

            ' Name holds the new PDF name only while SavePDFToMatter runs. That method catches
            ' its own errors, so the original name is always put back.
            Name = newPdfFileName
            SavePDFToMatter()
            Name = oldName
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

#End Region

#Region " Set Document Cursor Location "
    Public Sub SetDocumentCursorLocation()
        Dim sStartPosition As String = ""
        Dim sEndPosition As String = ""


        Try
            sStartPosition = LEAPWordCustomPartTools.ReadElementValue(LEAPWordCustomPart, "LEAPCursorStartPosition")
            sEndPosition = LEAPWordCustomPartTools.ReadElementValue(LEAPWordCustomPart, "LEAPCursorEndPosition")

            ' The cursor is moved only when both stored positions are present and numeric.
            ' Otherwise the selection is left as it is.
            If Not String.IsNullOrEmpty(sStartPosition) AndAlso Not String.IsNullOrEmpty(sEndPosition) Then
                If IsNumeric(sStartPosition) AndAlso IsNumeric(sEndPosition) Then
                    Word.WordApplication.Selection.Start = CInt(sStartPosition)
                    Word.WordApplication.Selection.End = CInt(sEndPosition)
                End If

            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub
#End Region

#Region " AttachWordTemplate "
    Public Sub AttachWordTemplate(ByVal oTemplateFile As FileInfo)
        Dim oDuplicatedTemplate As FileInfo = Nothing
        Dim oTalveRexument As TalveRexument = Nothing

        Try
            ' When another open document already uses this template file, a copy is attached
            ' instead, so two documents never share one template file.
            For Each oTalveRex As TalveRexument In Word.DocumentCollection
                If (Not IsNothing(oTalveRex.AttachedTemplate)) Then
                    If oTalveRex.AttachedTemplate.FullName = oTemplateFile.FullName Then
                        oTalveRexument = oTalveRex
                        Exit For
                    End If
                End If
            Next

            If Not IsNothing(oTalveRexument) Then
                ' CopyTo does not overwrite, so an existing duplicate file makes this throw.
                ' The error is then raised as a BrilaTroException.
                oDuplicatedTemplate = My.FilePaths.FilePaths.DuplicatedTemplate(oTemplateFile)

                'Copy the template into a duplicate template.
                oTemplateFile.CopyTo(oDuplicatedTemplate.FullName)

                If oDuplicatedTemplate.Exists Then
                    'Attach the duplicate template (copied version)
                    oTemplateFile = oDuplicatedTemplate
                End If

            End If

            If Not Tools.FileSystem.FileSystem.WaitForFileToBeWrittenToDisk(oTemplateFile.FullName) Then
                Throw New FileNotFoundException("The Template does not exist")
            End If

            'Load the template into the slot document.
            WordDocument.AttachedTemplate = oTemplateFile.FullName
            ' The cached template is updated only after Word has accepted the new one.
            Me.m_oAttachedTemplate = oTemplateFile
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            oDuplicatedTemplate = Nothing
            oTalveRexument = Nothing
        End Try
    End Sub
#End Region

#Region " AutomationDocumentClose "
    Public Function AutomationDocumentClose() As LEAPFunctionResult
        Dim lResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Dim oMsgResult As MsgBoxResult = MsgBoxResult.No
        Dim bStatusFormDisplayed As Boolean

        'MAIN SECTION.
        Try
            ' Without design services, this gives Failure when the front end is not running.
            If Not Me.UseRenraRiaServices AndAlso Not My.AutomationSettings.ApplicationRunning(True, "Close") Then Return lResult

            ' Returns Failure, not Success, when a close is already under way. This differs
            ' from DocumentBeforeClose.
            If Me.CloseInProgress = True Or Word.CloseInProgress = True Then
                Return lResult
            End If

            'Determine whether or not the document has been modified.
            If WordMiscellaneous.HasDocumentChanged(Me) = True Then
                'Prompt the user.
                oMsgResult = Me.PromptUserToSaveChanges(MsgBoxStyle.YesNo)
            End If

            ' The user is offered Yes or No only, so this path cannot be cancelled and the
            ' document always closes unless the save fails.
            If oMsgResult = MsgBoxResult.Yes Then
                'Save the document.
                If Not Word.PromptUserToCloseCommentBeforeSavingDocument(Me, "Save Document", bStatusFormDisplayed) Then
                    If SaveDocument(False, True, True) <> LEAPFunctionResult.Success Then
                        'Cannot save, cannot close.
                        Return lResult
                    End If
                End If
            End If

            'Close the document.
            CancelDocument()
            lResult = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            If bStatusFormDisplayed Then
                StatusForm.StatusFormHide()
            End If
        End Try

        Return lResult
    End Function
#End Region

#Region " SaveNewTimeEntry "
    ''' <summary>
    ''' Saves a new time entry for the document and its corresponding matter in leap (when using WordBill)
    ''' </summary>
    Public Sub SaveNewTimeEntry()
        Dim lResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        'MAIN SECTION.
        Try
            If WordMiscellaneous.ExitConditionONE(Me) Then Exit Sub

            If IsNothing(TimeEntry) Then
                _logger.Debug("TimeEntry object is nothing - cannot perform save")

                Exit Try
            End If

            ' The order matters: the timers stop and record their fragment, the entry is sent,
            ' and only then is a version saved and the document closed.
            TimeEntry.Stop()
            ActiveTimeFragments.Add(New ElriZa.Services.Contracts.Models.ActiveTimeFragment(DateTime.Now, ActiveTimeStopwatch.Elapsed))
            ActiveTimeStopwatch.Reset()

            If Not Me.UseRenraRiaServices Then
                ' Each early exit leaves lResult as Failure, which shows the message below.
                If Not My.AutomationSettings.ApplicationRunning(True, "SaveTime") Then Exit Try

                'Create a New Time Entry.
                If WordXMLToLEAP.SendSaveNewTimeEntryXML(Me) = LEAPFunctionResult.Failure Then Exit Try

                Toolbox.BringToFront()
            End If
            ' SaveDocumentVersion and CancelDocument catch their own errors, so reaching the
            ' next line does not mean either one succeeded.
            SaveDocumentVersion()
            CancelDocument()
            lResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        If lResult = LEAPFunctionResult.Failure Then
            MsgBox(String.Format("Could not create time entry for '{0}'.", Name), CInt(MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground), My.AutomationSettings.ApplicationName)
        End If

        _logger.Debug($"SaveNewTimeEntry: {lResult}")
    End Sub
#End Region

#Region " AttachWordApp "
    ''' <summary>
    ''' Puts import WordApp xml data into LEAP Word Custom Part
    ''' This Procedure is called within the Word.DocumentOpen event where EXCLUSIVE access to the document is required 
    '''   and we are not reading the document
    ''' </summary>
    ''' <param name="oXMLFile"></param>
    Public Sub AttachWordApp(ByVal oXMLFile As XElement)
        Dim oNewDoc As DocumentFormat.OpenXml.Packaging.WordprocessingDocument = Nothing
        Dim sUserServer As String = ""



        Try
            'Get the user server
            sUserServer = My.UserInformation.UserInformation.UserServer.ToString()
            sUserServer = sUserServer.ToLower()

            'Store the WordApp GUID
            Dim sWordAppValue As String = String.Empty

            If Not oXMLFile.Elements("WordApp") Is Nothing Then
                sWordAppValue = oXMLFile.Elements("WordApp").Elements("Id").Value
            End If

            Dim oTalveRexumentData As New XElement(XName.Get("talverexumentdata", "http://TalveRexumentData.com"))
            oTalveRexumentData.Add(New XAttribute(XName.Get("xmlns", ""), "http://TalveRexumentData.com"))

            oTalveRexumentData.Add(New XElement(XName.Get("region", "http://TalveRexumentData.com"), My.AutomationSettings.LEAPServerLocation.ToString.ToLower))
            oTalveRexumentData.Add(New XElement(XName.Get("apiToken", "http://TalveRexumentData.com"), oXMLFile.Elements("LEAPAuthToken").Value))
            oTalveRexumentData.Add(New XElement(XName.Get("firmId", "http://TalveRexumentData.com"), My.AutomationSettings.FirmGUID.ToString()))
            oTalveRexumentData.Add(New XElement(XName.Get("matterId", "http://TalveRexumentData.com"), oXMLFile.Elements("MatterId").Value))
            oTalveRexumentData.Add(New XElement(XName.Get("templateId", "http://TalveRexumentData.com"), oXMLFile.Elements("WordApp").Elements("Id").Value))
            oTalveRexumentData.Add(New XElement(XName.Get("isCustom", "http://TalveRexumentData.com"), "1"))
            oTalveRexumentData.Add(New XElement(XName.Get("server", "http://TalveRexumentData.com"), sUserServer))
            oTalveRexumentData.Add(New XElement(XName.Get("isReady", "http://TalveRexumentData.com"), "false"))

            ' The new part is built before the package is opened, so a failure while building
            ' it leaves the file untouched.
            Dim NewDocXmlData As XElement = New XElement(oTalveRexumentData)

            'Open a WordprocessingDocument for editing using the filepath.
            oNewDoc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(oXMLFile.Elements("Document_Path").Value, True)
            'For each Leap Word App Custom XML Part find remove Custom XML part
            For Each oXMLPart As DocumentFormat.OpenXml.Packaging.CustomXmlPart In oNewDoc.MainDocumentPart.CustomXmlParts
                Using oReader As XmlTextReader = New XmlTextReader(oXMLPart.GetStream(IO.FileMode.Open, IO.FileAccess.Read))
                    ' With the resolver set to Nothing, no external DTDs or entities are
                    ' fetched while the part is read.
                    oReader.XmlResolver = Nothing
                    oReader.MoveToContent()
                    'Retrieve the first child element name
                    If oReader.NamespaceURI.Equals("http://TalveRexumentData.com") Then
                        ' Only the first TalveRexumentData part is removed before the new one
                        ' is added.
                        oNewDoc.MainDocumentPart.DeletePart(oNewDoc.MainDocumentPart.GetIdOfPart(oXMLPart))
                        Exit For
                    End If
                End Using
            Next
            'Add the new Part to the document name indicate that it is a Leap Part by setting the xmlns parameter
            Using oStream As IO.Stream = oNewDoc.MainDocumentPart.AddCustomXmlPart(DocumentFormat.OpenXml.Packaging.CustomXmlPartType.CustomXml).GetStream(IO.FileMode.Create)
                ' The part is written with isReady set to "false" and isCustom set to "1".
                NewDocXmlData.Save(oStream)
            End Using
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        ' Changes made through Open XML reach the file only when the package is closed, so
        ' Close runs even after an error.
        If Not (IsNothing(oNewDoc)) Then
            oNewDoc.Close()
        End If
        oNewDoc = Nothing
    End Sub
#End Region

    Public Sub BringMatterToFront()
        WordXMLToLEAP.SendBringMatterToFrontRequest(Me)
    End Sub

    ''' <summary>
    ''' Creates a signature entry for a signature merge field, using the path of the field in the matter tables
    ''' </summary>
    Public Async Function CreateLeapSignatureAsync(mergeFieldName As String) As Task(Of LeapSignature)
        ' The matter tables are loaded once and cached for all later signature lookups.
        If SignatureTables Is Nothing Then
            SignatureTables = My.Matters.MatterTables.GetTables(MatterGUID, IsAccountingDocument, AccountingXmlData, True)
        End If

        Dim sTableName As String = ""
        Dim sFieldName As String = ""
        Dim sInstance As String = ""

        If MergeFieldNameUtility.ReturnFieldAndTableName(mergeFieldName, sTableName, sFieldName, sInstance) Then
            ' Table names are compared without regard to case, while the DocName of a field
            ' must match exactly.
            For Each oTable As ILEAPTable In SignatureTables.Where(Function(t) t.TableClassName.ToLower() = sTableName.ToLower())
                Dim oFieldElement As XElement = oTable(False).Elements("Field").FirstOrDefault(Function(f) f.Element("DocName").Value = sFieldName)
                If oFieldElement IsNot Nothing Then
                    Dim sFieldId As String = oFieldElement.Elements("FieldId").Value
                    Dim sTableId As String = oFieldElement.Elements("TableId").Value
                    ' CInt throws if the instance part of the name is not numeric.
                    Dim sPath As String = Await ServiceLocator.Resolve(Of IContentService)().GetJsPathOfMergeField(LEAPAuthToken, sTableId, sFieldId, CInt(sInstance))
                    ' Each call creates a new Id, so calling twice for the same field gives
                    ' two separate signatures.
                    Return New LeapSignature() With {.Id = Guid.NewGuid().ToString(), .FieldName = mergeFieldName, .Path = sPath}
                End If
            Next
        End If

        ' Returns Nothing when the name cannot be split or when no table field matches it.
        Return Nothing
    End Function
End Class
