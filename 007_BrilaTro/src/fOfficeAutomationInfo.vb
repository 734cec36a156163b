' Shows a diagnostics form with the current user's identity, staff record, versions and key folder
' paths, plus shortcuts that open those locations. Load applies button styles, creates the logger,
' fills the read-only fields through LoadInformation and then LoadStaffInformation, and copies
' automation settings into the checkboxes and timeout box. Most launch buttons pass a text box's
' value to OpenSomething, which closes the form when the launch succeeds. Settings are written
' back only by cmdClose_Click, so leaving through a launch button keeps none of the edits.
Imports BrilaTro.Tools
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Content.Interop
Imports BrilaTro.Tools.FileSystem

Friend Class fOfficeAutomationInfo
    Inherits Form

    ''' <summary>
    ''' Used by every error handler on the form, so it has to be set before anything that can fail.
    ''' </summary>
    Dim _logger As ILogger

    Private Sub fOfficeAutomationInfo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ThemeColor.SetPrimaryButtonColor(cmdClose)
        ThemeColor.SetSecondaryButtonColor(btnLaunchAutomationDirectory)
        ThemeColor.SetSecondaryButtonColor(cmdLaunchApplicationDirectory)
        ThemeColor.SetSecondaryButtonColor(cmdLaunchTempDirectory)
        ThemeColor.SetSecondaryButtonColor(cmdLaunchApplicationDirectory)
        ThemeColor.SetSecondaryButtonColor(cmdLaunchDataDirectory)
        ThemeColor.SetSecondaryButtonColor(cmdLaunchContentDirectory)
        ThemeColor.SetSecondaryButtonColor(cmdLaunchUserDirectory)
        ThemeColor.SetSecondaryButtonColor(btnAppWiz)
        ThemeColor.SetSecondaryButtonColor(btnShowLog)
        ThemeColor.SetSecondaryButtonColor(cmdDebugView)
        ThemeColor.SetSecondaryButtonColor(cmdUpdate)

        ' The logger is created before LoadInformation because the catch block in
        ' LoadStaffInformation writes to it.
        _logger = LoggerFactory.Create(NameOf(fOfficeAutomationInfo))
        Call Toolbox.PrepareForm(Me, Nothing)
        ' Icons are pulled from the executable and DLL by icon index; index 0 is the first icon in
        ' the file.
        cmdDebugView.Image = FileSystem.GetFileExeDllIcon(My.FilePaths.Dbgview.FullName, ReturnIconSize.LargeIcons, 0)
        btnAppWiz.Image = FileSystem.GetFileExeDllIcon(My.FilePaths.ImageResDLL.FullName, ReturnIconSize.LargeIcons, 82)
        Call LoadInformation()

        ' One ToolTip instance serves all of these buttons and the checkbox.
        Dim tt As New ToolTip()
        tt.SetToolTip(cmdUpdate, "Click to Update the data")
        tt.SetToolTip(cmdDebugView, "Click to launch Debug View")
        tt.SetToolTip(btnShowLog, "Click to display the Automation Log")
        tt.SetToolTip(btnAppWiz, "Click to launch Programs and Features")
        tt.SetToolTip(chkShowConditionalFields, "Click to show Conditional Fields pane")
        ' The checkbox and setting fields below start from stored settings and are persisted only
        ' in cmdClose_Click.
        chkShowConditionalFields.Checked = My.WordSettings.ShowConditionalFields

        chkWriteDebugView.Checked = My.AutomationSettings.WriteDebugView
        chkSendDebugEmails.Checked = My.AutomationSettings.SendDebugEmails
        chkSkipDraftOnTimeAndSend.Checked = My.AutomationSettings.SkipSavingDraftOnTimeAndSend

        waitForMailingsTxt.Text = My.AutomationSettings.WaitForMailings.ToString()

    End Sub

    Private Sub cmdLaunchUserDirectory_Click(sender As Object, e As EventArgs) Handles cmdLaunchUserDirectory.Click

        Call OpenSomething(txtUserDirectory.Text)

    End Sub

    Private Sub cmdLaunchApplicationDirectory_Click(sender As Object, e As EventArgs) Handles cmdLaunchApplicationDirectory.Click

        Call OpenSomething(txtApplicationDirectory.Text)

    End Sub

    Private Sub cmdLaunchDataDirectory_Click(sender As Object, e As EventArgs) Handles cmdLaunchDataDirectory.Click

        Call OpenSomething(txtDataDirectory.Text)

    End Sub

    Private Sub cmdLaunchContentDirectory_Click(sender As Object, e As EventArgs) Handles cmdLaunchContentDirectory.Click

        Call OpenSomething(txtContentDirectory.Text)

    End Sub
    ''' <summary>
    ''' Hands the string to the shell, so a folder opens in a file window and a control panel name
    ''' such as appwiz.cpl opens that applet. On success the form closes without saving settings. On
    ''' failure the form stays open, and the error is logged and shown.
    ''' </summary>
    Private Sub OpenSomething(ByVal sPath As String)

        Try

            System.Diagnostics.Process.Start(sPath)
            Me.Close()

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

    End Sub

    Private Sub cmdLaunchUserListXML_Click(sender As Object, e As EventArgs) Handles cmdLaunchUserListXML.Click
        Call OpenSomething(txtUserList.Text)
    End Sub

    Private Sub cmdUpdate_Click(sender As Object, e As EventArgs) Handles cmdUpdate.Click

        Call LoadInformation()

    End Sub

    ''' <summary>
    ''' Re-reads every value on each call, so the Update button refreshes the fields from the
    ''' current My state.
    ''' </summary>
    Private Sub LoadInformation()

        txtUsername.Text = My.UserInformation.Username
        txtUserID.Text = My.UserInformation.UserGUID.ToString
        txtUserInstance.Text = My.UserInformation.InstanceGUID.ToString
        txtUserDirectory.Text = My.DirectoryPaths.UserInstance.FullName
        txtCDEDirectory.Text = My.DirectoryPaths.CDEUser.FullName
        txtUsername.Text = My.UserInformation.Username
        txtApplicationDirectory.Text = My.DirectoryPaths.Application.FullName
        txtDataDirectory.Text = My.DirectoryPaths.LocalAppData.FullName
        txtContentDirectory.Text = My.DirectoryPaths.Tables.FullName
        txtUserList.Text = My.FilePaths.UserListXML.FullName
        txtAppVersion.Text = My.AutomationSettings.ApplicationVersion
        txtAutomationDirectory.Text = My.DirectoryPaths.OfficeAutomation.FullName
        txtOfficeAutomationVersion.Text = My.Application.Info.Version.ToString()

        Call LoadStaffInformation()

    End Sub

    ''' <summary>
    ''' Staff fields are only overwritten, never cleared. When this exits early, the values from an
    ''' earlier load stay visible.
    ''' </summary>
    Private Sub LoadStaffInformation()
        Dim xmlCurrentStaff As XElement = Nothing

        Try

            ' A Guid compared with Nothing tests for Guid.Empty, so a user with no staff record
            ' leaves the staff fields untouched.
            If My.Staff.StaffGUID = Nothing Then Exit Sub
            txtStaffGUID.Text = My.Staff.StaffGUID.ToString
            ' Any result ranked above Success counts as a failure and stops quietly, without
            ' showing an error.
            If XML.LoadXMLFile(xmlCurrentStaff, My.FilePaths.StaffXML(My.Staff.StaffGUID).FullName, False, 5, True) > LEAPFunctionResult.Success Then Exit Sub
            ' When FirstName or LastName is missing, Value returns Nothing and the interpolation
            ' prints it as empty, so the text can be a lone name with a stray space.
            txtStaffName.Text = $"{xmlCurrentStaff.<FirstName>.Value} {xmlCurrentStaff.<LastName>.Value}"
            txtStaffInitials.Text = xmlCurrentStaff.<Initials>.Value

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            xmlCurrentStaff = Nothing
        End Try

    End Sub

    Private Sub cmdDebugView_Click(sender As Object, e As EventArgs) Handles cmdDebugView.Click

        Call OpenSomething(My.FilePaths.Dbgview.FullName)

    End Sub

    Private Sub cmdLaunchTempDirectory_Click(sender As Object, e As EventArgs) Handles cmdLaunchTempDirectory.Click

        ' This button opens the path shown in the CDE directory box.
        Call OpenSomething(txtCDEDirectory.Text)

    End Sub

    Private Sub btnShowLog_Click(sender As Object, e As EventArgs) Handles btnShowLog.Click
        Try
            Dim uiService As ElriZa.Robin.Facade.IUIApplicationFacadeService = New ElriZa.Robin.Facade.UIApplicationFacadeService()
            uiService.ShowLogViewer()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Private Sub btnAppWiz_Click(sender As Object, e As EventArgs) Handles btnAppWiz.Click
        Call OpenSomething("appwiz.cpl")
    End Sub

    Private Sub btnLaunchAutomationDirectory_Click(sender As Object, e As EventArgs) Handles btnLaunchAutomationDirectory.Click
        Call OpenSomething(txtAutomationDirectory.Text)
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click

        ' Copies the checkboxes back before the timeout check. If the timeout prompt is cancelled,
        ' these values and the Save below still go through.
        My.WordSettings.ShowConditionalFields = chkShowConditionalFields.Checked
        My.AutomationSettings.WriteDebugView = chkWriteDebugView.Checked
        My.AutomationSettings.SendDebugEmails = chkSendDebugEmails.Checked
        My.AutomationSettings.SkipSavingDraftOnTimeAndSend = chkSkipDraftOnTimeAndSend.Checked

        SetWaitForMailingsTimeout()

        My.AutomationSettings.Save()

    End Sub

    ''' <summary>
    ''' A value is stored only if the text parses as an Integer. For example, "abc" or an empty box
    ''' leaves the stored timeout as it was.
    ''' </summary>
    Private Sub SetWaitForMailingsTimeout()
        'This section deliberatly doesnt have a way to have a local var set on the config screens.
        'Its not advised that users change the timeout, there can be legitimate reasons if a an automatic period has time to breath.
        'but in general 15 to 30 seconds is actually the reccomended value
        Dim i As Integer = 15
        Try
            ' TryParse sets i to 0 when it fails, so the starting value of 15 is never stored from
            ' this path.
            If Not String.IsNullOrEmpty(waitForMailingsTxt.Text) AndAlso Integer.TryParse(waitForMailingsTxt.Text, i) Then

                ' Any value below 5, including zero and negatives, needs confirmation. For
                ' example, 3 with OK stores 3, while 3 with Cancel resets the box to 15 and stores
                ' nothing.
                If i < 5 Then
                    If MsgBox("Wait For Mailings timeout should be over 5 seconds, only proceed on advice from Escalations", MsgBoxStyle.OkCancel, "LEAP") = MsgBoxResult.Cancel Then
                        waitForMailingsTxt.Text = "15"
                        Exit Sub
                    End If
                End If

                ' Only sets the property in memory. cmdClose_Click calls Save after this returns.
                My.AutomationSettings.WaitForMailings = i

                _logger.Debug("WaitForMailings set to " & i.ToString)

            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

End Class
