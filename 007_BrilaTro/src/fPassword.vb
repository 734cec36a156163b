Friend Class fPassword

    Private m_iAttemptCount As Integer = 0

    ''' <summary>
    ''' Gibt die Passwörter an, die als gültige Passworteingabe akzeptiert werden
    ''' </summary>
    Public Property ExpectedPasswords As New List(Of String)

    ''' <summary>
    ''' Prepare form at load
    ''' </summary>
    Private Sub fPassword_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Tools.Toolbox.PrepareForm(Me, Nothing)
        ' Prepare the images
        pbHeader.Image = My.Resources.Image_Password
        pbWrongPassword.Visible = False
    End Sub

    ''' <summary>
    ''' Password entered
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As System.EventArgs) Handles cmdOK.Click
        ' Exact, case-sensitive match against any entry; with an empty list no input is accepted.
        If ExpectedPasswords.Contains(Me.txtPassword.Text) = True Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            m_iAttemptCount += 1
            pbWrongPassword.Visible = True
            txtPassword.SelectAll()
        End If
        ' Checked after both branches; the third wrong try closes the dialog without setting OK,
        ' so the caller sees a failure.
        If m_iAttemptCount >= 3 Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Hide image on enter
    ''' </summary>
    Private Sub txtPassword_Enter(sender As Object, e As System.EventArgs) Handles txtPassword.Enter
        ' The warning icon stays visible until the field gets focus again.
        pbWrongPassword.Visible = False
    End Sub
End Class
