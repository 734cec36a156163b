' Shared helpers for joining paths, adding a trailing backslash to folder paths and reading loose
' text as a Boolean. It also provides a common error path that logs an exception, shows it to the
' user and copies its text onto a request.
Option Explicit On
Option Strict On
Imports System.IO
Imports ElriZa.Services.Logging


Friend Module mCommon
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("mCommon")

    Friend Function CombinePath(sPathA As String, sPathB As String) As String

        Return FileIO.FileSystem.CombinePath(sPathA, sPathB)

    End Function

    Public Sub ErrorHandler(oException As Exception, Optional ByRef oRequest As LOAUtilityRequest = Nothing)
        _logger.Error(oException, Nothing)
        ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(oException, "LEAP", "")
        ' ErrorMessage receives the exception's full ToString text, including its stack trace, so
        ' a request returned afterwards carries that detail back to its caller.
        If Not IsNothing(oRequest) Then oRequest.ErrorMessage = oException.ToString
    End Sub

    Public Function MakeFolderFormat(sPath As String) As String
        ' "C:\Temp" becomes "C:\Temp\", while "C:\Temp\" is returned unchanged.
        Return CStr(IIf(sPath.EndsWith("\"), sPath, sPath & "\"))
    End Function

    ''' <summary>
    ''' Null or empty text gives False, and the listed words match in any letter case. Other numeric
    ''' text is True only when it converts to a positive whole number, so "2" is True while "0" and
    ''' "-3" are False. Numeric text too large for a Long fails to convert; the error is logged and
    ''' shown, and the result stays False.
    ''' </summary>
    Public Function ToBoolean(sStringValue As String) As Boolean
        ToBoolean = False
        Try
            If (String.IsNullOrEmpty(sStringValue) = True) Then Return False
            Select Case UCase(sStringValue)
                Case "TRUE", "YES", "Y", "OK", "T", "POSITIVE", "TICK"
                    ToBoolean = True
                Case Else
                    If IsNumeric(sStringValue) = True Then
                        If CLng(sStringValue) > 0 Then
                            ToBoolean = True
                        End If
                    End If
            End Select
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Function
End Module
