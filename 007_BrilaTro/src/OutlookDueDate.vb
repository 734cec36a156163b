' Keeps an Outlook task's due date tied to a critical date. SetDueDate opens the calculator and
' stores both the chosen date and its XML, but only on success. CheckDueDateCriticalDateChange
' looks up the critical date recorded in the task's due-date XML within the task's current
' critical dates. If that date has vanished, it removes the LEAPDueDate property. If the date has
' changed, it asks the user whether to recalculate.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Friend Module OutlookDueDate

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("OutlookDueDate")

    ''' <summary>
    ''' The task is left unchanged unless the calculator returns Success.
    ''' </summary>
    Public Sub SetDueDate(task As IDueDateTask)
        Dim chosenDueDate As Date
        Dim dueDateXml As XElement = Nothing
        If OutlookInterfaceToUI.LaunchCriticalDateCalculator(task, chosenDueDate, dueDateXml) = LEAPFunctionResult.Success Then
            task.TaskItem.DueDate = chosenDueDate
            task.DueDateXML = dueDateXml
        End If
    End Sub

    Public Sub CheckDueDateCriticalDateChange(task As IDueDateTask)

        Try

            ' If either XML is missing, there is nothing to compare, so the method returns without
            ' any prompt.
            If IsNothing(task.DueDateXML) OrElse IsNothing(task.CriticalDatesXML) Then
                Return
            End If

            Dim dueDateCriticalDateJSName = task.DueDateXML.<CriticalDate>.<JSName>.Value
            ' Critical dates are matched by JSName, and the first match wins.
            Dim matchedCriticalDate = task.CriticalDatesXML.Where(Function(oRecord) oRecord.<JSName>.Value = dueDateCriticalDateJSName).FirstOrDefault
            ' No match and an empty value are handled the same way: the property is deleted. An
            ' error during that delete, such as the property being absent, is only logged.
            Dim dateTime As String = If(matchedCriticalDate Is Nothing, Nothing, matchedCriticalDate.<Value>.Value)
            If String.IsNullOrEmpty(dateTime) Then
                Try
                    task.PropertyAccessor.DeleteProperty("LEAPDueDate")

                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                End Try
                Return
            End If


            ' Both strings are parsed with CDate under the current culture and compared as dates.
            ' Texts that differ only in format therefore count as unchanged.
            If CDate(dateTime) <> CDate(task.DueDateXML.<CriticalDate>.<Value>.Value) Then
                ' The task is displayed before the question appears, so the user can see which
                ' item is affected.
                task.TaskItem.Display()
                Dim criticalDateName = String.Empty
                ' DisplayName is preferred over Name. The message gets an empty name if neither
                ' element exists.
                If task.DueDateXML.<CriticalDate>.<DisplayName>.Any Then
                    criticalDateName = task.DueDateXML.<CriticalDate>.<DisplayName>.Value
                ElseIf task.DueDateXML.<CriticalDate>.<Name>.Any Then
                    criticalDateName = task.DueDateXML.<CriticalDate>.<Name>.Value
                End If

                ' Yes recalculates through SetDueDate, and No removes the due-date property.
                Select Case MsgBox(String.Format(My.Resources.MessageTaskCriticalDateChange, criticalDateName, task.MatterFileNumber), MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.AutomationSettings.ApplicationName)
                    Case MsgBoxResult.Yes
                        SetDueDate(task)
                    Case MsgBoxResult.No
                        task.PropertyAccessor.DeleteProperty("LEAPDueDate")
                    Case Else
                        'Do Nothing
                End Select
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

End Module
