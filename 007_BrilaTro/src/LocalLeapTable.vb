' Loads one table definition from local XML files and turns it into lists of AlbeRel field
' descriptors. The constructor runs LoadTableXML and then LoadCardXML, which fill the shared state
' (TableXML, CardXML, tableType, apiSchema, fields) that AlbeRels later reads. For API tables,
' AlbeRels builds fields by walking the decoded JSON schema and then adds the stored field
' records. For other tables, it filters and sorts the table XML and the card default table,
' expands Object fields into child paths using values from the active Word document, and then
' appends the card's custom fields. Most failures are logged and shown, and the caller gets
' partial or empty results instead of an exception.
Imports BrilaTro.My.FilePaths
Imports ElriZa.Common.Contracts
Imports ElriZa.LeapEventsService
Imports BrilaTro.My.Services
Imports BrilaTro.OfficeApplications
Imports BrilaTro.My
Imports BrilaTro.My.Tables
Imports BrilaTro.Tools.XML
Imports BrilaTro.Extensions
Imports ElriZa.Robin
Imports ElriZa.Services
Imports ElriZa.Services.Utils
Imports ValbeLio.Api
Imports ElriZa.Services.Contracts.Services
Imports ElriZa.Services.Logging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Schema
Imports ElriZa.Utilities.Extensions

''' <summary>
''' Every member is filled only by the constructor's two loaders or by property setters. Reading
''' AlbeRels before construction finishes is not supported.
''' </summary>
Public Class LocalLeapTable
    Implements LEAPTable
    ''' <summary>
    ''' Root segment of the jsPath given to schema-derived fields. For example, className "Client"
    ''' gives paths starting with "apiTables.Client.".
    ''' </summary>
    Public Const API_TABLES_PATH_PREFIX As String = "apiTables"
    Private ReadOnly _logger As ILogger
    ''' <summary>
    ''' Marks fields that AddContentAppFields expands into child paths. It is also the dataType
    ''' given to each child field it creates.
    ''' </summary>
    Const ObjectDataType As String = "Object"
    Public Property tableName As String Implements LEAPTable.tableName
    Public Property id As String Implements LEAPTable.id
    Public Property docName As String Implements LEAPTable.docName
    ''' <summary>
    ''' Declared as String but given the integer 1 and the display sequence, so it holds text such
    ''' as "1". GetJsPath passes it on to ReturnJSPath.
    ''' </summary>
    Public Property fileOrder As String = 1 Implements LEAPTable.fileOrder
    Public Property fields As JArray Implements LEAPTable.fields
    Public Property className As String Implements LEAPTable.className
    Public Property apiSchema As JSchema Implements LEAPTable.apiSchema
    Public Property tableCount As Integer Implements LEAPTable.tableCount
    Public Property apiTable As Boolean Implements LEAPTable.apiTable
    Public Property tableType As String Implements LEAPTable.tableType
    Public Property MatterCardId As String

    Public Property JSName As String
    ''' <summary>
    ''' Used mainly in log messages, and it is also copied to tableName. It stays Nothing when the
    ''' table list has no entry for this id.
    ''' </summary>
    Private Property NameFromTableList As String
    ''' <summary>
    ''' Becomes True only when the table XML file exists, loads, and is not older than the table
    ''' list version.
    ''' </summary>
    Public Property IsDownloaded As Boolean = False

    Private Property TableXML As XElement
    Private Property BasedOnCard As Boolean
    Public Property CardId As String
    ''' <summary>
    ''' Stays Nothing when there is no card id or the card file is missing. GetCardCustomFields then
    ''' returns an empty list.
    ''' </summary>
    Private Property CardXML As XElement = Nothing
    ''' <summary>
    ''' Set by LoadTableXML from the table-level DeleteCode element.
    ''' </summary>
    Public Property IsDeletedTable As Boolean = False
    ''' <summary>
    ''' The logger must be created before the loaders because both of them log. CardId must be set
    ''' before LoadCardXML, which exits when CardId is empty.
    ''' </summary>
    Public Sub New(iTableId As String, iDisplaySequence As Integer, sCardID As String, matterCardId As String)
        id = iTableId
        fileOrder = iDisplaySequence
        Me.MatterCardId = matterCardId
        ' An empty or Nothing card id leaves CardId unset, so no card XML is loaded.
        If (Not String.IsNullOrEmpty(sCardID)) Then
            CardId = sCardID
        End If
        _logger = LoggerFactory.Create(NameOf(LocalLeapTable))
        LoadTableXML()
        LoadCardXML()
    End Sub

    ''' <summary>
    ''' Reads the table list entry first, then the table file. The optional version check lets a
    ''' stale local file count as not downloaded.
    ''' </summary>
    Private Sub LoadTableXML(Optional bPerformVersionCheck As Boolean = True)
        Dim TableListXML As XElement = Nothing
        Try
            'Entries table has tableID as -1
            If id = "-1" Then
                Exit Sub
            End If
            ' Reset so that a failed load below reports not downloaded.
            IsDownloaded = False
            'If current Table is an APITable, get APITable schema and fields
            TableListXML = TableInformation.GetTableXMLFromTableList(id)
            ' With no list entry, tableType stays Nothing. AlbeRels then takes the XML route,
            ' where a Nothing TableXML yields an empty list.
            If IsNothing(TableListXML) Then Exit Try
            NameFromTableList = TableListXML.Elements("Name").Value
            JSName = TableListXML.Elements("JSName").Value
            docName = TableListXML.Elements("DocName").Value
            BasedOnCard = TableListXML.Elements("BasedOnCard").Value.toBoolean()
            tableName = NameFromTableList
            tableType = TableListXML.Elements("TableType").Value
            className = TableListXML.Attribute("ClassName").Value
            ' The schema is looked for under both the ApiSchema and APISchema spellings, and the
            ' first non-empty one wins. Its text is Base64-decoded, then parsed. A parse error
            ' jumps to the Catch below.
            If (tableType = "APITable") Then
                If Not String.IsNullOrEmpty(TableListXML.Elements("ApiSchema").Value) Then
                    Dim ApiSchemaBase64Decode As String = TableListXML.Elements("ApiSchema").Value.Base64Decode()
                    apiSchema = JSchema.Parse(ApiSchemaBase64Decode)
                ElseIf Not String.IsNullOrEmpty(TableListXML.Elements("APISchema").Value) Then
                    Dim APISchemaBase64Decode As String = TableListXML.Elements("APISchema").Value.Base64Decode()
                    apiSchema = JSchema.Parse(APISchemaBase64Decode)
                End If
            End If

            ' A missing table file leaves IsDownloaded False and TableXML Nothing.
            If Not FilePaths.TableXML(id).Exists Then
                _logger.Debug($"{NameFromTableList} file does not exist")
                Exit Try
            End If
            'Get Table Details
            Dim loadTableXMLResult As LEAPFunctionResult = XML.LoadXMLFile(TableXML, FilePaths.TableXML(id).FullName, True, 5, True)
            If loadTableXMLResult = LEAPFunctionResult.Failure Then Exit Try
            _logger.Debug($"{NameFromTableList} List Version: {TableListXML.Attribute("Version").Value} | Table Version: {TableXML.Attribute("Version").Value}")
            ' The version check applies only when both versions are numeric. For example, table
            ' version 3 against list version 4 exits here. TableXML stays loaded, but IsDownloaded
            ' stays False and fields and IsDeletedTable are not evaluated.
            If bPerformVersionCheck AndAlso IsNumeric(TableXML.Attribute("Version").Value) AndAlso
               IsNumeric(TableListXML.Attribute("Version").Value) Then
                If CLng(TableXML.Attribute("Version").Value) < CLng(TableListXML.Attribute("Version").Value) Then Exit Try
            End If

            IsDownloaded = True

            ' Keeps only Field elements whose FieldId is a GUID or a number and whose Name is
            ' non-empty. SerializeXNode wraps each one in a JSON object keyed by the element name,
            ' and AlbeRels converts it back to an XElement.
            If (tableType = "APITable" AndAlso Not String.IsNullOrEmpty(TableXML.Elements("Fields").Value)) Then
                Dim SortedFields = TableXML.Elements("Fields").Elements("Field").
                    Where(Function(e) (e.Elements("FieldId").Value.IsGUID OrElse IsNumeric(e.Elements("FieldId").Value)) AndAlso Not String.IsNullOrEmpty(e.Elements("Name").Value)).ToList()
                Dim jArr As New JArray()
                For Each f In SortedFields
                    jArr.Add(JObject.Parse(JsonConvert.SerializeXNode(f)))
                Next
                fields = jArr
            End If

            ' The table counts as deleted when a DeleteCode element exists with any value other
            ' than "0" or empty. For example, "2" sets IsDeletedTable.
            If Not IsNothing(TableXML.Elements("DeleteCode").FirstOrDefault()) AndAlso TableXML.Elements("DeleteCode").Value <> "0" AndAlso TableXML.Elements("DeleteCode").Value <> String.Empty Then
                IsDeletedTable = True
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
        _logger.Debug($"{NameFromTableList} downloaded: {IsDownloaded}")
    End Sub

    ''' <summary>
    ''' Fills CardXML from the card file. The load result is not checked, so CardXML can still be
    ''' Nothing afterwards.
    ''' </summary>
    Private Sub LoadCardXML()
        Try
            If String.IsNullOrEmpty(CardId) Then
                Exit Sub
            End If
            If Not FilePaths.CardXML(CardId).Exists Then
                _logger.Debug($"{NameFromTableList} file does not exist")
                Exit Sub
            End If
            'Get Card Details
            Dim succeeded As LEAPFunctionResult = XML.LoadXMLFile(CardXML, FilePaths.CardXML(CardId).FullName, True, 5, True)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Searches every descendant under FieldAliases for the first one matching the active document.
    ''' With no FieldAliases the result is empty, and with no match it is Nothing.
    ''' CreateAlbeRelFromRecord treats both as "use Name".
    ''' </summary>
    Private Function GetFieldAlias(oRecord As XElement) As String
        Dim sFieldAlias As String = String.Empty

        If oRecord.Elements("FieldAliases").Any() Then
            Dim oTalveRexument As TalveRexument = Word.WordActions.GetTalveRexument()
            sFieldAlias = (From x In oRecord.Elements("FieldAliases").Descendants
                           Where FieldAliasMatch(x, oTalveRexument)
                           Select x.Value).FirstOrDefault()
        End If


        Return sFieldAlias
    End Function

    ''' <summary>
    ''' A missing or empty attribute acts as a wildcard. For example, an alias with MatterTypeId
    ''' "12" and no State matches any document whose MatterTypeId is "12". Comparisons are
    ''' case-sensitive.
    ''' </summary>
    Private Function FieldAliasMatch(oFieldAlias As XElement, oTalveRexument As TalveRexument) As Boolean
        Dim matterId As String = oFieldAlias.Attribute("MatterTypeId")?.Value
        Dim state As String = oFieldAlias.Attribute("State")?.Value
        Return (String.IsNullOrEmpty(matterId) OrElse matterId.Equals(oTalveRexument.MatterTypeId)) AndAlso (String.IsNullOrEmpty(state) OrElse state.Equals(oTalveRexument.State))
    End Function

    ''' <summary>
    ''' A missing element reads as Nothing through the Value axis property. Only propertyName is
    ''' turned into an empty string in that case. The alias replaces Name when it is non-empty.
    ''' </summary>
    Private Function CreateAlbeRelFromRecord(tableId As String, oRecord As XElement) As AlbeRel
        Dim sFieldAlias As String = GetFieldAlias(oRecord)
        Return New AlbeRel With {
            .docName = oRecord.Elements("DocName").Value,
            .dataType = oRecord.Elements("DataType").Value,
            .name = If(String.IsNullOrEmpty(sFieldAlias), oRecord.Elements("Name").Value, sFieldAlias),
            .jsPath = String.Empty,
            .id = oRecord.Elements("FieldId").Value,
            .propertyName = If(oRecord.Elements("JSName").Value, String.Empty)
        }
    End Function

    ''' <summary>
    ''' Returns the fields for the table
    ''' </summary>
    ''' <param name="bShowHidden">True if hidden field are to be returned</param>
    ''' <returns>List of LEAP fields which are in the table</returns>
    Public ReadOnly Property AlbeRels(bShowHidden As Boolean, authToken As String) As List(Of AlbeRel) Implements LEAPTable.AlbeRels
        Get
            ' For API tables, bShowHidden has no effect. Schema fields come first, then stored
            ' field records, and duplicates between the two are kept.
            If tableType = "APITable" Then
                Dim returnFields As List(Of AlbeRel) = New List(Of AlbeRel)()
                If apiSchema IsNot Nothing Then
                    ' Both prefixes grow as GetFieldsFromSchema descends into object properties.
                    ' namePrefix starts empty so docName holds only the path inside the schema.
                    Dim pathStart As String = API_TABLES_PATH_PREFIX & "." & className & "."
                    Dim namePrefix = String.Empty
                    GetFieldsFromSchema(pathStart, namePrefix, apiSchema, returnFields)
                End If
                If fields IsNot Nothing Then
                    For Each field As JToken In fields
                        ' Records were stored as JSON by SerializeXNode and are turned back into
                        ' an XElement so CreateAlbeRelFromRecord can read them.
                        Dim record = field.ToObject(Of XElement)()
                        Dim localAlbeRel As AlbeRel = CreateAlbeRelFromRecord(id, record)
                        returnFields.Add(localAlbeRel)
                    Next
                End If
                Return returnFields

            Else

                Return GetFieldsFromXml(bShowHidden)

            End If


        End Get
    End Property

    ''' <summary>
    ''' Builds the list in this order: the table's own fields, then the card default table fields,
    ''' with Object fields expanded across both. Card custom fields are appended after the expansion
    ''' and are not expanded.
    ''' </summary>
    Private Function GetFieldsFromXml(bShowHidden As Boolean) As List(Of AlbeRel)

        Dim CardDefaultTable As XElement = Nothing
        Dim returnFields As List(Of AlbeRel) = New List(Of AlbeRel)()
        Dim filterFields As List(Of AlbeRel) = New List(Of AlbeRel)()

        Try
            ' Table id "-4" always returns an empty list.
            If (id = "-4") Then Exit Try
            If IsNothing(TableXML) Then
                Exit Try
            End If
            ' The BasedOnCard element of the table file decides whether the shared card table
            ' definition is also read.
            If TableXML.Elements("BasedOnCard").Value.ToBoolean Then
                XML.LoadXMLFile(CardDefaultTable, FilePaths.TableXML(FilePaths.CardTableID).FullName, True, 5, True)
            End If

            ' The Hidden test passes non-hidden fields always and hidden fields only when
            ' bShowHidden is True. For example, Hidden "true" with bShowHidden False gives False
            ' Or False and is excluded. Deleted fields are dropped, as are internal ones unless
            ' Internal is exactly "false" or content development is enabled. Sorting uses the Name
            ' element, not the alias.
            Dim SortedFields = TableXML.Elements("Fields").Elements("Field").
                Where(Function(oRecord) (oRecord.Elements("Hidden").Value.ToBoolean = bShowHidden Or Not oRecord.Elements("Hidden").Value.ToBoolean) And
                          (oRecord.Elements("DeleteCode").Value = "0" Or oRecord.Elements("DeleteCode").Value = "") And
                          (oRecord.Element("Internal") Is Nothing OrElse oRecord.Elements("Internal").Value = "false" OrElse My.AutomationSettings.ContentDevelopmentEnabled)).
                OrderBy(Of String)(Function(oRecord) oRecord.Elements("Name").Value).
                Select(Function(oRecord) CreateAlbeRelFromRecord(id, oRecord)).
                ToList()
            returnFields = SortedFields


            If Not IsNothing(CardDefaultTable) Then
                ' Uses the same filter as above and also drops fields whose JSName ends in
                ' "SignatureData". The records are built with this table's id, and the list is
                ' sorted on its own and appended after the table fields.
                Dim filterSortedFields = CardDefaultTable.Elements("Fields").Elements("Field").
                    Where(Function(oRecord) (oRecord.Elements("Hidden").Value.ToBoolean = bShowHidden Or Not oRecord.Elements("Hidden").Value.ToBoolean) And
                              (oRecord.Elements("DeleteCode").Value = "0" Or oRecord.Elements("DeleteCode").Value = "") And
                              (oRecord.Elements("JSName").Value.EndsWith("SignatureData") = False) And
                              (oRecord.Element("Internal") Is Nothing OrElse oRecord.Elements("Internal").Value = "false" OrElse My.AutomationSettings.ContentDevelopmentEnabled)).
                              OrderBy(Of String)(Function(oRecord) oRecord.Elements("Name").Value).
                              Select(Function(oRecord) CreateAlbeRelFromRecord(id, oRecord)).
                              ToList()
                filterFields = filterSortedFields
            End If

            returnFields.AddRange(filterFields)
            ' Returns a new list, which replaces returnFields, and drops Object fields that cannot
            ' be expanded.
            returnFields = AddContentAppFields(returnFields)
            returnFields.AddRange(GetCardCustomFields())

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        Finally
            CardDefaultTable = Nothing
        End Try
        Return returnFields
    End Function


    ''' <summary>
    ''' Object-typed properties recurse and extend both prefixes. Every other property becomes a
    ''' leaf field unless it is hidden. For example, property "address" with string "city" under
    ''' className "Client" gives jsPath "apiTables.Client.address.city" and docName "address.city".
    ''' A type combining object with another type, such as object or null, does not equal Object and
    ''' becomes one leaf.
    ''' </summary>
    Private Sub GetFieldsFromSchema(pathStart As String, namePrefix As String, currentSchema As JSchema, list As List(Of AlbeRel))

        For Each keyValuePair As KeyValuePair(Of String, JSchema) In currentSchema.Properties
            Dim key As String = keyValuePair.Key
            Dim subSchema As JSchema = keyValuePair.Value
            If subSchema IsNot Nothing Then
                If subSchema.Type = JSchemaType.Object Then
                    Dim newPathStart As String = pathStart & key & "."
                    Dim newNamePrefix As String = namePrefix & key & "."
                    GetFieldsFromSchema(newPathStart, newNamePrefix, subSchema, list)
                Else
                    Dim type As String = String.Empty
                    If subSchema.Type IsNot Nothing Then
                        type = subSchema.Type.ToString()
                    End If
                    Dim format As String = String.Empty
                    If subSchema.Format IsNot Nothing Then
                        format = subSchema.Format
                    End If
                    If Not subSchema.IsHidden() Then
                        Dim field = New AlbeRel
                        field.jsPath = pathStart & key
                        field.id = field.jsPath
                        field.docName = namePrefix & key
                        ' Without a description, the name is built from the property key.
                        If (subSchema.Description Is Nothing) Then
                            field.name = key.ConvertToHumanReadable()
                        Else
                            field.name = subSchema.Description
                        End If


                        field.dataType = type
                        field.format = format
                        ' Array schemas are kept on the field so their item structure stays
                        ' available.
                        If subSchema.Type = JSchemaType.Array Then
                            field.fieldSchema = subSchema
                        End If
                        Dim fieldSampleDataKey = "examples"
                        ' Sample data is copied only when the schema carries an "examples" entry
                        ' in its extension data.
                        If subSchema.ExtensionData.ContainsKey(fieldSampleDataKey) Then
                            field.sampleData = subSchema.ExtensionData(fieldSampleDataKey)
                        End If
                        list.Add(field)
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Gets the list of LEAP fields to add to a table
    ''' </summary>
    ''' <returns></returns>
    Private Function GetCardCustomFields() As List(Of AlbeRel)
        ' Uses only card fields with a GUID FieldId and a Name element. Each becomes a synthetic
        ' record typed "Long Text" and shown as not hidden.
        Dim returnFields As List(Of AlbeRel) = New List(Of AlbeRel)
        Try
            If IsNothing(CardXML) Then
                Exit Try
            End If

            Dim SortedCustomFields = CardXML.Elements("Fields").Elements("Field").ToList().Where(
                                                                    Function(x) x.Elements("FieldId").Value.IsGUID AndAlso
                                                                                x.Element("Name") IsNot Nothing
                                                                          ).ToList()
            For Each field As XElement In SortedCustomFields
                ' A synthetic record is built for CreateAlbeRelFromRecord. It has no DocName or
                ' JSName, so docName is Nothing and propertyName is empty.
                Dim element As New XElement("Field")
                element.Add(New XElement("TableId", id))
                element.Add(New XElement("FieldId", field.Elements("FieldId").Value))
                element.Add(New XElement("Name", field.Elements("Name").Value))
                element.Add(New XElement("Hidden", "false"))
                element.Add(New XElement("DisplaySequence", "1"))
                element.Add(New XElement("DataType", "Long Text"))

                Dim checkbox = New XElement(element)
                Dim cardCustomField As AlbeRel = CreateAlbeRelFromRecord(id, checkbox)
                returnFields.Add(cardCustomField)
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
        Return returnFields
    End Function

    ''' <summary>
    ''' Non-Object fields are kept in their original order. An Object field is replaced by one field
    ''' per leaf of its JSON value in the active document. It is dropped when its path or value is
    ''' empty or the value is not a JSON object. Errors are rethrown carrying only the message.
    ''' </summary>
    Private Function AddContentAppFields(listOfFields As List(Of AlbeRel)) As List(Of AlbeRel)
        Dim newFields As List(Of AlbeRel) = New List(Of AlbeRel)()
        Try
            For Each field As AlbeRel In listOfFields
                If field.dataType = ObjectDataType Then
                    ' Returns Nothing when there is no usable active document, and the field is
                    ' then skipped.
                    Dim jsPath As Object = GetJsPath(field)
                    If String.IsNullOrEmpty(jsPath) Then Continue For
                    Dim jsValue As String = GetJsValue(jsPath)
                    If Not String.IsNullOrEmpty(jsValue) Then
                        Dim item As JObject = TryParseJObject(jsValue)
                        If item IsNot Nothing Then
                            Dim contentApps As List(Of AlbeRel) = New List(Of AlbeRel)()
                            GetObjectFieldPathFromJson(item, contentApps, jsPath)
                            newFields.AddRange(contentApps)
                        End If
                    End If
                Else
                    newFields.Add(field)
                End If
            Next
        Catch ex As Exception
            Throw New ApplicationException(ex.Message)
        End Try
        Return newFields
    End Function

    ''' <summary>
    ''' Returns Nothing for arrays, scalars and invalid JSON instead of throwing.
    ''' </summary>
    Private Function TryParseJObject(json As String) As JObject
        Dim item As JObject = Nothing
        Try
            item = JObject.Parse(json)
        Catch
            'We know it is not an object!!!
        End Try
        Return item
    End Function

    ''' <summary>
    ''' Adds a field for each token that is not a property or object and whose parent is not an
    ''' array. For example, parentPath "matter.client" with
    ''' {"name":"A","a":{"b":1},"phones":["1","2"]} gives "matter.client.name", "matter.client.a.b"
    ''' and "matter.client.phones". The array items are skipped.
    ''' </summary>
    Private Sub GetObjectFieldPathFromJson(jToken As JToken, ByRef contentAppFields As List(Of AlbeRel), parentPath As String)
        Try
            If jToken.Type <> JTokenType.Property AndAlso jToken.Type <> JTokenType.Object AndAlso jToken.Parent.Type <> JTokenType.Array Then
                Dim path As String = parentPath & "." & jToken.Parent.Path
                contentAppFields.Add(CreateContentAppField(path))
            End If

            For Each child As JToken In jToken.Children()
                GetObjectFieldPathFromJson(child, contentAppFields, parentPath)
            Next
        Catch ex As Exception
            Throw New ApplicationException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' id, docName and jsPath all hold the full path, and dataType is Object.
    ''' </summary>
    Private Function CreateContentAppField(path As String) As AlbeRel
        Return New AlbeRel() With {
            .id = path,
            .hidden = False,
            .dataType = ObjectDataType,
            .docName = path,
            .name = GetDisplayName(path),
            .jsPath = path
            }
    End Function

    ''' <summary>
    ''' Drops everything up to the first dot, so "matter.client.name" becomes "client.name". A path
    ''' without a dot gives IndexOf -1 + 1 = 0 and is returned whole.
    ''' </summary>
    Private Function GetDisplayName(path As String) As String
        Dim displayName As String
        Try
            displayName = path.Substring(path.IndexOf(".") + 1)
        Catch
            displayName = path
        End Try
        Return displayName
    End Function

    ''' <summary>
    ''' Guid.Empty returns Nothing without reading any file. Otherwise the matter JSON file is read
    ''' and parsed into a JObject, and errors are rethrown with only the message.
    ''' </summary>
    Private Function GetMatterJson(matterGUID As Guid) As JObject
        Dim jObj As JObject = Nothing
        Try
            If (Not matterGUID = Guid.Empty) Then
                Dim matterJSONfile As IO.FileInfo = FilePaths.MatterJSON(matterGUID)
                If matterJSONfile IsNot Nothing Then
                    jObj = JObject.FromObject(JsonConvert.DeserializeObject(IO.File.ReadAllText(matterJSONfile.FullName)))
                End If
            End If
        Catch ex As Exception
            Throw New ApplicationException(ex.Message)
        End Try
        Return jObj
    End Function

    ''' <summary>
    ''' Needs the active Word document as a TalveRexument. When that fails, Nothing is returned.
    ''' This table, fileOrder and the document's auth token are passed to ReturnJSPath.
    ''' </summary>
    Private Function GetJsPath([field] As AlbeRel)
        Dim talveRexument As TalveRexument = Nothing
        Dim path As Object = Nothing
        Try
            If Word.Word.ReturnActiveDocumentAsTalveRexument(talveRexument, True) = LEAPFunctionResult.Failure Then Exit Try
            path = WordContentControls.WordContentControls.ReturnJSPath(Me, field, fileOrder, talveRexument.LEAPAuthToken, True, talveRexument.UseRenraRiaServices)
        Catch ex As Exception
            Throw New ApplicationException(ex.Message)
        End Try
        Return path
    End Function

    ''' <summary>
    ''' Waits synchronously for the calculation service result. It returns an empty string when no
    ''' active document is available.
    ''' </summary>
    Private Function GetJsValue(path As String)
        Dim talveRexument As TalveRexument = Nothing
        Dim jsVal As String = String.Empty
        Try
            If Word.Word.ReturnActiveDocumentAsTalveRexument(talveRexument, True) = LEAPFunctionResult.Failure Then Exit Try
            jsVal = CalcService.GetJSValue(talveRexument.GetTalveRexumentInfo(), path).Result
        Catch ex As Exception
            Throw New ApplicationException(ex.Message)
        End Try
        Return jsVal
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The copy shares fields, apiSchema, TableXML and
    ''' CardXML with the original, so changing those objects affects both.
    ''' </summary>
    Public Function Copy() As LEAPTable Implements LEAPTable.Copy
        Return MemberwiseClone()
    End Function

End Class
