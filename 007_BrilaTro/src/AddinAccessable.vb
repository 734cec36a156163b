''' <summary>
''' Module containing calls accessable by the AddIn
''' </summary>
Public Module AddinAccessable

    ''' <summary>
    ''' Module members let the host call these without creating an instance.
    ''' </summary>
    Public Sub CleanUp()
        My.AutomationSettings.CleanUp()
    End Sub

    ''' <summary>
    ''' Initialise
    ''' </summary>
    Public Function Initialise(oHostApplication As HostApplicationTypes) As LEAPFunctionResult

        ' The settings' result is returned unchanged.
        Return My.AutomationSettings.Initialise(oHostApplication)
    End Function

    ''' <summary>
    ''' Complete Startup
    ''' </summary>
    Public Function CompleteStartup() As LEAPFunctionResult

        Return My.AutomationSettings.CompleteStartUp

    End Function

End Module
