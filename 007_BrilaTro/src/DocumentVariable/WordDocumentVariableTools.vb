' Reads, writes, deletes and tests for named variables on a Word document through late-bound COM
' calls, each wrapped in the same retry loop. Every public procedure first checks for a missing
' document and then tries its operation. On the COM error the module names APPLICATION_BUSY it
' sleeps one second and tries again, asking the user after TIMEOUT passes whether to keep waiting.
' Other COM errors end the attempt with the result left at Failure. Each procedure logs its
' outcome through the shared logger, and the loops block the calling thread while they wait.
Imports System.Runtime.InteropServices
Imports ElriZa.Services.Logging
Imports BrilaTro.OfficeApplications.Word

Namespace DocumentVariable
''' <summary>
''' Its procedures are callable anywhere in the assembly without an instance, and share only the
''' constants and logger below.
''' </summary>
Friend Module WordDocumentVariableTools

    ''' <summary>
    ''' HRESULT compared against COMException.ErrorCode; only this code makes the loops wait and
    ''' retry instead of giving up.
    ''' </summary>
    Private Const APPLICATION_BUSY As Long = -2147417846
    ''' <summary>
    ''' On this HRESULT the loops exit without logging the error, leaving the result at Failure or
    ''' at the default return value.
    ''' </summary>
    Private Const DELETED_OBJECT As Long = -2146822463
    ''' <summary>
    ''' Counted in loop passes rather than measured time; each pass sleeps 1000 ms, so 60 passes
    ''' approximate the 60 seconds quoted in the prompt.
    ''' </summary>
    Private Const TIMEOUT As Integer = 60
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordDocumentVariableTools")

    ''' <summary>
    ''' Assigns the value in one late-bound call; the document argument is ByRef but is never
    ''' reassigned here. Failures are only logged, so the caller gets no signal that the write did
    ''' not happen.
    ''' </summary>
    Public Sub SetDocumentVariable(ByRef oDocument As Object, ByVal sVariableName As String, ByVal sVariableValue As String)
        Dim Counter As Integer = 0
        ' Stays Failure unless the assignment returns without throwing; it is used only in the
        ' closing log line.
        Dim rResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        While True
            ' A Nothing document ends the loop at once, before any sleep, so it is never retried.
            If (IsNothing(oDocument)) Then
                _logger.Debug("SetDocumentVariable: Exiting because oDocument is nothing.")
                Exit While
            Else
                Try
                    oDocument.Variables(sVariableName).Value = sVariableValue
                    rResult = LEAPFunctionResult.Success
                    Exit While
                Catch ex As COMException
                    ' ErrorCode holds the exception's HRESULT, which picks between waiting, a
                    ' silent exit and a logged exit.
                    Select Case ex.ErrorCode
                        Case APPLICATION_BUSY
                            ' Logs only on the first busy pass; after Retry the counter restarts
                            ' at 1, so this message is not repeated.
                            If (Counter = 0) Then _logger.Debug("SetDocumentVariable: Waiting becuase Word is Busy.")
                            If Counter >= TIMEOUT Then
                                _logger.Debug("SetDocumentVariable: Timed out waiting for Word to become not busy")
                                ' Style 5 + 48 + 4096 gives Retry and Cancel buttons, an
                                ' exclamation icon and a system-modal box; Nothing adds 0.
                                ' Example: with a busy error on every pass, Counter reaches 60
                                ' after about sixty one-second sleeps and this prompt appears.
                                ' Retry sets Counter to 0, and the increment below makes it 1, so
                                ' the next prompt comes after 59 more busy passes. Any answer but
                                ' Retry ends the loop with Failure.
                                Select Case MsgBox("It has been " & TIMEOUT & " seconds since Microsoft Word has responded. ", Nothing + 5 + 48 + 4096, My.AutomationSettings.ApplicationName)
                                    Case MsgBoxResult.Retry
                                        _logger.Debug("SetDocumentVariable: Waiting another " & TIMEOUT & " for Word to become not busy")
                                        Counter = 0
                                    Case Else
                                        _logger.Debug("SetDocumentVariable: Ignoring Word Busy")
                                        Exit While
                                End Select
                            End If
                        Case DELETED_OBJECT
                            Exit While
                        Case Else
                            _logger.Debug(ex, $"SetDocumentVariable: Unknown Error ({ex.ErrorCode} {ex.Message})")
                            Exit While
                    End Select
                Catch ex As Exception
                    ' Non-COM exceptions are logged and fall through to the sleep and increment,
                    ' so the operation is tried again a second later.
                    _logger.Error(ex)
                End Try
            End If
            ' Reached only when the try did not exit the loop; the counter and the one-second
            ' pause together pace the retries.
            Counter += 1
            Threading.Thread.Sleep(1000)
        End While
        _logger.Debug($"SetDocumentVariable: {rResult} ({sVariableName} = {sVariableValue})")
    End Sub

    ''' <summary>
    ''' Returns the variable's value, or an empty string when the document is Nothing, the user
    ''' cancels a busy wait, or another COM error occurs.
    ''' </summary>
    Public Function ReadDocumentVariable(ByVal oDocument As Object, ByVal sVariableName As String) As String
        ReadDocumentVariable = ""
        Dim Counter As Integer = 0
        Dim rResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        While True
            If (IsNothing(oDocument)) Then
                _logger.Debug("ReadDocumentVariable: Exiting because oDocument is nothing.")
                Exit While
            Else
                Try
                    ' The late-bound Value goes into the function's own return variable, so a
                    ' value read on a later retry replaces the empty default.
                    ReadDocumentVariable = oDocument.Variables(sVariableName).Value
                    rResult = LEAPFunctionResult.Success
                    Exit While
                Catch ex As COMException
                    Select Case ex.ErrorCode
                        Case APPLICATION_BUSY
                            If (Counter = 0) Then _logger.Debug("ReadDocumentVariable: Waiting becuase Word is Busy.")
                            If Counter >= TIMEOUT Then
                                _logger.Debug("ReadDocumentVariable: Timed out waiting for Word to become not busy")
                                Select Case MsgBox("It has been " & TIMEOUT & " seconds since Microsoft Word has responded. ", Nothing + 5 + 48 + 4096, My.AutomationSettings.ApplicationName)
                                    Case MsgBoxResult.Retry
                                        _logger.Debug("ReadDocumentVariable: Waiting another " & TIMEOUT & " for Word to become not busy")
                                        Counter = 0
                                    Case Else
                                        _logger.Debug("ReadDocumentVariable: Ignoring Word Busy")
                                        Exit While
                                End Select
                            End If
                        Case DELETED_OBJECT
                            Exit While
                        Case Else
                            _logger.Debug(ex, $"ReadDocumentVariable: Unknown Error ({ex.ErrorCode} {ex.Message})")
                            Exit While
                    End Select
                Catch ex As Exception
                    _logger.Error(ex)
                End Try
            End If
            Counter += 1
            Threading.Thread.Sleep(1000)
        End While
        ' Logs the value being returned, which is the empty default on every failing path.
        _logger.Debug($"ReadDocumentVariable: {rResult} ({sVariableName} = {ReadDocumentVariable})")
    End Function

    ''' <summary>
    ''' Deletes the variable whose Name matches and captures its value first. Success is reported
    ''' whether or not a match was found.
    ''' </summary>
    Public Sub DeleteDocumentVariable(ByRef oDocument As Object, ByVal sVariableName As String)
        Dim Counter As Integer = 0
        Dim rResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim sLeapGuid As String = Nothing
        While True
            If (IsNothing(oDocument)) Then
                _logger.Debug("DeleteDocumentVariable: Exiting because oDocument is nothing.")
                Exit While
            Else
                Try
                    ' Enumerating lets the value be captured only when the variable is present; a
                    ' busy error anywhere in the scan restarts it from the first variable on the
                    ' next pass.
                    For Each item As Object In oDocument.Variables
                        If item.Name = sVariableName Then
                            ' Captured before Delete so the value is still available to the event
                            ' and the final log line.
                            sLeapGuid = item.Value
                            oDocument.Variables(sVariableName).Delete()
                            Exit For
                        End If
                    Next
                    ' Only the name LEAP_GUID triggers the notification; the captured value is
                    ' converted with ToGUID and passed to Word's deleted event.
                    Select Case sVariableName
                        Case "LEAP_GUID"
                            Word.RaiseEventLEAPGuidDocumentVariableDeleted(sLeapGuid.ToGUID)
                    End Select
                    rResult = LEAPFunctionResult.Success
                    Exit While
                Catch ex As COMException
                    Select Case ex.ErrorCode
                        Case APPLICATION_BUSY
                            If (Counter = 0) Then _logger.Debug("DeleteDocumentVariable: Waiting becuase Word is Busy.")
                            If Counter >= TIMEOUT Then
                                _logger.Debug("DeleteDocumentVariable: Timed out waiting for Word to become not busy")
                                Select Case MsgBox("It has been " & TIMEOUT & " seconds since Microsoft Word has responded. ", Nothing + 5 + 48 + 4096, My.AutomationSettings.ApplicationName)
                                    Case MsgBoxResult.Retry
                                        _logger.Debug("DeleteDocumentVariable: Waiting another " & TIMEOUT & " for Word to become not busy")
                                        Counter = 0
                                    Case Else
                                        _logger.Debug("DeleteDocumentVariable: Ignoring Word Busy")
                                        Exit While
                                End Select
                            End If
                        Case DELETED_OBJECT
                            Exit While
                        Case Else
                            _logger.Debug(ex, $"DeleteDocumentVariable: Unknown Error ({ex.ErrorCode} {ex.Message})")
                            Exit While
                    End Select
                Catch ex As Exception
                    _logger.Error(ex)
                End Try
            End If
            Counter += 1
            Threading.Thread.Sleep(1000)
        End While
        ' Logs the outcome with the captured value, which stays Nothing when no variable matched.
        _logger.Debug($"ReadDocumentVariable: {rResult} ({sVariableName} = {sLeapGuid})")
    End Sub

    ''' <summary>
    ''' Returns True on an exact Name match. False comes both when the name is absent and when the
    ''' scan could not finish; only rResult in the log tells these apart.
    ''' </summary>
    Public Function DocumentVariableExists(ByVal oDocument As Object, ByVal sVariableName As String) As Boolean
        Dim Counter As Integer = 0
        Dim rResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        DocumentVariableExists = False
        While True
            If (IsNothing(oDocument)) Then
                _logger.Debug("DocumentVariableExists: Exiting because oDocument is nothing.")
                Exit While
            Else
                Try
                    ' Variables are visited in order until the first match, so the cost grows with
                    ' the number of variables in the document.
                    For Each item As Object In oDocument.Variables
                        If item.Name = sVariableName Then
                            DocumentVariableExists = True
                            Exit For
                        End If
                    Next
                    ' Reached after a finished scan whether or not a match was found; Success here
                    ' means the scan completed, not that the variable exists.
                    rResult = LEAPFunctionResult.Success
                    Exit While
                Catch ex As COMException
                    Select Case ex.ErrorCode
                        Case APPLICATION_BUSY
                            If (Counter = 0) Then _logger.Debug("DocumentVariableExists: Waiting becuase Word is Busy.")
                            If Counter >= TIMEOUT Then
                                _logger.Debug("DocumentVariableExists: Timed out waiting for Word to become not busy")
                                Select Case MsgBox("It has been " & TIMEOUT & " seconds since Microsoft Word has responded. ", Nothing + 5 + 48 + 4096, My.AutomationSettings.ApplicationName)
                                    Case MsgBoxResult.Retry
                                        _logger.Debug("DocumentVariableExists: Waiting another " & TIMEOUT & " for Word to become not busy")
                                        Counter = 0
                                    Case Else
                                        _logger.Debug("DocumentVariableExists: Ignoring Word Busy")
                                        Exit While
                                End Select
                            End If
                        Case DELETED_OBJECT
                            Exit While
                        Case Else
                            _logger.Debug(ex, $"DocumentVariableExists: Unknown Error ({ex.ErrorCode} {ex.Message})")
                            Exit While
                    End Select
                Catch ex As Exception
                    _logger.Error(ex)
                End Try
            End If
            Counter += 1
            Threading.Thread.Sleep(1000)
        End While
        _logger.Debug($"DocumentVariableExists: {rResult} ({sVariableName} exists: {DocumentVariableExists})")
    End Function
End Module
End Namespace
