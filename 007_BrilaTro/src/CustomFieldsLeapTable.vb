' Builds a fixed field table from a firm XML description of custom fields and implements
' LEAPTable. The constructor turns each child of the CustomFields element into an AlbeRel whose
' JavaScript path sits under matter.customFields, and stores it in a private list. AlbeRels hands
' that list out unchanged. The other interface members are plain backed properties for callers to
' assign, and Copy clones the object shallowly, so copies share the list.
Imports System.Xml.Linq
Imports HtmlAgilityPack
Imports ElriZa.Content.Contracts
Imports ElriZa.Core
Imports ElriZa.Services.Contracts
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Schema

Public Class CustomFieldsLeapTable
    Implements LEAPTable

    Private _apiSchema As JSchema

    Public Property apiSchema As JSchema Implements LEAPTable.apiSchema
        Set(value As JSchema)
            _apiSchema = value
        End Set
        Get
            Return _apiSchema
        End Get
    End Property


    Private _tableCount As Int32

    Public Property tableCount As Int32 Implements LEAPTable.tableCount
        Set(value As Int32)
            _tableCount = value
        End Set
        Get
            Return _tableCount
        End Get
    End Property

    Private _apiTable As Boolean

    Public Property apiTable As Boolean Implements LEAPTable.apiTable
        Set(value As Boolean)
            _apiTable = value
        End Set
        Get
            Return _apiTable
        End Get
    End Property

    Private _tableType As String

    Public Property tableType As String Implements LEAPTable.tableType
        Set(value As String)
            _tableType = value
        End Set
        Get
            Return _tableType
        End Get
    End Property

    Private _tableName As String

    Public Property tableName As String Implements LEAPTable.tableName
        Set(value As String)
            _tableName = value
        End Set
        Get
            Return _tableName
        End Get
    End Property

    Private _id As String

    Public Property id As String Implements LEAPTable.id
        Set(value As String)
            _id = value
        End Set
        Get
            Return _id
        End Get
    End Property

    Private _docName As String

    Public Property docName As String Implements LEAPTable.docName
        Set(value As String)
            _docName = value
        End Set
        Get
            Return _docName
        End Get
    End Property

    Private _fileOrder As String

    Public Property fileOrder As String Implements LEAPTable.fileOrder
        Set(value As String)
            _fileOrder = value
        End Set
        Get
            Return _fileOrder
        End Get
    End Property

    Private _fields As JArray

    Public Property fields As JArray Implements LEAPTable.fields
        Set(value As JArray)
            _fields = value
        End Set
        Get
            Return _fields
        End Get
    End Property

    Private _className As String

    Public Property className As String Implements LEAPTable.className
        Set(value As String)
            _className = value
        End Set
        Get
            Return _className
        End Get
    End Property

    Private m_matterGuid As Guid


    ''' <summary>
    ''' Of the interface properties, only tableName, id and fileOrder are set here; the rest keep
    ''' their defaults until a caller assigns them. The integer 1 is converted to text for the
    ''' String property fileOrder.
    ''' </summary>
    Public Sub New(oFirmXML As XElement)

        tableName = "Custom Fields"
        id = "-4"
        fileOrder = 1

        ' A missing CustomFields element makes Element return Nothing, so this loop throws; an
        ' empty CustomFields element gives an empty list.
        For Each oField In oFirmXML.Element("CustomFields").Elements()

            Dim oCustomField As New AlbeRel

            ' Each Elements(...).Value reads the text of the first matching child, or gives
            ' Nothing if that child is absent.
            oCustomField.id = oField.Elements("FieldId").Value
            oCustomField.name = oField.Elements("Name").Value
            oCustomField.hidden = False
            oCustomField.docName = oField.Elements("DocName").Value
            ' A JSName of clientRef gives the path matter.customFields.clientRef, the same form
            ' GetJSPath returns.
            oCustomField.jsPath = $"matter.customFields.{oField.Elements("JSName").Value}"
            oCustomField.dataType = oField.Elements("Type").Value

            m_listFields.Add(oCustomField)

        Next

    End Sub

    ''' <summary>
    ''' Splits on whitespace, lowercases the first word and capitalises the first letter of each
    ''' later word, leaving the rest of each word as is, so "Client Matter ID" becomes
    ''' "clientMatterID". Any input of two or more characters must contain at least one non-space
    ''' word, because words(0) is always read.
    ''' </summary>
    Private Function ToCamelCase(the_string As String) As String
        ' If there are 0 or 1 characters, just return the string. 
        If (the_string Is Nothing) OrElse (the_string.Length < 2) Then
            Return the_string
        End If

        ' Split the string into words. 
        Dim words As String() = the_string.Split(
        New Char() {},
        StringSplitOptions.RemoveEmptyEntries)

        Dim result As String = words(0).ToLower()
        For i As Integer = 1 To words.Length - 1
            result &=
            words(i).Substring(0, 1).ToUpper() &
            words(i).Substring(1)
        Next i

        Return result
    End Function


    Private Function GetJSPath(jsname As String) As String
        Return $"matter.customFields.{jsname}"
    End Function

    Private m_listFields As New List(Of AlbeRel)
    Private Const ObjectDataType As String = "Object"
    ''' <summary>
    ''' Returns the list built in the constructor by reference, and bShowHidden and AuthToken do not
    ''' affect it. Changes a caller makes to the list are therefore seen by every later caller.
    ''' </summary>
    Public Overloads ReadOnly Property AlbeRels(bShowHidden As Boolean, AuthToken As String) As List(Of AlbeRel) Implements LEAPTable.AlbeRels
        Get

            Return Me.m_listFields

        End Get
    End Property

    ''' <summary>
    ''' MemberwiseClone copies field references, so the copy and the original share m_listFields,
    ''' the fields JArray and the schema object.
    ''' </summary>
    Public Function Copy() As LEAPTable Implements LEAPTable.Copy
        Return CType(Me.MemberwiseClone, LEAPTable)
    End Function

End Class
