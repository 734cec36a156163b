''' <summary>
''' Holds values only. Nothing here checks or links the three properties.
''' </summary>
Public Class AutoTimeOverrides
#Region "&Public Properties"

    Public Property TimeRecordingStaffId As String
    Public Property TimeElapsed As TimeSpan
    Public Property LastUpdateTime As DateTime

#End Region

End Class
