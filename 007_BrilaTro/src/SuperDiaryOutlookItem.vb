''' <summary>
''' Wraps a late-bound Outlook item and accepts only task and appointment items that still answer a
''' property read. For accepted items it exposes a property accessor built from the SuperDiary
''' schema resource and the item's own PropertyAccessor. IsValidItem records the outcome. For
''' rejected items the accessor stays Nothing, which SuperDiaryChecker treats as having no
''' SuperDiary data.
''' </summary>
Public Class SuperDiaryOutlookItem : Implements IOutlookItem

    Private Const ITEM_MOVED_OR_DELETED = "The item has been moved or deleted."

    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger
    Public Property PropertyAccessor As LEAPMAPIPropertyAccessor = Nothing
    Public Property IsValidItem As Boolean Implements IOutlookItem.IsValidItem

    Public Sub New(outlookItem As Object)

        _logger = ElriZa.Services.Logging.LoggerFactory.Create("SuperDiaryOutlookItem")

        If Not outlookItem Is Nothing AndAlso IsValid(outlookItem) Then

            ' Built only for items that passed IsValid, so the item's own PropertyAccessor is read
            ' only from a live task or appointment.
            PropertyAccessor = New LEAPMAPIPropertyAccessor(My.Resources.Resources.SuperDiaryOutlookSchema, outlookItem.PropertyAccessor)
            IsValidItem = True

        Else
            _logger.Debug("Invalid Outlook item given to SuperDiaryOutlookItem.")
            IsValidItem = False
        End If

    End Sub

    Private Function IsValid(ByVal outlookItem As Object) As Boolean

        Dim validItem As Boolean = False
        Dim outlookObject As Object = Nothing

        Try 

            If TypeOf (outlookItem) Is Microsoft.Office.Interop.Outlook.TaskItem Then

                outlookObject = TryCast(outlookItem, Microsoft.Office.Interop.Outlook.TaskItem)

                If Not outlookObject Is Nothing Then

                    ' Reading any property touches the underlying item, so a moved or deleted item
                    ' throws here and validation fails.
                    Dim testAccess = outlookObject.Mileage
                    ' Wasn't an error so we're good
                    validItem = True
                    ' Skips the appointment check once a task is accepted.
                    Exit Try

                End If

            End If

            If TypeOf (outlookItem) Is Microsoft.Office.Interop.Outlook.AppointmentItem Then

                outlookObject = TryCast(outlookItem, Microsoft.Office.Interop.Outlook.AppointmentItem)

                If Not outlookObject Is Nothing Then

                    Dim testAccess = outlookObject.Mileage
                    ' Wasn't an error so we're good
                    validItem = True

                End If

            End If

        Catch ex As Exception

            _logger.Error(ex, Nothing)

            ' Known messages from stale or out-of-sync items are only logged; any other error is
            ' also shown to the user. The first message must match exactly, ignoring case. The
            ' second only needs to appear in the text, ignoring case. The third must appear with
            ' exact case.
            If ex.Message.ToLower = ITEM_MOVED_OR_DELETED.ToLower _
                Or ex.Message.ToLower.Contains("the operation failed") _
                Or (ex.Message.Contains("One or more items in the folder you synchronized do not match.")) Then
            Else
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End If

        End Try

        ' Items of any other type return False without raising an error.
        Return validItem

    End Function

    Public Function GetPropertyAccessor() As LEAPMAPIPropertyAccessor Implements IOutlookItem.GetPropertyAccessor
        Return PropertyAccessor
    End Function

End Class
