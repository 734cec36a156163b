Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

''' <summary>
''' Rename prompt. The caller sets CurrentName, and optionally HeaderText and ValidateFileName, then
''' reads NewName only after an OK result.
''' </summary>
Friend Class fRenameAttachment

    ' Name of document to rename
    Public Property CurrentName As String

    ' New name chosen by the user
    Public Property NewName As String

    ' Optional validation of new name
    Public Property ValidateFileName As Boolean

    Private _logger As ILogger

    'Dimming the value that is given to the  Header Text by the programmer
    Public Property HeaderText As String = "Rename Attachment"

    Private Sub fRenameDocument_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        MyBase.Dispose()
    End Sub

    Private Sub fRenameDocument_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Created before the Try so that both Catch blocks can log.
        _logger = LoggerFactory.Create("fRenameAttachment")

        ' Create tooltip
        Dim tooltip = New ToolTip()
        AddHandler Me.Disposed, Sub() tooltip.Dispose()

        Try

            ' Set primary button color
            ThemeColor.SetPrimaryButtonColor(cmdOK)

            ' Prepare form
            Tools.Toolbox.PrepareForm(Me, Nothing)

            pbHeader.Image = My.Resources.Rename_16

            ' Copy in form header
            lblHeader.Text = HeaderText
            ' The extension is dropped for display, so "report.pdf" shows "report", and NewName
            ' does not get it back.
            txtNewDocumentName.Text = System.IO.Path.GetFileNameWithoutExtension(Me.CurrentName)

            ' Configure tooltip
            tooltip.AutoPopDelay = LEAP_TOOLTIP_DELAY
            ' Must follow the header assignment so the title matches HeaderText.
            tooltip.ToolTipTitle = Me.lblHeader.Text
            tooltip.SetToolTip(lblHeader, My.Resources.ToolTipText_Rename)
            tooltip.SetToolTip(pbHeader, My.Resources.ToolTipText_Rename)

            ' Selected so that typing replaces the current name.
            Me.txtNewDocumentName.SelectAll()

        Catch ex As System.Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ' This local shadows the NewName property. Whitespace-only input is rejected, but the
        ' untrimmed text is what gets stored.
        Dim NewName As String = Me.txtNewDocumentName.Text
        ' Reset so that every early Return keeps the dialog open. Only the OK assignment closes
        ' it.
        Me.DialogResult = System.Windows.Forms.DialogResult.None

        Try

            ' First and foremost, did the user enter a name?
            If String.IsNullOrEmpty(NewName.Trim()) Then
                CallMessages(29)
                Return
            End If

            ' Check that new name is a valid file name
            If Me.ValidateFileName Then
                If Not Tools.FileSystem.FileSystem.ValidateFileName(Me.txtNewDocumentName.Text) Then
                    Return
                End If
            End If

            ' Set new name
            Me.NewName = NewName
            _logger.Debug($"Renaming '{CurrentName}' to '{Me.NewName}'")
            Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Catch ex As System.Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub


End Class
