' A modal message dialog that shows either one Ok button or Yes/No buttons, plus a checkbox. After
' the dialog closes, callers read DialogResult and IsDoNotShowChecked.
Imports BrilaTro.Public

Public Class fDoNotShowAgain

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Enum ButtonType
        OkOnly
        YesNo
    End Enum

    Public Sub New(alertType As AlertType, buttonType As ButtonType, alertHeading As String, alertMessage As String)
        InitializeComponent()
        Me.Text = alertHeading
        messageText.Text = alertMessage
        ' OkOnly hides the second button, while YesNo shows it and relabels both buttons.
        Select Case buttonType
            Case ButtonType.OkOnly
                cmdOK.Text = "Ok"
                cmdCancel.Visible = False
            Case ButtonType.YesNo
                cmdCancel.Visible = True
                cmdCancel.Text = "No"
                cmdOK.Text = "Yes"
        End Select
    End Sub

    Public Property IsDoNotShowChecked As Boolean = False

    Private Sub fDoNotShowAgain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' vbEmpty equals DialogResult.None (0), so closing the window without pressing a button
        ' reports No.
        If Me.DialogResult = vbEmpty Then Me.DialogResult = DialogResult.No
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' The property is only ever set to True here and is never cleared, so once set it stays
        ' True for this instance.
        If Me.checkbox.Checked Then
            IsDoNotShowChecked = True
        End If
        ' Setting DialogResult closes a modal form, and the first button reports Yes even when it
        ' is labeled "Ok".
        Me.DialogResult = DialogResult.Yes
    End Sub

    Private Sub fDoNotShowAgain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Icon = PublicInformation.ApplicationIcon
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        If Me.checkbox.Checked Then
            IsDoNotShowChecked = True
        End If
        Me.DialogResult = DialogResult.No
    End Sub
End Class
