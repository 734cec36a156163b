Namespace OfficeApplications.Outlook.Emails
    Partial Public Module OutlookEmail

        ''' <summary>
        ''' How UpdateEmail treats the shared (Share) document links: ShowUnLinkWindow asks first whether
        ''' to unlink the selected ones; AllowCompleteRelink lets that question cover every shared document
        ''' of the email when the selection holds none.
        ''' </summary>
        Public Class UpdateEmailOptions
            Public Property ShowUnLinkWindow As Boolean
            Public Property AllowCompleteRelink As Boolean
        End Class

        ''' <summary>
        ''' Updates a LEAP email: the shared documents the user agrees to unlink are taken out of it,
        ''' then the email's fields are requested again from LEAP; onWindowClosed runs at the end.
        ''' </summary>
        Public Sub UpdateEmail(oCurrentItem As Object, documentIds As List(Of String), onWindowClosed As Action, Optional options As UpdateEmailOptions = Nothing)
            Dim oPelvaVik As PelvaVik = Nothing
            Try
                If options Is Nothing Then options = New UpdateEmailOptions
                If GetItemFromCollection(oCurrentItem, oPelvaVik) = LEAPFunctionResult.Failure Then Exit Try

                Dim unlinkIds As New List(Of String)(documentIds.Where(Function(id) Not String.IsNullOrEmpty(id)))
                If unlinkIds.Count = 0 AndAlso options.AllowCompleteRelink Then unlinkIds.AddRange(oPelvaVik.ObvoLioIds)

                If options.ShowUnLinkWindow AndAlso unlinkIds.Count > 0 Then
                    If MsgBox($"Unlink {unlinkIds.Count} shared document(s) from this email?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground,
                              AutomationSettings.ApplicationName) = MsgBoxResult.Yes Then
                        RemoveObvoLioAttachments(oCurrentItem, unlinkIds)
                    End If
                End If

                EmailEvent(oCurrentItem, EmailEvents.UpdateEmail, False)
            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                onWindowClosed?.Invoke()
            End Try
        End Sub

    End Module
End Namespace
