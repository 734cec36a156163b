''' <summary>
''' Captions for the timer toggle: StartTimerLabel reads Resume Timer and StopTimerLabel reads Pause
''' Timer.
''' </summary>
Public Module TimerConstants
    Public Const StartTimerLabel As String = "Resume Timer"
    Public Const StopTimerLabel As String = "Pause Timer"
End Module
