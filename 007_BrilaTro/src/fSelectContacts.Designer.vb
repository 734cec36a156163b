<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fSelectContacts
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.AllMattersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.SuggestedMattersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.AllMyCurrentMattersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MyCurrentMattersAssistingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MyCurrentMattersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MyCurrentMattersResponsibleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MyCurrentMattersActingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MyCurrentMattersCreditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CurrentMattersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnContactDisplay = New System.Windows.Forms.Button()
        Me.cmsContactDisplay = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cms_MatterContacts = New System.Windows.Forms.ToolStripMenuItem()
        Me.cms_FirmContacts = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnTo = New System.Windows.Forms.Button()
        Me.btnBcc = New System.Windows.Forms.Button()
        Me.btnCC = New System.Windows.Forms.Button()
        Me.txtTo = New System.Windows.Forms.TextBox()
        Me.txtCc = New System.Windows.Forms.TextBox()
        Me.txtBcc = New System.Windows.Forms.TextBox()
        Me.cmdOK = New LeapButton()
        Me.cmdCancel = New LeapButton()
        Me.lvObjContacts = New BrightIdeasSoftware.ObjectListView()
        Me.colFullName = New BrightIdeasSoftware.OLVColumn()
        Me.colEmail = New BrightIdeasSoftware.OLVColumn()
        Me.LeapPanel1 = New LeapPanel()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsContactDisplay.SuspendLayout()
        CType(Me.lvObjContacts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LeapPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.ForeColor = System.Drawing.Color.Gray
        Me.txtSearch.Location = New System.Drawing.Point(398, 51)
        Me.txtSearch.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(275, 25)
        Me.txtSearch.TabIndex = 40
        Me.txtSearch.Text = "Search Contacts..."
        '
        'AllMattersToolStripMenuItem
        '
        Me.AllMattersToolStripMenuItem.Name = "AllMattersToolStripMenuItem"
        Me.AllMattersToolStripMenuItem.Size = New System.Drawing.Size(131, 22)
        Me.AllMattersToolStripMenuItem.Text = "All Matters"
        '
        'pbHeader
        '
        Me.pbHeader.Location = New System.Drawing.Point(12, 13)
        Me.pbHeader.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(32, 32)
        Me.pbHeader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbHeader.TabIndex = 1
        Me.pbHeader.TabStop = False
        '
        'SuggestedMattersToolStripMenuItem
        '
        Me.SuggestedMattersToolStripMenuItem.Name = "SuggestedMattersToolStripMenuItem"
        Me.SuggestedMattersToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.SuggestedMattersToolStripMenuItem.Text = "Suggested Matters"
        Me.SuggestedMattersToolStripMenuItem.Visible = False
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(50, 13)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(385, 32)
        Me.lblHeader.TabIndex = 7
        Me.lblHeader.Text = "lblHeader"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AllMyCurrentMattersToolStripMenuItem
        '
        Me.AllMyCurrentMattersToolStripMenuItem.Name = "AllMyCurrentMattersToolStripMenuItem"
        Me.AllMyCurrentMattersToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.AllMyCurrentMattersToolStripMenuItem.Text = "All My Current Matters"
        '
        'MyCurrentMattersAssistingToolStripMenuItem
        '
        Me.MyCurrentMattersAssistingToolStripMenuItem.Name = "MyCurrentMattersAssistingToolStripMenuItem"
        Me.MyCurrentMattersAssistingToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.MyCurrentMattersAssistingToolStripMenuItem.Text = "My Current Matters - Assisting"
        '
        'MyCurrentMattersToolStripMenuItem
        '
        Me.MyCurrentMattersToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AllMyCurrentMattersToolStripMenuItem, Me.MyCurrentMattersResponsibleToolStripMenuItem, Me.MyCurrentMattersActingToolStripMenuItem, Me.MyCurrentMattersCreditToolStripMenuItem, Me.MyCurrentMattersAssistingToolStripMenuItem})
        Me.MyCurrentMattersToolStripMenuItem.Name = "MyCurrentMattersToolStripMenuItem"
        Me.MyCurrentMattersToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.MyCurrentMattersToolStripMenuItem.Text = "My Current Matters"
        '
        'MyCurrentMattersResponsibleToolStripMenuItem
        '
        Me.MyCurrentMattersResponsibleToolStripMenuItem.Name = "MyCurrentMattersResponsibleToolStripMenuItem"
        Me.MyCurrentMattersResponsibleToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.MyCurrentMattersResponsibleToolStripMenuItem.Text = "My Current Matters - Responsible"
        '
        'MyCurrentMattersActingToolStripMenuItem
        '
        Me.MyCurrentMattersActingToolStripMenuItem.Name = "MyCurrentMattersActingToolStripMenuItem"
        Me.MyCurrentMattersActingToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.MyCurrentMattersActingToolStripMenuItem.Text = "My Current Matters - Acting"
        '
        'MyCurrentMattersCreditToolStripMenuItem
        '
        Me.MyCurrentMattersCreditToolStripMenuItem.Name = "MyCurrentMattersCreditToolStripMenuItem"
        Me.MyCurrentMattersCreditToolStripMenuItem.Size = New System.Drawing.Size(251, 22)
        Me.MyCurrentMattersCreditToolStripMenuItem.Text = "My Current Matters - Credit"
        '
        'CurrentMattersToolStripMenuItem
        '
        Me.CurrentMattersToolStripMenuItem.Name = "CurrentMattersToolStripMenuItem"
        Me.CurrentMattersToolStripMenuItem.Size = New System.Drawing.Size(157, 22)
        Me.CurrentMattersToolStripMenuItem.Text = "Current Matters"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(154, 6)
        '
        'btnContactDisplay
        '
        Me.btnContactDisplay.ContextMenuStrip = Me.cmsContactDisplay
        Me.btnContactDisplay.Image = Global.BrilaTro.My.Resources.Resources.Arrow_Down
        Me.btnContactDisplay.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnContactDisplay.Location = New System.Drawing.Point(12, 51)
        Me.btnContactDisplay.Name = "btnContactDisplay"
        Me.btnContactDisplay.Size = New System.Drawing.Size(248, 28)
        Me.btnContactDisplay.TabIndex = 30
        Me.btnContactDisplay.Text = "btnContactDisplay"
        Me.btnContactDisplay.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnContactDisplay.UseVisualStyleBackColor = True
        '
        'cmsContactDisplay
        '
        Me.cmsContactDisplay.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cms_MatterContacts, Me.cms_FirmContacts})
        Me.cmsContactDisplay.Name = "ContextMenuStrip1"
        Me.cmsContactDisplay.Size = New System.Drawing.Size(160, 48)
        '
        'cms_MatterContacts
        '
        Me.cms_MatterContacts.Name = "cms_MatterContacts"
        Me.cms_MatterContacts.Size = New System.Drawing.Size(159, 22)
        Me.cms_MatterContacts.Text = "Matter Contacts"
        '
        'cms_FirmContacts
        '
        Me.cms_FirmContacts.Name = "cms_FirmContacts"
        Me.cms_FirmContacts.Size = New System.Drawing.Size(159, 22)
        Me.cms_FirmContacts.Text = "Firm Contacts"
        '
        'btnTo
        '
        Me.btnTo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTo.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTo.Location = New System.Drawing.Point(15, 364)
        Me.btnTo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnTo.Name = "btnTo"
        Me.btnTo.Size = New System.Drawing.Size(43, 25)
        Me.btnTo.TabIndex = 42
        Me.btnTo.Text = "To:"
        Me.btnTo.UseVisualStyleBackColor = True
        '
        'btnBcc
        '
        Me.btnBcc.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnBcc.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBcc.Location = New System.Drawing.Point(15, 430)
        Me.btnBcc.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnBcc.Name = "btnBcc"
        Me.btnBcc.Size = New System.Drawing.Size(43, 25)
        Me.btnBcc.TabIndex = 43
        Me.btnBcc.Text = "Bcc:"
        Me.btnBcc.UseVisualStyleBackColor = True
        '
        'btnCC
        '
        Me.btnCC.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCC.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCC.Location = New System.Drawing.Point(15, 397)
        Me.btnCC.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnCC.Name = "btnCC"
        Me.btnCC.Size = New System.Drawing.Size(43, 25)
        Me.btnCC.TabIndex = 44
        Me.btnCC.Text = "Cc:"
        Me.btnCC.UseVisualStyleBackColor = True
        '
        'txtTo
        '
        Me.txtTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTo.ForeColor = System.Drawing.Color.Black
        Me.txtTo.Location = New System.Drawing.Point(75, 365)
        Me.txtTo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtTo.Name = "txtTo"
        Me.txtTo.Size = New System.Drawing.Size(598, 25)
        Me.txtTo.TabIndex = 45
        '
        'txtCc
        '
        Me.txtCc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCc.ForeColor = System.Drawing.Color.Black
        Me.txtCc.Location = New System.Drawing.Point(75, 397)
        Me.txtCc.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtCc.Name = "txtCc"
        Me.txtCc.Size = New System.Drawing.Size(598, 25)
        Me.txtCc.TabIndex = 46
        '
        'txtBcc
        '
        Me.txtBcc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBcc.ForeColor = System.Drawing.Color.Black
        Me.txtBcc.Location = New System.Drawing.Point(75, 431)
        Me.txtBcc.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtBcc.Name = "txtBcc"
        Me.txtBcc.Size = New System.Drawing.Size(598, 25)
        Me.txtBcc.TabIndex = 47
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(54, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.cmdOK.FlatAppearance.BorderColor = System.Drawing.Color.DarkGray
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.cmdOK.ForeColor = System.Drawing.Color.White
        Me.cmdOK.LeapButtonType = LeapButton.ButtonType.Ok
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(433, 464)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(117, 33)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cmdCancel.FlatAppearance.BorderColor = System.Drawing.Color.DarkGray
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.cmdCancel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(72, Byte), Integer), CType(CType(118, Byte), Integer))
        Me.cmdCancel.LeapButtonType = LeapButton.ButtonType.Cancel
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(557, 464)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(117, 33)
        Me.cmdCancel.TabIndex = 48
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'lvObjContacts
        '
        Me.lvObjContacts.AllColumns.Add(Me.colFullName)
        Me.lvObjContacts.AllColumns.Add(Me.colEmail)
        Me.lvObjContacts.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lvObjContacts.CellEditUseWholeCell = False
        Me.lvObjContacts.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFullName, Me.colEmail})
        Me.lvObjContacts.Cursor = System.Windows.Forms.Cursors.Default
        Me.lvObjContacts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvObjContacts.Location = New System.Drawing.Point(3, 3)
        Me.lvObjContacts.Name = "lvObjContacts"
        Me.lvObjContacts.Size = New System.Drawing.Size(655, 265)
        Me.lvObjContacts.TabIndex = 49
        Me.lvObjContacts.UseCompatibleStateImageBehavior = False
        Me.lvObjContacts.View = System.Windows.Forms.View.Details
        '
        'colFullName
        '
        Me.colFullName.AspectName = "Text"
        Me.colFullName.HeaderFont = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.colFullName.Text = "FULL NAME"
        Me.colFullName.Width = 300
        '
        'colEmail
        '
        Me.colEmail.AspectName = "Address"
        Me.colEmail.HeaderFont = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold)
        Me.colEmail.Text = "EMAIL"
        Me.colEmail.Width = 300
        '
        'LeapPanel1
        '
        Me.LeapPanel1.BackColor = System.Drawing.Color.White
        Me.LeapPanel1.BorderColor = System.Drawing.Color.Silver
        Me.LeapPanel1.Controls.Add(Me.lvObjContacts)
        Me.LeapPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LeapPanel1.Location = New System.Drawing.Point(12, 86)
        Me.LeapPanel1.Name = "LeapPanel1"
        Me.LeapPanel1.Size = New System.Drawing.Size(661, 271)
        Me.LeapPanel1.TabIndex = 50
        '
        'fSelectContacts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(687, 510)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtBcc)
        Me.Controls.Add(Me.txtCc)
        Me.Controls.Add(Me.txtTo)
        Me.Controls.Add(Me.btnCC)
        Me.Controls.Add(Me.btnBcc)
        Me.Controls.Add(Me.btnTo)
        Me.Controls.Add(Me.btnContactDisplay)
        Me.Controls.Add(Me.pbHeader)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.LeapPanel1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(570, 548)
        Me.Name = "fSelectContacts"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "fSelectContacts"
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsContactDisplay.ResumeLayout(False)
        CType(Me.lvObjContacts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LeapPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents AllMattersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pbHeader As System.Windows.Forms.PictureBox
    Friend WithEvents SuggestedMattersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents AllMyCurrentMattersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MyCurrentMattersAssistingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MyCurrentMattersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MyCurrentMattersResponsibleToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MyCurrentMattersActingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MyCurrentMattersCreditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CurrentMattersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnContactDisplay As System.Windows.Forms.Button
    Friend WithEvents cms_MatterContacts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cms_FirmContacts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmsContactDisplay As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents btnTo As System.Windows.Forms.Button
    Friend WithEvents btnBcc As System.Windows.Forms.Button
    Friend WithEvents btnCC As System.Windows.Forms.Button
    Friend WithEvents txtTo As System.Windows.Forms.TextBox
    Friend WithEvents txtCc As System.Windows.Forms.TextBox
    Friend WithEvents txtBcc As System.Windows.Forms.TextBox
    Friend WithEvents cmdOK As LeapButton
    Friend WithEvents cmdCancel As LeapButton
    Friend WithEvents lvObjContacts As BrightIdeasSoftware.ObjectListView
    Friend WithEvents colFullName As BrightIdeasSoftware.OLVColumn
    Friend WithEvents colEmail As BrightIdeasSoftware.OLVColumn
    Friend WithEvents LeapPanel1 As LeapPanel
End Class
