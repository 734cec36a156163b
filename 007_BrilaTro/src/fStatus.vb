' Status window that mirrors Tools.StatusForm: on load it subscribes to that object's message and
' close events, and on close it unsubscribes and disposes itself. Both handlers check whether they
' are on another thread and, if so, re-run through a stored delegate on the form's thread.
Imports ElriZa.Services.Logging


Partial Friend Class fStatus

    Private _logger As ILogger

    Private Sub fStatus_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Handlers left attached would keep being called on this disposed form.
        RemoveHandler Tools.StatusForm.StatusFormMessageUpdated, AddressOf UpdateMessage
        RemoveHandler Tools.StatusForm.StatusFormClose, AddressOf CloseForm
        Dispose()
    End Sub

    Private Sub fStatus_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _logger = LoggerFactory.Create("fStatus")
        Icon = My.AutomationSettings.ApplicationIcon
        lblHeader.Text = My.AutomationSettings.ApplicationName
        Try
            ' A missing application icon throws here; the header image is then skipped and only
            ' logged.
            pbHeader.Image = Drawing.Bitmap.FromHicon(My.AutomationSettings.ApplicationIcon.Handle)
        Catch ex As NullReferenceException
            _logger.Debug(ex, Nothing)
        End Try
        AddHandler Tools.StatusForm.StatusFormMessageUpdated, AddressOf UpdateMessage
        AddHandler Tools.StatusForm.StatusFormClose, AddressOf CloseForm
        ' Shows the current message at once, because no event announced a message set before
        ' loading.
        UpdateMessage()
    End Sub

    Private Delegate Sub DelegateCloseForm()
    Private SafeCloseForm As New DelegateCloseForm(AddressOf CloseForm)
    Private Sub CloseForm()
        ' Closing is skipped while the form is disposing, and a failed Invoke is only logged.
        If Not Me.Disposing Then
            If Me.InvokeRequired Then
                Try
                    Me.Invoke(SafeCloseForm)
                Catch ex As Exception
                    _logger.Debug(ex, Nothing)
                End Try

            Else
                Me.Close()
            End If
        End If

    End Sub

    Private Delegate Sub DelegateUpdateMessage()
    Private SafeUpdateMessage As New DelegateUpdateMessage(AddressOf UpdateMessage)
    Private Sub UpdateMessage()
        If lblText.InvokeRequired Then
            Me.Invoke(SafeUpdateMessage)
        Else
            lblText.Text = Tools.StatusForm.StatusFormMessage
            ' Pumps pending messages so the new text paints even while the UI thread stays busy.
            System.Windows.Forms.Application.DoEvents()
            Me.BringToFront()
            Me.Activate()
        End If
    End Sub

End Class
