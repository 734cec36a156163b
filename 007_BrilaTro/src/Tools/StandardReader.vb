' Drains a process's redirected standard output and error on separate threads, so that neither
' pipe can fill and block the child while the caller waits on the other. AvoidRedirectDeadlock
' starts one worker per redirected stream and joins them. It then returns their text through the
' ByRef arguments and rethrows any exception a worker captured.
Imports System.Threading
Imports ElriZa.Services.Logging
Imports System.Diagnostics
Imports System.IO

Namespace Tools
Module StandardReader
    ''' <summary>
    ''' Shared between caller and worker: the worker sets Output or Exception, and the caller reads
    ''' them only after Join.
    ''' </summary>
    Private Class AvoidRedirectDeadlockData
        Public Thread As Thread
        Public Stream As StreamReader
        Public Output As String
        Public Exception As Exception
    End Class
    
    Private ReadOnly _logger as ILogger = LoggerFactory.Create("StandardReader")

    Public Sub AvoidRedirectDeadlock(oProcess As Process, ByRef sStdOut As String, ByRef sStdError As String)

        If IsNothing(oProcess) = True Then
            Throw New ArgumentException("oProcess must not be NOTHING")
        End If
        Dim oRedirectDataStdOutput As AvoidRedirectDeadlockData = New AvoidRedirectDeadlockData
        Dim oRedirectDataStdError As AvoidRedirectDeadlockData = New AvoidRedirectDeadlockData

        ' A stream that is not redirected gets no thread, and its ByRef argument keeps its
        ' incoming value.
        If oProcess.StartInfo.RedirectStandardOutput = True Then
            oRedirectDataStdOutput.Stream = oProcess.StandardOutput
            oRedirectDataStdOutput.Thread = New Thread(AddressOf AvoidRedirectDeadlockProxy)
            oRedirectDataStdOutput.Thread.Start(oRedirectDataStdOutput)
        End If

        If oProcess.StartInfo.RedirectStandardError = True Then
            oRedirectDataStdError.Stream = oProcess.StandardError
            oRedirectDataStdError.Thread = New Thread(AddressOf AvoidRedirectDeadlockProxy)
            oRedirectDataStdError.Thread.Start(oRedirectDataStdError)
        End If

        ' retrieve data
        If oProcess.StartInfo.RedirectStandardOutput = True Then
            oRedirectDataStdOutput.Thread.Join()
            sStdOut = oRedirectDataStdOutput.Output

            If (IsNothing(oRedirectDataStdOutput.Exception) = False) Then
                ' A stdout read error is thrown before stderr is joined, which leaves sStdError
                ' unchanged.
                Throw oRedirectDataStdOutput.Exception
            End If
        End If

        If oProcess.StartInfo.RedirectStandardError = True Then
            oRedirectDataStdError.Thread.Join()
            sStdError = oRedirectDataStdError.Output

            If (IsNothing(oRedirectDataStdError.Exception) = False) Then
                Throw oRedirectDataStdError.Exception
            End If
        End If
    End Sub


    ''' <summary>
    ''' Storing the exception instead of letting it escape keeps an unhandled worker-thread
    ''' exception from ending the process, and lets the caller rethrow it.
    ''' </summary>
    Private Sub AvoidRedirectDeadlockProxy(oRedirectData As AvoidRedirectDeadlockData)

        With oRedirectData
            Try
                .Output = .Stream.ReadToEnd()
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                .Exception = ex
            End Try
        End With
    End Sub


End Module
End Namespace
