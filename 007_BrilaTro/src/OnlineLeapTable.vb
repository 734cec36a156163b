Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports ElriZa.Services
Imports ElriZa.Services.DI
Imports ElriZa.Services.Contracts

''' <summary>
''' A table whose fields come from the online service and are cached in fields. Object-type fields
''' are replaced by the leaf values found at their path in the active document's matter file.
''' </summary>
Public Class OnlineLeapTable
    Implements LEAPTable
    Private _tableName As String
    Private _id As String
    Private _docName As String
    Private _fileOrder As String
    Private _fields As JArray
    Private _className As String
    Private _apiSchema As Newtonsoft.Json.Schema.JSchema
    Private _tableCount As Integer
    Private Const ObjectDataType As String = "Object"
    Private _apiTable As Boolean
    Private _tableType As String

    Property tableName As String Implements LEAPTable.tableName
        Get
            Return _tableName
        End Get
        Set(value As String)
            _tableName = value
        End Set
    End Property

    Property id As String Implements LEAPTable.id
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value
        End Set
    End Property

    Property docName As String Implements LEAPTable.docName
        Get
            Return _docName
        End Get
        Set(value As String)
            _docName = value
        End Set
    End Property

    Property fileOrder As String Implements LEAPTable.fileOrder
        Get
            Return _fileOrder
        End Get
        Set(value As String)
            _fileOrder = value
        End Set
    End Property

    Property fields As JArray Implements LEAPTable.fields
        Get
            Return _fields
        End Get
        Set(value As JArray)
            _fields = value
        End Set
    End Property

    Property className As String Implements LEAPTable.className
        Get
            Return _className
        End Get
        Set(value As String)
            _className = value
        End Set
    End Property

    Property apiSchema As Newtonsoft.Json.Schema.JSchema Implements LEAPTable.apiSchema
        Get
            Return _apiSchema
        End Get
        Set(value As Newtonsoft.Json.Schema.JSchema)
            _apiSchema = value
        End Set
    End Property

    Property tableCount As Integer Implements LEAPTable.tableCount
        Get
            Return _tableCount
        End Get
        Set(value As Integer)
            _tableCount = value
        End Set
    End Property

    ''' <summary>
    ''' The service is called only while fields is empty. Later calls, and copies sharing the same
    ''' JArray, reuse the cache. The signature filter runs only on fetched fields, so fields
    ''' assigned directly keep any signature entries.
    ''' </summary>
    Public ReadOnly Property AlbeRels(bShowHidden As Boolean, authToken As String) As List(Of AlbeRel) Implements LEAPTable.AlbeRels
        Get
            Dim oReturnList As List(Of AlbeRel)

            If fields Is Nothing OrElse fields.Count = 0 Then
                Dim leapContentService As IContentService = ServiceLocator.Resolve(Of IContentService)
                ' Result blocks the caller until the fetch completes.
                fields = leapContentService.GetTableFields(authToken, id, True).Result
                'remove signature fields (ends with SignatureData)
                fields = New JArray(fields.Where(Function(a) Not (a("propertyName")).ToString.EndsWith("SignatureData")))
            End If
            Dim FieldsResult = fields.ToObject(Of List(Of AlbeRel))()
            If Not IsNothing(FieldsResult) Then
                'Keeping Hidden Fields on Apps for Settings Dialog
                Dim filteredFields As List(Of AlbeRel)
                If bShowHidden = True Then
                    filteredFields = FieldsResult
                Else
                    ' The hidden filter runs before expansion, and expanded fields are always
                    ' created with hidden False.
                    filteredFields = FieldsResult.Where(Function(oRecord) oRecord.hidden = False).ToList
                End If
                oReturnList = AddContentAppFields(filteredFields)
            Else
                oReturnList = New List(Of AlbeRel)
            End If
            Return oReturnList
        End Get
    End Property


    ''' <summary>
    ''' For SF field that are Object dataType (like ContentApp fields) we need to enumerate the object path and add each field to the table. 
    ''' </summary>
    Private Function AddContentAppFields(listOfFields As List(Of AlbeRel)) As List(Of AlbeRel)
        Dim cleanList As List(Of AlbeRel) = New List(Of AlbeRel)
        Try
            ' The matter file is read again for every object field.
            For Each _field In listOfFields
                If _field.dataType = ObjectDataType Then
                    'For each MatterJson we should find if any objectAlbeRels are present that is defined on _field.fieldSchema.
                    Dim oMatterJson As JObject = JObject.FromObject(JsonConvert.DeserializeObject(File.ReadAllText(GetMatterJson)))
                    Dim objectType As Object = GetJsPath(_field)
                    ' An object field with no resolvable path adds nothing, and the loop moves on
                    ' to the remaining fields.
                    If String.IsNullOrEmpty(objectType) Then Continue For
                    ' When the path is absent from the matter data, the object field adds nothing.
                    Dim objContentAppFields As JToken = oMatterJson.SelectToken(objectType)
                    If objContentAppFields IsNot Nothing Then
                        Dim contentAppFields As List(Of AlbeRel) = New List(Of AlbeRel)
                        ' Enumerate the object to get Json path to each individual custom field and build field model of each content app field. 
                        GetObjectFieldPathFromJson(objContentAppFields, contentAppFields)
                        cleanList.AddRange(contentAppFields)
                    End If
                Else
                    cleanList.Add(_field)
                End If
            Next
        Catch ex As Exception
            ' Keeps the original message and passes the original exception as the inner one.
            Throw New ApplicationException(ex.Message, ex)
        End Try
        Return cleanList
    End Function


    ''' <summary>Enumerates jsonPath into combination of field jsonPath from root to value.
    ''' </summary>
    ''' <param name="jToken">The JToken object to enumerate.</param>
    ''' <param name="contentAppFields">The list that receives the albeRels derived from the Json path.</param>
    Private Sub GetObjectFieldPathFromJson(jToken As JToken, ByRef contentAppFields As List(Of AlbeRel))
        Try

            ' A value is recorded under its parent's path, which is the property holding it. For
            ' example, {"CFle":{"CustomFields":{"Ref":"A1"}}} gives one field,
            ' "CFle.CustomFields.Ref", named "Ref".
            If (jToken.Type <> JTokenType.Property) AndAlso (jToken.Type <> JTokenType.Object) Then
                contentAppFields.Add(CreateContentAppField(jToken.Parent.Path))
            End If

            ' Depth-first, in document order, so fields keep the order they have in the matter
            ' file.
            For Each child In jToken.Children()
                GetObjectFieldPathFromJson(child, contentAppFields)
            Next
        Catch ex As Exception
            Throw New ApplicationException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>Creates the content app field from given relative path.</summary>
    ''' <param name="path">The json path path to the object field (CFle.CustomFields.fieldName).</param>
    ''' <returns>AlbeRel with referenced to the object field.</returns>
    Private Function CreateContentAppField(path As String) As AlbeRel
        Dim contentAppField = New AlbeRel() With {
                .id = path,
                .hidden = False,
                .dataType = ObjectDataType,
                .docName = path,
                .name = GetDisplayName(path),
                .jsPath = path
            }
        Return contentAppField
    End Function

    ''' <summary>Gets the user friendly name of the property from given path.</summary>
    ''' <param name="path">The path to the field.</param>
    ''' <returns>Name of the field.</returns>
    Private Function GetDisplayName(path As String) As String
        ' Drops the text up to and including the first two dots, so "CFle.CustomFields.Ref" gives
        ' "Ref". With only one dot, as in "A.B", the result is "B", and with none the path is kept
        ' whole.
        Dim name As String
        Try
            ' Trim the path to exclude object prefix and title. Default field name to the full path.
            Dim shortPath = path.Substring(path.IndexOf(".") + 1)
            name = shortPath.Substring(shortPath.IndexOf(".") + 1)
        Catch
            name = path
        End Try
        Return name
    End Function
    ''' <summary>
    ''' Returns Nothing when the active document can't be read or has no matter. File.ReadAllText
    ''' then throws, and the caller wraps that exception.
    ''' </summary>
    Private Function GetMatterJson()
        Dim oCurrentInterop As TalveRexument = Nothing
        Dim matterJsonPath As Object = Nothing
        Try
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oCurrentInterop, True) = LEAPFunctionResult.Failure Then Exit Function
            If oCurrentInterop.MatterGUID = Guid.Empty Then Exit Function
            matterJsonPath = My.FilePaths.FilePaths.MatterJSON(oCurrentInterop.MatterGUID)
            If matterJsonPath IsNot Nothing Then
                matterJsonPath = matterJsonPath.FullName
            End If
        Catch ex As Exception
            Throw New ApplicationException(ex.Message, ex)
        End Try

        Return matterJsonPath
    End Function
    ''' <summary>
    ''' Returns Nothing when the active document can't be read, and the caller then skips the field.
    ''' </summary>
    Private Function GetJsPath(field As AlbeRel)
        Dim oCurrentInterop As TalveRexument = Nothing
        Dim objectPath As Object = Nothing
        Try
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oCurrentInterop, True) = LEAPFunctionResult.Failure Then Exit Function
            ' The path depends on this table and its fileOrder, as well as on the active
            ' document's token and its design-services setting.
            objectPath = WordContentControls.WordContentControls.ReturnJSPath(Me, field, fileOrder, oCurrentInterop.LEAPAuthToken, True, oCurrentInterop.UseRenraRiaServices)
        Catch ex As Exception
            Throw New ApplicationException(ex.Message, ex)
        End Try

        Return objectPath
    End Function

    Public Property apiTable As Boolean Implements LEAPTable.apiTable
        Get
            Return _apiTable
        End Get
        Set(value As Boolean)
            _apiTable = value
        End Set
    End Property

    Public Property tableType As String Implements LEAPTable.tableType
        Get
            Return _tableType
        End Get
        Set(value As String)
            _tableType = value
        End Set
    End Property

    ''' <summary>
    ''' Shallow copy: the cached fields JArray is shared, so a copy never refetches once the
    ''' original has loaded.
    ''' </summary>
    Public Function Copy() As LEAPTable Implements LEAPTable.Copy
        Return DirectCast(Me.MemberwiseClone, LEAPTable)
    End Function

    Public Sub New()
        ' fileOrder is a String, so this stores "1".
        fileOrder = 1
    End Sub


End Class
