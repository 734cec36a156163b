''' <summary>
''' Handles error log operations within the Application
''' </summary>
''' <remarks></remarks>
Module mErrorHandling

    'The name of the LEAP Log Name
    Friend Const LEAP_LOG_NAME As String = "LEAP Legal Software Event Log"

    ''' <summary>
    ''' Critical Error Reporting
    ''' </summary>
    ''' <param name="oEx">The Exception that occured</param>
    ''' <remarks></remarks>
    Public Sub ErrorHandler(oEx As Exception,
                            Optional bShowError As Boolean = True)

        Dim sMessage As String = oEx.ToString()
        Dim sBreaker As String = "".PadRight(50, "-")

        '1. Additional Data
        sMessage &= vbNewLine & sBreaker

        For Each oData As Object In oEx.Data

            sMessage &= String.Format("{0}{1}:{0}{2}{0}{3}",
                                      vbNewLine,
                                      oData.Key,
                                      oData.Value,
                                      sBreaker)
        Next

        Call WriteEventLogMessage(sMessage,
                                  EventLogEntryType.Error)

        If bShowError Then

            MsgBox(oEx.Message,
                   MsgBoxStyle.Critical,
                   My.ApplicationSettings.mApplicationSettings.ApplicationName)

            'Show more info if the Ctrl key is pressed
            If My.Computer.Keyboard.CtrlKeyDown Then

                MsgBox(oEx.ToString(),
                       MsgBoxStyle.Critical,
                       My.ApplicationSettings.mApplicationSettings.ApplicationName)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Re-Creates an Event Source for the requested Source Name
    ''' </summary>
    ''' <param name="sSourceName">The requested New Source Name</param>
    ''' <remarks></remarks>
    Private Sub RecreateEventSource(sSourceName As String)

        'Delete the existing source
        If System.Diagnostics.EventLog.SourceExists(sSourceName) Then
            System.Diagnostics.EventLog.DeleteEventSource(sSourceName)
        End If

        'Create the new source
        System.Diagnostics.EventLog.CreateEventSource(sSourceName,
                                                      LEAP_LOG_NAME)

    End Sub

    ''' <summary>
    ''' Writes a message to the DEBUG Console
    ''' </summary>
    ''' <param name="sMessage">The message to write</param>
    ''' <remarks></remarks>
    <DebuggerStepThrough()> _
    Public Sub WriteDebugInfo(sMessage As String)

        Try

            System.Diagnostics.Trace.WriteLine(String.Format("[LCL] [{0}] {1}",
                                                             Threading.Thread.CurrentThread.ManagedThreadId,
                                                             sMessage))

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes a message to the Applications Windows Event Log
    ''' </summary>
    ''' <param name="sMessage">The message to be written</param>
    ''' <param name="oType">The Exception Type that has occured</param>
    ''' <remarks></remarks>
    <DebuggerStepThrough()> _
    Public Sub WriteEventLogMessage(sMessage As String,
                                    oType As EventLogEntryType)

        Dim oEventLog As EventLog = Nothing
        Dim sApplicationName As String = ""

        Try

            sApplicationName = String.Format("{0} Launcher", My.ApplicationSettings.mApplicationSettings.ApplicationName)

            WriteDebugInfo(sMessage)

            If Not System.Diagnostics.EventLog.Exists(LEAP_LOG_NAME) Then : Call RecreateEventSource(sApplicationName) : End If

            oEventLog = New EventLog(LEAP_LOG_NAME)

            oEventLog.Source = sApplicationName

            Using elCurrent As EventLog = oEventLog

                elCurrent.WriteEntry(sMessage,
                                     oType)

            End Using

        Catch exArg As ArgumentException

            'If the source exists, attempt to recreate it
            Try

                RecreateEventSource(sApplicationName)

                Using elRetry As New EventLog(LEAP_LOG_NAME)
                    elRetry.Source = sApplicationName
                    elRetry.WriteEntry(sMessage, oType)
                End Using

            Catch exInner As Exception

                WriteDebugInfo(exInner.ToString)

                'Last ditch effort, write the entry to the default log, and hope we are running with ELEVATED permissions at the moment
                Try : EventLog.WriteEntry(My.ApplicationSettings.mApplicationSettings.ApplicationName, sMessage, oType) : Catch : End Try

            End Try

        Catch ex As Exception

            WriteDebugInfo(ex.ToString())

        End Try

    End Sub

End Module
