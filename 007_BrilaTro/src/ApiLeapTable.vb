' Turns the online service's JSON schema for one table into a flat list of AlbeRel field
' descriptors. AlbeRels passes the auth token to GetFieldsFromSchema, which resolves
' IContentService, waits for GetApiSchema for this table's id, stores the result in apiSchema and
' starts GetFields at the root path. GetFields walks the schema recursively: it descends into
' object-typed properties and adds one AlbeRel for each visible leaf property. className must be
' set before AlbeRels is read, because it is part of every generated path.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Schema
Imports ElriZa.Services
Imports ElriZa.Services.DI
Imports ElriZa.Services.SimpleMessageBus
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Messages.LeapEvent
Imports BrilaTro.Extensions

''' <summary>
''' A table whose fields are read from the online service's JSON schema for this table's id. The
''' schema is fetched again on every AlbeRels call.
''' </summary>
Public Class ApiLeapTable
    Implements LEAPTable
    Private _tableName As String
    Private _id As String
    Private _docName As String
    Private _fileOrder As String
    Private _fields As JArray
    Private _className As String
    ''' <summary>
    ''' Replaced by each AlbeRels read that has a non-blank token, and may become Nothing if the
    ''' service returns no schema.
    ''' </summary>
    Private _apiSchema As JSchema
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

    Property apiSchema As JSchema Implements LEAPTable.apiSchema
        Get
            Return _apiSchema
        End Get
        Set(value As JSchema)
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
    ''' Builds a new list on every read, so each read calls the service again.
    ''' </summary>
    Public ReadOnly Property AlbeRels(bShowHidden As Boolean, authToken As String) As List(Of AlbeRel) Implements LEAPTable.AlbeRels
        Get
            Return GetFieldsFromSchema(authToken)
        End Get
    End Property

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
    ''' A blank or whitespace token returns an empty list without calling the service and leaves
    ''' apiSchema as it was; .Result blocks until the schema task finishes.
    ''' </summary>
    Private Function GetFieldsFromSchema(AuthToken As String) As List(Of AlbeRel)
        Dim oReturnList As List(Of AlbeRel) = New List(Of AlbeRel)
        If (Not String.IsNullOrWhiteSpace(AuthToken)) Then
            Dim leapContentService As IContentService = ServiceLocator.Resolve(Of IContentService)
            apiSchema = leapContentService.GetApiSchema(AuthToken, id).Result
            If (apiSchema IsNot Nothing) Then
                ' With className "Foo" this gives "apiTables.Foo.", while namePrefix starts empty,
                ' so docName never carries the apiTables or class part.
                Dim pathStart As String = "apiTables" & "." & className & "."
                Dim namePrefix As String = String.Empty
                GetFields(pathStart, namePrefix, apiSchema, oReturnList)
            End If

        End If
        Return oReturnList
    End Function

    ''' <summary>
    ''' Object properties add no entry of their own; their children are added with both prefixes
    ''' extended. For example, an object "address" holding "city" gives jsPath
    ''' "apiTables.Foo.address.city" and docName "address.city".
    ''' </summary>
    Private Sub GetFields(pathStart As String, namePrefix As String, currentSchema As JSchema, list As List(Of AlbeRel))
        For Each field In currentSchema.Properties
            If field.Value IsNot Nothing Then
                ' Type is a flags value, so a property typed Object together with Null fails this
                ' equality and is handled as a leaf instead of being descended into.
                If field.Value.Type = JSchemaType.Object Then
                    Dim newPathStart As String = pathStart & field.Key & "."
                    Dim newprefix = namePrefix & field.Key & "."
                    GetFields(newPathStart, newprefix, field.Value, list)
                Else
                    Dim dataType As String = String.Empty
                    ' A combined type prints as its flag names, for example "String, Null"; an
                    ' untyped property leaves dataType empty.
                    If field.Value.Type IsNot Nothing Then dataType = field.Value.Type.ToString
                    Dim fieldFormat As String = String.Empty
                    If field.Value.Format IsNot Nothing Then fieldFormat = field.Value.Format
                    ' The hidden check applies only to leaves, so the children of a hidden object
                    ' property are still added.
                    If field.Value.IsHidden = False Then
                        Dim oReturnField As New AlbeRel
                        oReturnField.jsPath = pathStart & field.Key
                        ' id and jsPath are the same full path, so fields from different tables
                        ' stay distinct through their class segment.
                        oReturnField.id = oReturnField.jsPath
                        oReturnField.docName = namePrefix & field.Key

                        ' The schema description is preferred as the display name; otherwise the
                        ' key is made readable.
                        If field.Value.Description Is Nothing Then
                            oReturnField.name = field.Key.ConvertToHumanReadable
                        Else
                            oReturnField.name = field.Value.Description
                        End If
                        oReturnField.dataType = dataType
                        oReturnField.format = fieldFormat
                        ' Only array fields keep their schema, so callers can inspect the item
                        ' structure.
                        If field.Value.Type = JSchemaType.Array Then
                            oReturnField.fieldSchema = field.Value
                        End If
                        'get best use cases
                        Dim _fieldExamples As String = "examples"
                        ' Copies the non-standard "examples" keyword, which the schema parser
                        ' keeps in ExtensionData.
                        If (field.Value.ExtensionData.ContainsKey(_fieldExamples)) Then
                            oReturnField.sampleData = field.Value.ExtensionData(_fieldExamples)
                        End If
                        list.Add(oReturnField)
                    End If
                End If
            End If
        Next
    End Sub


    Public Function Copy() As LEAPTable Implements LEAPTable.Copy
        ' MemberwiseClone is shallow, so the copy shares the same fields array and apiSchema
        ' objects with the original.
        Return DirectCast(Me.MemberwiseClone, LEAPTable)
    End Function

    Public Sub New()
        ' fileOrder is a String, so the integer 1 is stored as "1".
        fileOrder = 1
    End Sub
    ''' <summary>
    ''' Holds the same text that GetFieldsFromSchema writes at the start of each path.
    ''' </summary>
    Public Const API_TABLES_PATH_PREFIX = "apiTables"
End Class
