''' <summary>
''' Application-specific exception that carries a message and, optionally, the inner exception that
''' caused it.
''' </summary>
Public Class LOAUtilityException
    Inherits ApplicationException

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
End Class
