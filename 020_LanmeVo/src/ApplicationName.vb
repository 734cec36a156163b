''' <summary>
''' Application names used as the logger's application name and as error captions.
''' </summary>
Friend Class ApplicationName
    Public Const LWB As String = "LWB"
    Public Const LEAP As String = "LEAP"
End Class
