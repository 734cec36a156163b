' Represents one table of matter data and builds the field list that callers read through Fields,
' as a "TableFields" or "Fields" XElement. The one-argument constructor builds a custom-fields
' list straight away from the firm info XML and the matter XML. The other constructor loads the
' table definition XML, version-checked against the master table list, and an optional card XML.
' Fields are built lazily by PopulateFields and cached together with the hidden flag they were
' built for. Most failures are logged and shown, then the defaults are kept; only ReloadTableXML
' rethrows, as a BrilaTroException.
Imports BrilaTro.Tools.XML
Imports System
Imports System.IO
Imports System.Xml
Imports System.Collections
Imports System.Drawing
Imports System.Data
Imports System.Linq
Imports System.Xml.Linq
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils.ErrorHandlerUtils
Imports BrilaTro.My.FilePaths
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Friend Class LEAPMatterTable
    Implements ILEAPTable

    Private ReadOnly _logger As ILogger

    ''' <summary>
    ''' Set to True only by LoadTableXML when the table's DeleteCode is neither "0" nor empty;
    ''' nothing in this class sets it back to False.
    ''' </summary>
    Private _IsDeletedTable As Boolean = False
    Private _DisplaySequence As Integer
    ''' <summary>
    ''' Comes from the master table list entry; it is copied into Name and used in log and download
    ''' messages.
    ''' </summary>
    Private _NameFromTableList As String

    ''' <summary>
    ''' LoadTableXML clears this at its start and sets it only after the file loads and passes the
    ''' version check; GetCustomFields sets it directly once the firm info loads.
    ''' </summary>
    Private _IsDownloaded As Boolean = False
    Private _TableId As String
    Private _TableXML As XElement
    Private _BasedOnCard As Boolean
    Private _CardId As String
    ''' <summary>
    ''' Loaded once by LoadCardXML from the card file for CardId; it stays Nothing when there is no
    ''' card id or the file is missing.
    ''' </summary>
    Private _CardXML As XElement = Nothing

    ''' <summary>
    ''' Lazily parsed cache of the matter JSON, read only through MatterJSON.
    ''' </summary>
    Private m_oMatterJSON As JObject
    Private _MatterGUID As Guid

    ''' <summary>
    ''' Cached field list; m_bShowHiddenFields records which bShowHidden value it was built with, so
    ''' Fields can tell when to rebuild.
    ''' </summary>
    Private m_oFields As XElement = Nothing
    Private m_bShowHiddenFields As Boolean

#Region " Properties "
    Public Property IsDeletedTable As Boolean
        Get
            Return _IsDeletedTable
        End Get
        Set
            _IsDeletedTable = Value
        End Set
    End Property

    Public Property DisplaySequence As Integer Implements ILEAPTable.DisplaySequence
        Get
            Return _DisplaySequence
        End Get
        Set
            _DisplaySequence = Value
        End Set
    End Property

    Private Property NameFromTableList As String
        Get
            Return _NameFromTableList
        End Get
        Set
            _NameFromTableList = Value
        End Set
    End Property

    Public Property IsDownloaded As Boolean Implements ILEAPTable.IsDownloaded
        Get
            Return _IsDownloaded
        End Get
        Set
            _IsDownloaded = Value
        End Set
    End Property

    Public Property TableId As String Implements ILEAPTable.TableId
        Get
            Return _TableId
        End Get
        Set
            _TableId = Value
        End Set
    End Property

    Private Property TableXML As XElement
        Get
            Return _TableXML
        End Get
        Set
            _TableXML = Value
        End Set
    End Property

    Private Property BasedOnCard As Boolean Implements ILEAPTable.BasedOnCard
        Get
            Return _BasedOnCard
        End Get
        Set
            _BasedOnCard = Value
        End Set
    End Property

    Public Property CardId As String Implements ILEAPTable.CardId
        Get
            Return _CardId
        End Get
        Set
            _CardId = Value
        End Set
    End Property

    Private Property CardXML As XElement
        Get
            Return _CardXML
        End Get
        Set
            _CardXML = Value
        End Set
    End Property

    Private Property MatterGUID As Guid
        Get
            Return _MatterGUID
        End Get
        Set
            _MatterGUID = Value
        End Set
    End Property

    Private ReadOnly Property MatterJSON As JObject
        Get
            If IsNothing(m_oMatterJSON) Then
                ' The whole file is parsed on first use and then reused; a missing file or a root
                ' that is not a JSON object throws here, and PopulateFields catches that.
                m_oMatterJSON = DirectCast(JsonConvert.DeserializeObject(File.ReadAllText(FilePaths.MatterJSON(MatterGUID).FullName)), JObject)
            End If
            Return m_oMatterJSON
        End Get
    End Property

#End Region

#Region "Standard, from Interface"
    Public ReadOnly Property TableClassName As String Implements ILEAPTable.TableClassName
        Get
            If TableXML IsNot Nothing Then
                ' Requires the loaded table XML to carry a ClassName attribute on its root
                ' element.
                Return TableXML.Attribute("ClassName").Value
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Builds the custom-fields list at construction, and GetCustomFields also sets TableId, Name,
    ''' DisplaySequence and IsDownloaded. The flag starts as True, so Fields(True) returns this list
    ''' without rebuilding it.
    ''' </summary>
    Public Sub New(oMatterGUID As Guid)
        _logger = LoggerFactory.Create("LEAPMatterTable")

        MatterGUID = oMatterGUID
        m_oFields = GetCustomFields(oMatterGUID)
        m_bShowHiddenFields = True
    End Sub
    ''' <summary>
    ''' TableId must be set before LoadTableXML and CardId before LoadCardXML, because both read
    ''' them. m_oFields starts as Nothing here, so the first Fields call always builds the list.
    ''' </summary>
    Public Sub New(oMatterGUID As Guid, iTableId As String, iDisplaySequence As Integer, sCardID As String)
        _logger = LoggerFactory.Create("LEAPMatterTable")

        MatterGUID = oMatterGUID
        TableId = iTableId
        DisplaySequence = iDisplaySequence

        ' An empty card id leaves CardId as Nothing, so LoadCardXML does nothing.
        If Not String.IsNullOrEmpty(sCardID) Then
            CardId = sCardID
        End If
        LoadTableXML()
        LoadCardXML()
    End Sub

#Region "Standard, from Interface"
    Public ReadOnly Property Fields(bShowHidden As Boolean) As XElement Implements ILEAPTable.Fields
        Get
            Dim oResult As XElement = m_oFields

            ' Table "-4" never rebuilds: it returns whatever m_oFields holds, even Nothing,
            ' whatever bShowHidden is.
            If TableId = "-4" Then
                Return oResult
            Else
                ' Rebuilds when the flag differs from the cached one or nothing is cached yet. For
                ' example, Fields(True) then Fields(False) rebuilds, and a second Fields(False)
                ' reuses the cache. If PopulateFields returns Nothing, every later call tries
                ' again.
                If Not (bShowHidden = m_bShowHiddenFields) OrElse (m_oFields Is Nothing) Then
                    oResult = PopulateFields(bShowHidden)
                    m_oFields = oResult
                    m_bShowHiddenFields = bShowHidden
                End If
                Return oResult
            End If
        End Get
    End Property

    Public Property Name As String Implements ILEAPTable.Name
#End Region

    ''' <summary>
    ''' Returns Success only when the record request succeeds and the reload that follows marks the
    ''' table downloaded.
    ''' </summary>
    Private Function Download() As LEAPFunctionResult
        Dim oLEAPRequest As New LEAPRequest
        Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            'There is no download for this table so skip
            If TableId = "-1" Then Exit Try

            ' A failed request leaves the result as Failure and skips the reload.
            If oLEAPRequest.DownloadRecord(LEAPRequestDownloadRecordTypes.Table, TableId, $"Downloading the {NameFromTableList} table ...") <> LEAPFunctionResult.Success Then Exit Try

            ' Reloads from disk with the default version check, so IsDownloaded reflects the file
            ' just fetched.
            LoadTableXML()

            If Not IsDownloaded Then Exit Try

            oResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            'Accepted: Functionality is to ignore errors here.
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oLEAPRequest = Nothing
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Without a master table list entry, IsDownloaded stays False and TableXML, Name and
    ''' BasedOnCard keep their earlier values.
    ''' </summary>
    Private Sub LoadTableXML(Optional bPerformVersionCheck As Boolean = True)

        'Accepted: Functionality is to ignore errors here.

        Dim oTableXMLFromMasterTableList As XElement = Nothing
        Try
            ' Table "-1" returns before anything is reset, so IsDownloaded keeps its earlier value
            ' and the closing debug line is not written.
            If TableId = "-1" Then Exit Sub

            ' Cleared before any check, so any early exit below reports the table as not
            ' downloaded.
            IsDownloaded = False

            oTableXMLFromMasterTableList = My.Tables.TableInformation.GetTableXMLFromTableList(TableId)
            If Not IsNothing(oTableXMLFromMasterTableList) Then
                NameFromTableList = oTableXMLFromMasterTableList.<Name>.Value
                BasedOnCard = oTableXMLFromMasterTableList.<BasedOnCard>.Value.ToBoolean()
                Name = NameFromTableList

                If Not FilePaths.TableXML(TableId).Exists Then
                    _logger.Debug($"{NameFromTableList} file does not exist")
                    Exit Try
                End If
                ' A failed load leaves IsDownloaded False.
                If LoadXMLFile(TableXML, FilePaths.TableXML(TableId).FullName, True, 5, True) = LEAPFunctionResult.Failure Then Exit Try

                _logger.Debug($"{NameFromTableList} List Version: {oTableXMLFromMasterTableList.<Version>.Value} | Table Version: {TableXML.<Version>.Value}")
                'Check downloaded version is not lower than the MasterTableList to see if IsDownloaded.
                If bPerformVersionCheck Then
                    ' Compared only when both versions are numeric. A file version of 3 against a
                    ' list version of 4 exits as not downloaded; 5 against 4, or any non-numeric
                    ' value, counts as downloaded.
                    If IsNumeric(TableXML.<Version>.Value) AndAlso IsNumeric(oTableXMLFromMasterTableList.<Version>.Value) Then
                        If CLng(TableXML.<Version>.Value) < CLng(oTableXMLFromMasterTableList.<Version>.Value) Then Exit Try
                    End If
                End If

                IsDownloaded = True

                'Check DeleteCode for Deleted Tables i.e. WorkItem
                If (Not IsNothing(TableXML.<DeleteCode>.FirstOrDefault)) Then
                    ' A DeleteCode such as "1" marks the table deleted; IsDownloaded stays True.
                    If (TableXML.<DeleteCode>.Value <> "0") AndAlso (TableXML.<DeleteCode>.Value <> String.Empty) Then
                        IsDeletedTable = True
                    End If
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            'Accepted: Functionality is to ignore errors here.
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        ' Also runs after a caught error, so the log always reports the final state.
        _logger.Debug($"{NameFromTableList} downloaded: {IsDownloaded}")
    End Sub

    ''' <summary>
    ''' Merges the table's own fields, the card table's fields when the table is based on a card,
    ''' and the card custom fields, plus the legal aid fields for a UK "Matter" table. Returns
    ''' Nothing when TableXML is missing.
    ''' </summary>
    Private Function PopulateFields(bShowHidden As Boolean) As XElement
        Dim oResult As XElement = Nothing
        Dim oCardXML As XElement = Nothing
        Try
            ' Fields(True) returns the cache directly for "-4", so this does not loop back into
            ' PopulateFields.
            If TableId = "-4" Then
                oResult = Fields(True)
                Exit Try
            End If
            If IsNothing(TableXML) Then
                Exit Try
            End If

            'We use the card definition fields (card XML) only if table has card fields
            If TableXML.<BasedOnCard>.Value.ToBoolean() Then LoadXMLFile(oCardXML, FilePaths.TableXML(FilePaths.CardTableID).FullName, True, 5, True)


            ' oCardXML is non-Nothing only when the table XML says BasedOnCard and the card table
            ' file at CardTableID loaded.
            If IsNothing(oCardXML) Then
                Dim oTempFields As New XElement("TableFields")
                ' A visible field is always kept, and a hidden one only when bShowHidden is True.
                ' For example, Hidden=true with bShowHidden=False gives (True=False) Or Not True,
                ' which is False. Deleted fields and Internal fields are also dropped unless
                ' content development is enabled. The result is sorted by Name.
                oTempFields.Add((From oRecord As XElement In TableXML.<Fields>.<Field>
                                Where (oRecord.<Hidden>.Value.ToBoolean() = bShowHidden Or Not oRecord.<Hidden>.Value.ToBoolean()) And (oRecord.<DeleteCode>.Value = "0" Or oRecord.<DeleteCode>.Value = "") And (oRecord.Element("Internal") Is Nothing OrElse oRecord.<Internal>.Value = "false" OrElse My.AutomationSettings.ContentDevelopmentEnabled)
                                Order By oRecord.<Name>.Value))
                oResult = New XElement(oTempFields)
            Else
                Dim oTempFields As New XElement("TableFields")
                oTempFields.Add((From oRecord As XElement In TableXML.<Fields>.<Field>
                                 Where (oRecord.<Hidden>.Value.ToBoolean() = bShowHidden Or Not oRecord.<Hidden>.Value.ToBoolean()) And (oRecord.<DeleteCode>.Value = "0" Or oRecord.<DeleteCode>.Value = "") And (oRecord.Element("Internal") Is Nothing OrElse oRecord.<Internal>.Value = "false" OrElse My.AutomationSettings.ContentDevelopmentEnabled)
                                 Order By oRecord.<Name>.Value))

                ' The card table's fields are appended after the table's own fields, and each
                ' group is sorted separately, so the combined list is not sorted as a whole.
                oTempFields.Add((From oRecord As XElement In oCardXML.<Fields>.<Field>
                                Where (oRecord.<Hidden>.Value.ToBoolean() = bShowHidden Or Not oRecord.<Hidden>.Value.ToBoolean()) And (oRecord.<DeleteCode>.Value = "0" Or oRecord.<DeleteCode>.Value = "") And (oRecord.Element("Internal") Is Nothing OrElse oRecord.<Internal>.Value = "false" OrElse My.AutomationSettings.ContentDevelopmentEnabled)
                                Order By oRecord.<Name>.Value))
                oResult = New XElement(oTempFields)

                ' Every field, including those from the card table, is stamped with this table's
                ' id, so the card fields appear to belong to this table.
                For Each Field As XElement In oResult.Elements
                    Field.<TableId>.Value = TableId
                Next
            End If
            ' Card custom fields are appended in both branches, also with this TableId.
            GetCardCustomFields(oResult)

            'Add Matter object LEAP field
            If Name = "Matter" And My.AutomationSettings.LEAPServerLocation = ServerLocation.UK Then
                ' Runs only for a table named "Matter" on a UK server; this is the only place that
                ' reads MatterJSON, through the "matter._legalAid" token.
                FieldUtils.AppendObjectArrayFields(oResult, Me, MatterJSON.SelectToken("matter._legalAid"), "Object")
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            'Accepted: Functionality is to ignore errors here.
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oCardXML = Nothing
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Get custom fields
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCustomFields(oMatterGUID As Guid) As XElement
        Dim oFirmXML As XElement = Nothing
        Dim oMatterXML As XElement = Nothing
        ' The result starts as a "Fields" element with no child elements, so HasElements stays
        ' False until a field is added.
        Dim TempCustomFields As XElement = New XElement("Fields")
        TempCustomFields.Add("")
        Dim oResult As New XElement(TempCustomFields)

        Try
            ' If the firm info does not load, the empty list is returned and DisplaySequence,
            ' IsDownloaded, TableId and Name are left unchanged.
            If Not (LoadXMLFile(oFirmXML, FilePaths.FirmInfoXML.FullName, False, 5, True) = LEAPFunctionResult.Success) Then Exit Try
            ' First pass: one field for each custom field in the firm list whose DeleteCode is 0.
            RegenerateCustomFieldsXML(oFirmXML, oResult)

            DisplaySequence = 1
            IsDownloaded = True
            'for card client custom field table name needs to be exist
            If oResult.HasElements Then
                ' TableId and Name come from the first generated field and from the TableName
                ' attribute of CustomFields; an empty firm list leaves both unchanged.
                TableId = oResult.<Field>.<TableId>.FirstOrDefault.Value
                Name = oFirmXML.<CustomFields>.Attributes("TableName").FirstOrDefault.Value
            End If

            If Not (LoadXMLFile(oMatterXML, FilePaths.MatterXML(oMatterGUID).FullName, False, 5, True) = LEAPFunctionResult.Success) Then Exit Try
            ' Second pass over the matter XML, which appends only the repeated entries described
            ' in RegenerateCustomFieldsXML.
            RegenerateCustomFieldsXML(oFirmXML, oResult, oMatterXML)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            'Accepted: By design.You don't want the user to see an error on the Toolbar for a problem here,
            'Accepted: but would rather they see their fields as "Field Name"
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' This recreates the format of the Matter.xml field format just using the firm customfields list
    ''' </summary>
    ''' <param name="oFirmXML"></param>
    ''' <param name="oFields"></param>
    ''' <param name="oMatterXML"></param>
    ''' <remarks></remarks>
    Private Sub RegenerateCustomFieldsXML(oFirmXML As XElement, ByRef oFields As XElement, Optional oMatterXML As XElement = Nothing)
        Try
            ' When matter XML is supplied it replaces the firm XML as the source; the firm XML is
            ' then used only to look up names.
            Dim oSourceXML As XElement = oFirmXML
            If Not IsNothing(oMatterXML) Then oSourceXML = oMatterXML

            For Each oRecord In oSourceXML.<CustomFields>.<CustomField>.ToList
                ' Only entries whose DeleteCode converts to 0 are used.
                If oRecord.<DeleteCode>.Value.ToInteger() = 0 Then
                    Dim oNewField As New XElement("Field")
                    oNewField.Add(New XElement("TableId", oRecord.<TableId>.Value))
                    oNewField.Add(New XElement("FieldId", oRecord.<FieldId>.Value))
                    oNewField.Add(New XElement("Name", oRecord.<Name>.Value))
                    oNewField.Add(New XElement("Hidden", "false"))
                    oNewField.Add(New XElement("DisplaySequence", oRecord.<DisplaySequence>.Value))
                    oNewField.Add(New XElement("DataType", oRecord.<Type>.Value))

                    Dim oNewFieldN As New XElement(oNewField)
                    If Not IsNothing(oMatterXML) Then
                        ' In the matter pass, TableId is copied from the first field already in
                        ' the list, normalised through ToInteger, so the firm pass must have added
                        ' at least one field first.
                        oNewFieldN.<TableId>.Value = CStr(oFields.<Field>.<TableId>.FirstOrDefault.Value.ToInteger())
                        ' Looks up the firm definition with the same FieldId to supply the display
                        ' name.
                        Dim oCardField As XElement = (From oFirmRecord As XElement In CType(oFirmXML.<CustomFields>.<CustomField>.ToList, System.Collections.Generic.IEnumerable(Of System.Xml.Linq.XElement))
                                                      Where oFirmRecord.<FieldId>.Value.ToString = oNewFieldN.<FieldId>.Value.ToString).FirstOrDefault
                        If oCardField IsNot Nothing Then
                            oNewFieldN.<Name>.Value = oCardField.<Name>.Value
                            ' Only entries with a DisplaySequence above 1 are added, with the
                            ' sequence appended to the name: firm name "Contact" with sequence 2
                            ' becomes "Contact 2". Entries with sequence 1, and entries with no
                            ' firm match, are not added in this pass.
                            If (CInt(oNewFieldN.<DisplaySequence>.Value) > 1) Then
                                oNewFieldN.<Name>.Value = $"{oCardField.<Name>.Value} {oNewFieldN.<DisplaySequence>.Value}"
                                oFields.Add(oNewFieldN)
                            End If
                        End If
                    Else
                        ' The firm pass adds every live field unchanged.
                        oFields.Add(oNewFieldN)
                    End If
                End If
            Next

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            'Accepted: Functionality is to ignore errors here.
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

#Region " Public Common Functions "
    ''' <summary>
    ''' Success only when IsDownloaded is True after the load. For "-1" the load returns early, so
    ''' the earlier IsDownloaded value decides the result. LoadTableXML catches its own errors, so
    ''' the wrap here covers only what escapes it.
    ''' </summary>
    Public Function ReloadTableXML(bPerformVersionCheck As Boolean) As LEAPFunctionResult Implements ILEAPTable.ReloadTableXML
        Dim Result As LEAPFunctionResult

        Result = LEAPFunctionResult.Failure

        Try
            LoadTableXML(bPerformVersionCheck)
            If IsDownloaded Then Result = LEAPFunctionResult.Success
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
        Return Result
    End Function

    Private Sub LoadCardXML()
        'Accepted: Functionality is to ignore errors here.
        Try
            If String.IsNullOrEmpty(CardId) Then
                Exit Try
            End If
            If Not FilePaths.CardXML(CardId).Exists Then
                _logger.Debug($"{NameFromTableList} file does not exist")
                Exit Try
            End If

            LoadXMLFile(CardXML, FilePaths.CardXML(CardId).FullName, True, 5, True)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            'Accepted: Functionality is to ignore errors here.
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Checks if any Card fields are present and converts them into XML fields against the matter to display and populate the data<br />
    ''' Data retrieval occurs during retrieving the CustomFields XML. As the custom ID's are the same for table and card<br />
    ''' Differentiation between table and card item is done by the TableID field<br />
    ''' As the Card is treated like a Card Table, items are imported as source Matter data directly from the Card.xml<br />
    ''' Note: Card Items do not have labels printed unless fields are added to document directly<br /> 
    ''' </summary>
    ''' <param name="oResult"></param>
    Private Sub GetCardCustomFields(ByRef oResult As XElement)
        ' Holds the card fields whose FieldId is a GUID, using the IsGUID extension; no other card
        ' fields are kept.
        Dim oNonHiddenCardXML As List(Of XElement) = New List(Of XElement)
        Dim iUnnamedFieldCount As Integer
        Try
            If IsNothing(CardXML) Then Exit Try

            oNonHiddenCardXML = CardXML.<Fields>.<Field>.ToList _
                .Where(Function(oRecord As XElement) oRecord.<FieldId>.Value.IsGUID()).ToList

            ' Numbers only the unnamed fields: two unnamed fields among named ones become "Custom
            ' Field 1" and "Custom Field 2".
            iUnnamedFieldCount = 0

            For Each oRecord As XElement In oNonHiddenCardXML
                Dim oCardCustomFields As New XElement("Field")
                ' Each card field gets this table's id, is visible, and has DisplaySequence "1"
                ' and DataType "Long Text", whatever the card says.
                oCardCustomFields.Add(New XElement("TableId", TableId))
                oCardCustomFields.Add(New XElement("FieldId", oRecord.<FieldId>.Value))
                oCardCustomFields.Add(New XElement("Name", oRecord.<Name>.Value))
                oCardCustomFields.Add(New XElement("Hidden", "false"))
                oCardCustomFields.Add(New XElement("DisplaySequence", "1"))
                oCardCustomFields.Add(New XElement("DataType", "Long Text"))

                Dim oCardCustomFieldsN As New XElement(oCardCustomFields)
                If String.IsNullOrEmpty(oCardCustomFieldsN.<Name>.Value) Then
                    iUnnamedFieldCount += 1
                    oCardCustomFieldsN.<Name>.Value = $"Custom Field {iUnnamedFieldCount}"
                End If
                ' Adds to the caller's list in place. If an error stops the loop, the fields
                ' already added stay in the list.
                oResult.Add(oCardCustomFieldsN)
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            'If any error, it will only return the default fields. Data not displayed because of error will not break the application
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

#End Region

End Class
