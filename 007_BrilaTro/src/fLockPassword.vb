''' <summary>
''' Asks for the password that locks or unlocks a document; OK hands it back in Password.
''' </summary>
Public Class fLockPassword
    Inherits Form

    Private ReadOnly txtPassword As New TextBox With {.UseSystemPasswordChar = True, .Location = New Point(12, 36), .Size = New Size(296, 24)}

    Public ReadOnly Property Password As String
        Get
            Return txtPassword.Text
        End Get
    End Property

    Public Sub New()
        Text = My.AutomationSettings.ApplicationName
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(320, 110)
        Controls.Add(New Label With {.Text = "Password:", .Location = New Point(12, 12), .AutoSize = True})
        Controls.Add(txtPassword)
        Dim cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(150, 72), .Size = New Size(76, 26)}
        Dim cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(232, 72), .Size = New Size(76, 26)}
        Controls.AddRange({cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
    End Sub

End Class
