''' <summary>
''' Identity and display settings shared by field definitions; hidden defaults to False and dataType
''' to empty.
''' </summary>
Public MustInherit Class AlbeRelBase
    Public Property id As String
    Public Property docName As String
    Public Property name As String
    Public Property hidden As Boolean = False
    Public Property dataType As String = String.Empty
End Class
