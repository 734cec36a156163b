''' <summary>
''' Contract for a table descriptor that holds JSON field definitions, a JSON schema, a count and
''' type, and a Copy method that returns another LEAPTable. Its default indexed property yields
''' AlbeRel lists from a show-hidden flag and an auth token.
''' </summary>
Public Interface LEAPTable
    Property tableName As String
    Property id As String
    Property docName As String
    Property fileOrder As String
    Property fields As Newtonsoft.Json.Linq.JArray
    Property className As String
    Property apiSchema As Newtonsoft.Json.Schema.JSchema
    Property tableCount As Integer
    Property apiTable As Boolean
    Property tableType As String
    Function Copy() As LEAPTable
    Default ReadOnly Property AlbeRels(bShowHidden As Boolean, authToken As String) As List(Of AlbeRel)
End Interface
