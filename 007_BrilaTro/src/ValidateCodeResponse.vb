''' <summary>
''' Plain data holder with two read-write string properties, ErrorMessage and RunResult, and no
''' logic.
''' </summary>
Public Class ValidateCodeResponse
    Property ErrorMessage As String
    Property RunResult As String
End Class
