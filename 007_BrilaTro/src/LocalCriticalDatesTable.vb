' Exposes a matter's critical dates as AlbeRel fields read from the local matter JSON file instead
' of from a service. The constructor fixes the matter guid, the table name and the id. AlbeRels
' then reads and parses the whole file on every call and selects matter.criticalDates. For each
' date it asks CreateDateField, and for confirmable dates also CreateConfirmField, to build
' descriptors whose id, docName, jsPath and propertyName all equal the JSON path of the date or
' confirmed token.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Schema
Imports System.IO

Public Class LocalCriticalDatesTable
    Implements LEAPTable

    ''' <summary>
    ''' Both generated field kinds are tagged with this type.
    ''' </summary>
    Private Const ObjectDataType As String = "Object"
    Private m_matterGuid As Guid
    Private _tableName As String
    Private _id As String
    Private _docName As String
    Private _fileOrder As String
    Private _fields As JArray
    Private _className As String
    Private _apiSchema As JSchema
    Private _tableCount As Integer
    Private _apiTable As Boolean
    Private _tableType As String

    ''' <summary>
    ''' The guid picks the file AlbeRels reads and cannot be changed afterwards.
    ''' </summary>
    Public Sub New(ByVal matterGuid As Guid)
        Me.m_matterGuid = matterGuid
        tableName = "Critical Dates"
        id = "-88" 'This Table id needs to be the same as ID on cloud leapTable for WordStats
    End Sub

    Public Property tableName As String Implements LEAPTable.tableName
        Get
            Return _tableName
        End Get
        Set(value As String)
            _tableName = value
        End Set
    End Property

    Public Property id As String Implements LEAPTable.id
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value
        End Set
    End Property

    Public Property docName As String Implements LEAPTable.docName
        Get
            Return _docName
        End Get
        Set(value As String)
            _docName = value
        End Set
    End Property

    Public Property fileOrder As String Implements LEAPTable.fileOrder
        Get
            Return _fileOrder
        End Get
        Set(value As String)
            _fileOrder = value
        End Set
    End Property

    Public Property fields As JArray Implements LEAPTable.fields
        Get
            Return _fields
        End Get
        Set(value As JArray)
            _fields = value
        End Set
    End Property

    Public Property className As String Implements LEAPTable.className
        Get
            Return _className
        End Get
        Set(value As String)
            _className = value
        End Set
    End Property

    Public Property apiSchema As JSchema Implements LEAPTable.apiSchema
        Get
            Return _apiSchema
        End Get
        Set(value As JSchema)
            _apiSchema = value
        End Set
    End Property

    Public Property tableCount As Integer Implements LEAPTable.tableCount
        Get
            Return _tableCount
        End Get
        Set(value As Integer)
            _tableCount = value
        End Set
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

    Public ReadOnly Property AlbeRels(bShowHidden As Boolean, authToken As String) As List(Of AlbeRel) Implements LEAPTable.AlbeRels
        Get
            ' The file must exist and contain matter.criticalDates; if the selection finds
            ' nothing, the loop below fails on a Nothing token instead of returning an empty list.
            Dim jToken As JToken = CType(JsonConvert.DeserializeObject(File.ReadAllText((My.FilePaths.FilePaths.MatterJSON(m_matterGuid)).FullName)), JObject).SelectToken("matter.criticalDates")
            Dim fieldList = New List(Of AlbeRel)
            ' Each token yielded here is converted to a CriticalDate only to read its name and
            ' isConfirmable flag, while the field paths come from the token itself.
            For Each token In jToken.Children.Values
                Dim CriticalDate = token.ToObject(Of CriticalDate)()
                'Critical Date should have this field. 
                fieldList.Add(CreateDateField(token, CriticalDate.name))
                ' A confirmable date yields two fields: a date named "Hearing" gives "Hearing" and
                ' "Hearing Confirm".
                If CriticalDate.isConfirmable Then
                    'Confirm should have this field. 
                    fieldList.Add(CreateConfirmField(token, CriticalDate.name))
                End If
            Next
            Return fieldList
        End Get
    End Property

    Private Function CreateDateField(oToken As JToken, name As String) As AlbeRel
        ' Each entry needs a "date" child; Path is taken from the root of the parsed file, so for
        ' a child keyed abc it reads "matter.criticalDates.abc.date".
        Dim oDateToken As JToken = oToken.SelectToken("date")
        Dim oDateField As AlbeRel = New AlbeRel() With {
            .id = oDateToken.Path,
            .hidden = False,
            .dataType = ObjectDataType,
            .docName = oDateToken.Path,
            .name = name,
            .jsPath = oDateToken.Path
        }

        ' propertyName is set after the initializer so it can reuse the jsPath already assigned.
        oDateField.propertyName = oDateField.jsPath
        Return oDateField
    End Function

    Private Function CreateConfirmField(oToken As JToken, name As String) As AlbeRel
        ' Needs a "confirmed" child on every date marked confirmable; its path ends in
        ' ".confirmed".
        Dim oConfToken As JToken = oToken.SelectToken("confirmed")
        Dim oConfField As AlbeRel = New AlbeRel() With {
            .id = oConfToken.Path,
            .hidden = False,
            .dataType = ObjectDataType,
            .docName = oConfToken.Path,
            .name = name + " Confirm",
            .jsPath = oConfToken.Path
        }

        oConfField.propertyName = oConfField.jsPath
        Return oConfField
    End Function

    Public Function Copy() As LEAPTable Implements LEAPTable.Copy
        ' The copy is shallow, so it keeps the same matter guid and therefore reads the same file.
        Return DirectCast(Me.MemberwiseClone, LEAPTable)
    End Function

End Class
