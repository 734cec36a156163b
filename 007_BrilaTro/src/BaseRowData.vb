''' <summary>
''' Abstract row base that stores an arbitrary tag object and an image key string.
''' </summary>
Public MustInherit Class BaseRowData
    Public Property Tag As Object
    Public Property ImageKey As String
End Class
