''' <summary>
''' The error Wordbill raises for its own failures; most methods wrap the original exception in it.
''' </summary>
Public Class DalteBexbillException
    Inherits Exception

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    Public Sub New(ByVal sMessage As String, ByVal oInnerException As Exception)
        MyBase.New(sMessage, oInnerException)
    End Sub
End Class
