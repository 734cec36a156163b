' Keeps a field's original and new names and, in the constructor, splits the new name at its first
' backslash into a bare name and a format switch.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils


Class NameChange


    Property FormatSwitch As String
    Property HasFormatSwitch As Boolean = False
    Property NewFieldNameNoSwitch As String
    Property NewFieldName As String
    Property OriginalFieldName As String

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of NameChange)()

    Public Sub New(sNewName As String, sOriginalName As String)
        NewFieldName = sNewName
        OriginalFieldName = sOriginalName
        FormatSwitchRoutine()
    End Sub

    Private Sub FormatSwitchRoutine()
        Try
            HasFormatSwitch = NewFieldName.Contains("\")
            ' With no backslash, NewFieldNameNoSwitch and FormatSwitch stay Nothing and do not
            ' copy the full name.
            If HasFormatSwitch Then
                Dim loc = NewFieldName.IndexOf("\")
                ' This also drops any spaces before the backslash. For example, "Total \# 0"
                ' gives "Total" and the switch "# 0". A leading backslash gives an empty name.
                NewFieldNameNoSwitch = NewFieldName.Substring(0, loc).TrimEnd()
                ' The switch is everything after the first backslash, so any later backslashes
                ' stay inside it.
                FormatSwitch = NewFieldName.Substring(loc + 1)
            End If
        Catch ex As Exception
            ' A Nothing new name fails in Contains and is logged and shown here.
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

End Class
