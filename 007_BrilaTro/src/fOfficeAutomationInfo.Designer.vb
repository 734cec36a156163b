<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class fOfficeAutomationInfo
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
        cmdClose = New System.Windows.Forms.Button()
        Label1 = New System.Windows.Forms.Label()
        Label2 = New System.Windows.Forms.Label()
        Label4 = New System.Windows.Forms.Label()
        Label5 = New System.Windows.Forms.Label()
        Label6 = New System.Windows.Forms.Label()
        Label7 = New System.Windows.Forms.Label()
        Label8 = New System.Windows.Forms.Label()
        cmdLaunchUserDirectory = New System.Windows.Forms.Button()
        cmdLaunchApplicationDirectory = New System.Windows.Forms.Button()
        cmdLaunchDataDirectory = New System.Windows.Forms.Button()
        cmdLaunchUserListXML = New System.Windows.Forms.Button()
        Label9 = New System.Windows.Forms.Label()
        cmdUpdate = New System.Windows.Forms.Button()
        txtUserID = New System.Windows.Forms.TextBox()
        txtUserInstance = New System.Windows.Forms.TextBox()
        txtUserDirectory = New System.Windows.Forms.TextBox()
        txtApplicationDirectory = New System.Windows.Forms.TextBox()
        txtDataDirectory = New System.Windows.Forms.TextBox()
        txtUserList = New System.Windows.Forms.TextBox()
        txtUsername = New System.Windows.Forms.TextBox()
        Label3 = New System.Windows.Forms.Label()
        cmdDebugView = New System.Windows.Forms.Button()
        txtCDEDirectory = New System.Windows.Forms.TextBox()
        cmdLaunchTempDirectory = New System.Windows.Forms.Button()
        Label10 = New System.Windows.Forms.Label()
        btnShowLog = New System.Windows.Forms.Button()
        txtStaffName = New System.Windows.Forms.TextBox()
        Label11 = New System.Windows.Forms.Label()
        Label12 = New System.Windows.Forms.Label()
        txtStaffInitials = New System.Windows.Forms.TextBox()
        Label13 = New System.Windows.Forms.Label()
        txtStaffGUID = New System.Windows.Forms.TextBox()
        Label14 = New System.Windows.Forms.Label()
        btnAppWiz = New System.Windows.Forms.Button()
        txtAutomationDirectory = New System.Windows.Forms.TextBox()
        btnLaunchAutomationDirectory = New System.Windows.Forms.Button()
        Label18 = New System.Windows.Forms.Label()
        txtOfficeAutomationVersion = New System.Windows.Forms.TextBox()
        Label16 = New System.Windows.Forms.Label()
        Label17 = New System.Windows.Forms.Label()
        txtAppVersion = New System.Windows.Forms.TextBox()
        Label15 = New System.Windows.Forms.Label()
        lblAdvanced = New System.Windows.Forms.Label()
        chkWriteDebugView = New System.Windows.Forms.CheckBox()
        chkSendDebugEmails = New System.Windows.Forms.CheckBox()
        lblContentControls = New System.Windows.Forms.Label()
        chkShowConditionalFields = New System.Windows.Forms.CheckBox()
        waitForMailingsLbl = New System.Windows.Forms.Label()
        waitForMailingsTxt = New System.Windows.Forms.TextBox()
        chkSkipDraftOnTimeAndSend = New System.Windows.Forms.CheckBox()
        Label19 = New System.Windows.Forms.Label()
        chkAutoTimeAttachments = New System.Windows.Forms.CheckBox()
        txtContentDirectory = New System.Windows.Forms.TextBox()
        cmdLaunchContentDirectory = New System.Windows.Forms.Button()
        lblContentDirectory = New System.Windows.Forms.Label()
        SuspendLayout()
        '
        'cmdClose
        '
        cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        cmdClose.Location = New System.Drawing.Point(550, 777)
        cmdClose.Name = "cmdClose"
        cmdClose.Size = New System.Drawing.Size(140, 33)
        cmdClose.TabIndex = 240
        cmdClose.Text = "Save && Close"
        cmdClose.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Label1.AutoSize = True
        Label1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label1.Location = New System.Drawing.Point(10, 10)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(146, 23)
        Label1.TabIndex = 4
        Label1.Text = "User Information"
        '
        'Label2
        '
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(25, 64)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(70, 23)
        Label2.TabIndex = 5
        Label2.Text = "User ID:"
        '
        'Label4
        '
        Label4.AutoSize = True
        Label4.Location = New System.Drawing.Point(25, 95)
        Label4.Name = "Label4"
        Label4.Size = New System.Drawing.Size(117, 23)
        Label4.TabIndex = 9
        Label4.Text = "User Instance:"
        '
        'Label5
        '
        Label5.AutoSize = True
        Label5.Location = New System.Drawing.Point(25, 126)
        Label5.Name = "Label5"
        Label5.Size = New System.Drawing.Size(122, 23)
        Label5.TabIndex = 10
        Label5.Text = "User Directory:"
        '
        'Label6
        '
        Label6.AutoSize = True
        Label6.Location = New System.Drawing.Point(25, 314)
        Label6.Name = "Label6"
        Label6.Size = New System.Drawing.Size(174, 23)
        Label6.TabIndex = 11
        Label6.Text = "Application Directory:"
        '
        'Label7
        '
        Label7.AutoSize = True
        Label7.Location = New System.Drawing.Point(25, 345)
        Label7.Name = "Label7"
        Label7.Size = New System.Drawing.Size(124, 23)
        Label7.TabIndex = 12
        Label7.Text = "Data Directory:"
        '
        'Label8
        '
        Label8.AutoSize = True
        Label8.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label8.Location = New System.Drawing.Point(10, 291)
        Label8.Name = "Label8"
        Label8.Size = New System.Drawing.Size(204, 23)
        Label8.TabIndex = 13
        Label8.Text = "Application Information"
        '
        'cmdLaunchUserDirectory
        '
        cmdLaunchUserDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        cmdLaunchUserDirectory.Location = New System.Drawing.Point(660, 122)
        cmdLaunchUserDirectory.Name = "cmdLaunchUserDirectory"
        cmdLaunchUserDirectory.Size = New System.Drawing.Size(30, 25)
        cmdLaunchUserDirectory.TabIndex = 40
        cmdLaunchUserDirectory.Text = "..."
        cmdLaunchUserDirectory.UseVisualStyleBackColor = True
        '
        'cmdLaunchApplicationDirectory
        '
        cmdLaunchApplicationDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        cmdLaunchApplicationDirectory.Location = New System.Drawing.Point(660, 311)
        cmdLaunchApplicationDirectory.Name = "cmdLaunchApplicationDirectory"
        cmdLaunchApplicationDirectory.Size = New System.Drawing.Size(30, 25)
        cmdLaunchApplicationDirectory.TabIndex = 110
        cmdLaunchApplicationDirectory.Text = "..."
        cmdLaunchApplicationDirectory.UseVisualStyleBackColor = True
        '
        'cmdLaunchDataDirectory
        '
        cmdLaunchDataDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        cmdLaunchDataDirectory.Location = New System.Drawing.Point(660, 342)
        cmdLaunchDataDirectory.Name = "cmdLaunchDataDirectory"
        cmdLaunchDataDirectory.Size = New System.Drawing.Size(30, 25)
        cmdLaunchDataDirectory.TabIndex = 130
        cmdLaunchDataDirectory.Text = "..."
        cmdLaunchDataDirectory.UseVisualStyleBackColor = True
        '
        'cmdLaunchUserListXML
        '
        cmdLaunchUserListXML.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        cmdLaunchUserListXML.Location = New System.Drawing.Point(660, 406)
        cmdLaunchUserListXML.Name = "cmdLaunchUserListXML"
        cmdLaunchUserListXML.Size = New System.Drawing.Size(30, 25)
        cmdLaunchUserListXML.TabIndex = 150
        cmdLaunchUserListXML.Text = "..."
        cmdLaunchUserListXML.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Label9.AutoSize = True
        Label9.Location = New System.Drawing.Point(25, 410)
        Label9.Name = "Label9"
        Label9.Size = New System.Drawing.Size(78, 23)
        Label9.TabIndex = 23
        Label9.Text = "User List:"
        '
        'cmdUpdate
        '
        cmdUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        cmdUpdate.Image = My.Resources.Resources.Update_32
        cmdUpdate.Location = New System.Drawing.Point(10, 773)
        cmdUpdate.Name = "cmdUpdate"
        cmdUpdate.Size = New System.Drawing.Size(40, 40)
        cmdUpdate.TabIndex = 200
        cmdUpdate.UseVisualStyleBackColor = True
        '
        'txtUserID
        '
        txtUserID.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtUserID.Location = New System.Drawing.Point(205, 61)
        txtUserID.Name = "txtUserID"
        txtUserID.ReadOnly = True
        txtUserID.Size = New System.Drawing.Size(452, 29)
        txtUserID.TabIndex = 10
        '
        'txtUserInstance
        '
        txtUserInstance.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtUserInstance.Location = New System.Drawing.Point(205, 92)
        txtUserInstance.Name = "txtUserInstance"
        txtUserInstance.ReadOnly = True
        txtUserInstance.Size = New System.Drawing.Size(452, 29)
        txtUserInstance.TabIndex = 20
        '
        'txtUserDirectory
        '
        txtUserDirectory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtUserDirectory.Location = New System.Drawing.Point(205, 123)
        txtUserDirectory.Name = "txtUserDirectory"
        txtUserDirectory.ReadOnly = True
        txtUserDirectory.Size = New System.Drawing.Size(452, 29)
        txtUserDirectory.TabIndex = 30
        '
        'txtApplicationDirectory
        '
        txtApplicationDirectory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtApplicationDirectory.Location = New System.Drawing.Point(204, 311)
        txtApplicationDirectory.Name = "txtApplicationDirectory"
        txtApplicationDirectory.ReadOnly = True
        txtApplicationDirectory.Size = New System.Drawing.Size(452, 29)
        txtApplicationDirectory.TabIndex = 100
        '
        'txtDataDirectory
        '
        txtDataDirectory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtDataDirectory.Location = New System.Drawing.Point(204, 342)
        txtDataDirectory.Name = "txtDataDirectory"
        txtDataDirectory.ReadOnly = True
        txtDataDirectory.Size = New System.Drawing.Size(452, 29)
        txtDataDirectory.TabIndex = 120
        '
        'txtUserList
        '
        txtUserList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtUserList.Location = New System.Drawing.Point(204, 406)
        txtUserList.Name = "txtUserList"
        txtUserList.ReadOnly = True
        txtUserList.Size = New System.Drawing.Size(452, 29)
        txtUserList.TabIndex = 140
        '
        'txtUsername
        '
        txtUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtUsername.Location = New System.Drawing.Point(205, 30)
        txtUsername.Name = "txtUsername"
        txtUsername.ReadOnly = True
        txtUsername.Size = New System.Drawing.Size(452, 29)
        txtUsername.TabIndex = 0
        '
        'Label3
        '
        Label3.AutoSize = True
        Label3.Location = New System.Drawing.Point(25, 33)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(91, 23)
        Label3.TabIndex = 33
        Label3.Text = "Username:"
        '
        'cmdDebugView
        '
        cmdDebugView.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        cmdDebugView.Location = New System.Drawing.Point(56, 773)
        cmdDebugView.Name = "cmdDebugView"
        cmdDebugView.Size = New System.Drawing.Size(40, 40)
        cmdDebugView.TabIndex = 210
        cmdDebugView.UseVisualStyleBackColor = True
        '
        'txtCDEDirectory
        '
        txtCDEDirectory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtCDEDirectory.Location = New System.Drawing.Point(205, 154)
        txtCDEDirectory.Name = "txtCDEDirectory"
        txtCDEDirectory.ReadOnly = True
        txtCDEDirectory.Size = New System.Drawing.Size(452, 29)
        txtCDEDirectory.TabIndex = 50
        '
        'cmdLaunchTempDirectory
        '
        cmdLaunchTempDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        cmdLaunchTempDirectory.Location = New System.Drawing.Point(660, 154)
        cmdLaunchTempDirectory.Name = "cmdLaunchTempDirectory"
        cmdLaunchTempDirectory.Size = New System.Drawing.Size(30, 25)
        cmdLaunchTempDirectory.TabIndex = 60
        cmdLaunchTempDirectory.Text = "..."
        cmdLaunchTempDirectory.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Label10.AutoSize = True
        Label10.Location = New System.Drawing.Point(25, 157)
        Label10.Name = "Label10"
        Label10.Size = New System.Drawing.Size(120, 23)
        Label10.TabIndex = 36
        Label10.Text = "CDE Directory:"
        '
        'btnShowLog
        '
        btnShowLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        btnShowLog.Image = My.Resources.Resources.Image_Log
        btnShowLog.Location = New System.Drawing.Point(102, 773)
        btnShowLog.Name = "btnShowLog"
        btnShowLog.Size = New System.Drawing.Size(40, 40)
        btnShowLog.TabIndex = 220
        btnShowLog.UseVisualStyleBackColor = True
        '
        'txtStaffName
        '
        txtStaffName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtStaffName.Location = New System.Drawing.Point(204, 202)
        txtStaffName.Name = "txtStaffName"
        txtStaffName.ReadOnly = True
        txtStaffName.Size = New System.Drawing.Size(452, 29)
        txtStaffName.TabIndex = 70
        '
        'Label11
        '
        Label11.AutoSize = True
        Label11.Location = New System.Drawing.Point(25, 205)
        Label11.Name = "Label11"
        Label11.Size = New System.Drawing.Size(60, 23)
        Label11.TabIndex = 40
        Label11.Text = "Name:"
        '
        'Label12
        '
        Label12.AutoSize = True
        Label12.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label12.Location = New System.Drawing.Point(10, 182)
        Label12.Name = "Label12"
        Label12.Size = New System.Drawing.Size(151, 23)
        Label12.TabIndex = 39
        Label12.Text = "Staff Information"
        '
        'txtStaffInitials
        '
        txtStaffInitials.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtStaffInitials.Location = New System.Drawing.Point(204, 233)
        txtStaffInitials.Name = "txtStaffInitials"
        txtStaffInitials.ReadOnly = True
        txtStaffInitials.Size = New System.Drawing.Size(452, 29)
        txtStaffInitials.TabIndex = 80
        '
        'Label13
        '
        Label13.AutoSize = True
        Label13.Location = New System.Drawing.Point(25, 236)
        Label13.Name = "Label13"
        Label13.Size = New System.Drawing.Size(63, 23)
        Label13.TabIndex = 42
        Label13.Text = "Initials:"
        '
        'txtStaffGUID
        '
        txtStaffGUID.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtStaffGUID.Location = New System.Drawing.Point(204, 263)
        txtStaffGUID.Name = "txtStaffGUID"
        txtStaffGUID.ReadOnly = True
        txtStaffGUID.Size = New System.Drawing.Size(452, 29)
        txtStaffGUID.TabIndex = 90
        '
        'Label14
        '
        Label14.AutoSize = True
        Label14.Location = New System.Drawing.Point(25, 266)
        Label14.Name = "Label14"
        Label14.Size = New System.Drawing.Size(69, 23)
        Label14.TabIndex = 44
        Label14.Text = "Staff ID:"
        '
        'btnAppWiz
        '
        btnAppWiz.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        btnAppWiz.Location = New System.Drawing.Point(148, 773)
        btnAppWiz.Name = "btnAppWiz"
        btnAppWiz.Size = New System.Drawing.Size(40, 40)
        btnAppWiz.TabIndex = 230
        btnAppWiz.UseVisualStyleBackColor = True
        '
        'txtAutomationDirectory
        '
        txtAutomationDirectory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtAutomationDirectory.Location = New System.Drawing.Point(204, 485)
        txtAutomationDirectory.Name = "txtAutomationDirectory"
        txtAutomationDirectory.ReadOnly = True
        txtAutomationDirectory.Size = New System.Drawing.Size(452, 29)
        txtAutomationDirectory.TabIndex = 170
        '
        'btnLaunchAutomationDirectory
        '
        btnLaunchAutomationDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        btnLaunchAutomationDirectory.Location = New System.Drawing.Point(660, 484)
        btnLaunchAutomationDirectory.Name = "btnLaunchAutomationDirectory"
        btnLaunchAutomationDirectory.Size = New System.Drawing.Size(30, 25)
        btnLaunchAutomationDirectory.TabIndex = 180
        btnLaunchAutomationDirectory.Text = "..."
        btnLaunchAutomationDirectory.UseVisualStyleBackColor = True
        '
        'Label18
        '
        Label18.AutoSize = True
        Label18.Location = New System.Drawing.Point(25, 489)
        Label18.Name = "Label18"
        Label18.Size = New System.Drawing.Size(179, 23)
        Label18.TabIndex = 95
        Label18.Text = "Automation Directory:"
        '
        'txtOfficeAutomationVersion
        '
        txtOfficeAutomationVersion.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtOfficeAutomationVersion.Location = New System.Drawing.Point(204, 516)
        txtOfficeAutomationVersion.Name = "txtOfficeAutomationVersion"
        txtOfficeAutomationVersion.ReadOnly = True
        txtOfficeAutomationVersion.Size = New System.Drawing.Size(452, 29)
        txtOfficeAutomationVersion.TabIndex = 190
        '
        'Label16
        '
        Label16.AutoSize = True
        Label16.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label16.Location = New System.Drawing.Point(10, 465)
        Label16.Name = "Label16"
        Label16.Size = New System.Drawing.Size(160, 23)
        Label16.TabIndex = 94
        Label16.Text = "Office Automation"
        '
        'Label17
        '
        Label17.AutoSize = True
        Label17.Location = New System.Drawing.Point(25, 519)
        Label17.Name = "Label17"
        Label17.Size = New System.Drawing.Size(70, 23)
        Label17.TabIndex = 93
        Label17.Text = "Version:"
        '
        'txtAppVersion
        '
        txtAppVersion.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtAppVersion.Location = New System.Drawing.Point(204, 437)
        txtAppVersion.Name = "txtAppVersion"
        txtAppVersion.ReadOnly = True
        txtAppVersion.Size = New System.Drawing.Size(452, 29)
        txtAppVersion.TabIndex = 160
        '
        'Label15
        '
        Label15.AutoSize = True
        Label15.Location = New System.Drawing.Point(25, 441)
        Label15.Name = "Label15"
        Label15.Size = New System.Drawing.Size(70, 23)
        Label15.TabIndex = 97
        Label15.Text = "Version:"
        '
        'lblAdvanced
        '
        lblAdvanced.AutoSize = True
        lblAdvanced.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        lblAdvanced.Location = New System.Drawing.Point(10, 548)
        lblAdvanced.Name = "lblAdvanced"
        lblAdvanced.Size = New System.Drawing.Size(148, 23)
        lblAdvanced.TabIndex = 241
        lblAdvanced.Text = "Advanced Debug"
        '
        'chkWriteDebugView
        '
        chkWriteDebugView.AutoSize = True
        chkWriteDebugView.Location = New System.Drawing.Point(25, 568)
        chkWriteDebugView.Name = "chkWriteDebugView"
        chkWriteDebugView.Size = New System.Drawing.Size(191, 27)
        chkWriteDebugView.TabIndex = 243
        chkWriteDebugView.Text = "Write to Debug View"
        chkWriteDebugView.UseVisualStyleBackColor = True
        '
        'chkSendDebugEmails
        '
        chkSendDebugEmails.AutoSize = True
        chkSendDebugEmails.Location = New System.Drawing.Point(25, 595)
        chkSendDebugEmails.Name = "chkSendDebugEmails"
        chkSendDebugEmails.Size = New System.Drawing.Size(179, 27)
        chkSendDebugEmails.TabIndex = 244
        chkSendDebugEmails.Text = "Send Debug Emails"
        chkSendDebugEmails.UseVisualStyleBackColor = True
        '
        'lblContentControls
        '
        lblContentControls.AutoSize = True
        lblContentControls.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        lblContentControls.Location = New System.Drawing.Point(10, 623)
        lblContentControls.Name = "lblContentControls"
        lblContentControls.Size = New System.Drawing.Size(119, 23)
        lblContentControls.TabIndex = 245
        lblContentControls.Text = "Content Tools"
        '
        'chkShowConditionalFields
        '
        chkShowConditionalFields.AutoSize = True
        chkShowConditionalFields.Location = New System.Drawing.Point(25, 646)
        chkShowConditionalFields.Name = "chkShowConditionalFields"
        chkShowConditionalFields.Size = New System.Drawing.Size(213, 27)
        chkShowConditionalFields.TabIndex = 246
        chkShowConditionalFields.Text = "Show Conditional Fields"
        chkShowConditionalFields.UseVisualStyleBackColor = True
        '
        'waitForMailingsLbl
        '
        waitForMailingsLbl.AutoSize = True
        waitForMailingsLbl.Location = New System.Drawing.Point(478, 569)
        waitForMailingsLbl.Name = "waitForMailingsLbl"
        waitForMailingsLbl.Size = New System.Drawing.Size(141, 23)
        waitForMailingsLbl.TabIndex = 247
        waitForMailingsLbl.Text = "Wait For Mailings"
        '
        'waitForMailingsTxt
        '
        waitForMailingsTxt.Location = New System.Drawing.Point(625, 566)
        waitForMailingsTxt.Name = "waitForMailingsTxt"
        waitForMailingsTxt.Size = New System.Drawing.Size(30, 29)
        waitForMailingsTxt.TabIndex = 248
        waitForMailingsTxt.Text = "15"
        '
        'chkSkipDraftOnTimeAndSend
        '
        chkSkipDraftOnTimeAndSend.AutoSize = True
        chkSkipDraftOnTimeAndSend.Location = New System.Drawing.Point(25, 733)
        chkSkipDraftOnTimeAndSend.Name = "chkSkipDraftOnTimeAndSend"
        chkSkipDraftOnTimeAndSend.Size = New System.Drawing.Size(324, 27)
        chkSkipDraftOnTimeAndSend.TabIndex = 249
        chkSkipDraftOnTimeAndSend.Text = "Skip saving to draft on Time And Send"
        chkSkipDraftOnTimeAndSend.UseVisualStyleBackColor = True
        '
        'Label19
        '
        Label19.AutoSize = True
        Label19.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Label19.Location = New System.Drawing.Point(10, 676)
        Label19.Name = "Label19"
        Label19.Size = New System.Drawing.Size(136, 23)
        Label19.TabIndex = 250
        Label19.Text = "Toggle Features"
        '
        'chkAutoTimeAttachments
        '
        chkAutoTimeAttachments.AutoSize = True
        chkAutoTimeAttachments.Location = New System.Drawing.Point(25, 700)
        chkAutoTimeAttachments.Name = "chkAutoTimeAttachments"
        chkAutoTimeAttachments.Size = New System.Drawing.Size(409, 27)
        chkAutoTimeAttachments.TabIndex = 251
        chkAutoTimeAttachments.Text = "Enable Matter Activity Recording for Attachments"
        chkAutoTimeAttachments.UseVisualStyleBackColor = True
        '
        'txtContentDirectory
        '
        txtContentDirectory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        txtContentDirectory.Location = New System.Drawing.Point(204, 374)
        txtContentDirectory.Name = "txtContentDirectory"
        txtContentDirectory.ReadOnly = True
        txtContentDirectory.Size = New System.Drawing.Size(452, 29)
        txtContentDirectory.TabIndex = 253
        '
        'cmdLaunchContentDirectory
        '
        cmdLaunchContentDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        cmdLaunchContentDirectory.Location = New System.Drawing.Point(660, 374)
        cmdLaunchContentDirectory.Name = "cmdLaunchContentDirectory"
        cmdLaunchContentDirectory.Size = New System.Drawing.Size(30, 25)
        cmdLaunchContentDirectory.TabIndex = 254
        cmdLaunchContentDirectory.Text = "..."
        cmdLaunchContentDirectory.UseVisualStyleBackColor = True
        '
        'lblContentDirectory
        '
        lblContentDirectory.AutoSize = True
        lblContentDirectory.Location = New System.Drawing.Point(25, 377)
        lblContentDirectory.Name = "lblContentDirectory"
        lblContentDirectory.Size = New System.Drawing.Size(150, 23)
        lblContentDirectory.TabIndex = 252
        lblContentDirectory.Text = "Content Directory:"
        '
        'fOfficeAutomationInfo
        '
        AcceptButton = cmdClose
        AutoScaleDimensions = New System.Drawing.SizeF(9F, 21F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        CancelButton = cmdClose
        ClientSize = New System.Drawing.Size(702, 822)
        Controls.Add(txtContentDirectory)
        Controls.Add(cmdLaunchContentDirectory)
        Controls.Add(lblContentDirectory)
        Controls.Add(chkAutoTimeAttachments)
        Controls.Add(Label19)
        Controls.Add(chkSkipDraftOnTimeAndSend)
        Controls.Add(waitForMailingsTxt)
        Controls.Add(waitForMailingsLbl)
        Controls.Add(chkShowConditionalFields)
        Controls.Add(lblContentControls)
        Controls.Add(chkSendDebugEmails)
        Controls.Add(chkWriteDebugView)
        Controls.Add(lblAdvanced)
        Controls.Add(txtAppVersion)
        Controls.Add(Label15)
        Controls.Add(txtAutomationDirectory)
        Controls.Add(btnLaunchAutomationDirectory)
        Controls.Add(Label18)
        Controls.Add(txtOfficeAutomationVersion)
        Controls.Add(Label16)
        Controls.Add(Label17)
        Controls.Add(btnAppWiz)
        Controls.Add(txtStaffGUID)
        Controls.Add(Label14)
        Controls.Add(txtStaffInitials)
        Controls.Add(Label13)
        Controls.Add(txtStaffName)
        Controls.Add(Label11)
        Controls.Add(Label12)
        Controls.Add(btnShowLog)
        Controls.Add(txtCDEDirectory)
        Controls.Add(cmdLaunchTempDirectory)
        Controls.Add(Label10)
        Controls.Add(cmdDebugView)
        Controls.Add(txtUsername)
        Controls.Add(Label3)
        Controls.Add(txtUserList)
        Controls.Add(txtDataDirectory)
        Controls.Add(txtApplicationDirectory)
        Controls.Add(txtUserDirectory)
        Controls.Add(txtUserInstance)
        Controls.Add(txtUserID)
        Controls.Add(cmdUpdate)
        Controls.Add(cmdLaunchUserListXML)
        Controls.Add(Label9)
        Controls.Add(cmdLaunchDataDirectory)
        Controls.Add(cmdLaunchApplicationDirectory)
        Controls.Add(cmdLaunchUserDirectory)
        Controls.Add(Label8)
        Controls.Add(Label7)
        Controls.Add(Label6)
        Controls.Add(Label5)
        Controls.Add(Label4)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Controls.Add(cmdClose)
        Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        MaximizeBox = False
        MinimizeBox = False
        MinimumSize = New System.Drawing.Size(720, 830)
        Name = "fOfficeAutomationInfo"
        Text = "fOfficeAutomationInfo"
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents cmdClose As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents cmdLaunchUserDirectory As Button
    Friend WithEvents cmdLaunchApplicationDirectory As Button
    Friend WithEvents cmdLaunchDataDirectory As Button
    Friend WithEvents cmdLaunchUserListXML As Button
    Friend WithEvents Label9 As Label
    Friend WithEvents cmdUpdate As Button
    Friend WithEvents txtUserID As TextBox
    Friend WithEvents txtUserInstance As TextBox
    Friend WithEvents txtUserDirectory As TextBox
    Friend WithEvents txtApplicationDirectory As TextBox
    Friend WithEvents txtDataDirectory As TextBox
    Friend WithEvents txtUserList As TextBox
    Friend WithEvents txtUsername As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents cmdDebugView As Button
    Friend WithEvents txtCDEDirectory As TextBox
    Friend WithEvents cmdLaunchTempDirectory As Button
    Friend WithEvents Label10 As Label
    Friend WithEvents btnShowLog As Button
    Friend WithEvents txtStaffName As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents txtStaffInitials As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents txtStaffGUID As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents btnAppWiz As Button
    Friend WithEvents txtAutomationDirectory As TextBox
    Friend WithEvents btnLaunchAutomationDirectory As Button
    Friend WithEvents Label18 As Label
    Friend WithEvents txtOfficeAutomationVersion As TextBox
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents txtAppVersion As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents lblAdvanced As Label
    Friend WithEvents chkWriteDebugView As CheckBox
    Friend WithEvents chkSendDebugEmails As CheckBox
    Friend WithEvents lblContentControls As Label
    Friend WithEvents chkShowConditionalFields As CheckBox
    Friend WithEvents waitForMailingsLbl As Label
    Friend WithEvents waitForMailingsTxt As TextBox
    Friend WithEvents chkSkipDraftOnTimeAndSend As CheckBox
    Friend WithEvents Label19 As Label
    Friend WithEvents chkAutoTimeAttachments As CheckBox
    Friend WithEvents txtContentDirectory As TextBox
    Friend WithEvents cmdLaunchContentDirectory As Button
    Friend WithEvents lblContentDirectory As Label
End Class
