<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucInsertField
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.cmbTables = New System.Windows.Forms.ComboBox()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.cmdInsert = New System.Windows.Forms.Button()
        Me.chkShowHiddenFields = New System.Windows.Forms.CheckBox()
        Me.cmsMenuTables = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowTableXMLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ShowTableListXMLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFileOrder = New System.Windows.Forms.TextBox()
        Me.tvFields = New System.Windows.Forms.TreeView()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.picLoadingAnimation = New System.Windows.Forms.PictureBox()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsMenuTables.SuspendLayout()
        CType(Me.picLoadingAnimation, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmbTables
        '
        Me.cmbTables.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTables.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTables.FormattingEnabled = True
        Me.cmbTables.Location = New System.Drawing.Point(6, 40)
        Me.cmbTables.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmbTables.Name = "cmbTables"
        Me.cmbTables.Size = New System.Drawing.Size(327, 29)
        Me.cmbTables.TabIndex = 4
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.ForeColor = System.Drawing.Color.Gray
        Me.txtSearch.Location = New System.Drawing.Point(190, 7)
        Me.txtSearch.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(143, 29)
        Me.txtSearch.TabIndex = 10
        Me.txtSearch.Text = "Search Fields"
        '
        'lblHeader
        '
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(44, 0)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(119, 28)
        Me.lblHeader.TabIndex = 9
        Me.lblHeader.Text = "Insert Field..."
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblHeader.ForeColor = System.Drawing.Color.Black
        '
        'pbHeader
        '
        Me.pbHeader.Location = New System.Drawing.Point(6, 0)
        Me.pbHeader.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(32, 32)
        Me.pbHeader.TabIndex = 8
        Me.pbHeader.TabStop = False
        '
        'cmdInsert
        '
        Me.cmdInsert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdInsert.Location = New System.Drawing.Point(216, 297)
        Me.cmdInsert.Name = "cmdInsert"
        Me.cmdInsert.Size = New System.Drawing.Size(117, 33)
        Me.cmdInsert.TabIndex = 11
        Me.cmdInsert.Text = "Insert"
        Me.cmdInsert.UseVisualStyleBackColor = True
        '
        'chkShowHiddenFields
        '
        Me.chkShowHiddenFields.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkShowHiddenFields.AutoSize = True
        Me.chkShowHiddenFields.Location = New System.Drawing.Point(6, 298)
        Me.chkShowHiddenFields.Name = "chkShowHiddenFields"
        Me.chkShowHiddenFields.Size = New System.Drawing.Size(175, 27)
        Me.chkShowHiddenFields.TabIndex = 12
        Me.chkShowHiddenFields.Text = "Show hidden fields"
        Me.chkShowHiddenFields.UseVisualStyleBackColor = True
        Me.chkShowHiddenFields.ForeColor = System.Drawing.Color.Black
        '
        'cmsMenuTables
        '
        Me.cmsMenuTables.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.cmsMenuTables.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowTableXMLToolStripMenuItem, Me.ToolStripSeparator1, Me.ShowTableListXMLToolStripMenuItem})
        Me.cmsMenuTables.Name = "cmsMenu"
        Me.cmsMenuTables.Size = New System.Drawing.Size(213, 86)
        '
        'ShowTableXMLToolStripMenuItem
        '
        Me.ShowTableXMLToolStripMenuItem.Name = "ShowTableXMLToolStripMenuItem"
        Me.ShowTableXMLToolStripMenuItem.Size = New System.Drawing.Size(212, 24)
        Me.ShowTableXMLToolStripMenuItem.Text = "Show Table XML"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(209, 6)
        '
        'ShowTableListXMLToolStripMenuItem
        '
        Me.ShowTableListXMLToolStripMenuItem.Name = "ShowTableListXMLToolStripMenuItem"
        Me.ShowTableListXMLToolStripMenuItem.Size = New System.Drawing.Size(212, 24)
        Me.ShowTableListXMLToolStripMenuItem.Text = "Show Table List XML"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 79)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 23)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "File Order:"
        Me.Label1.Visible = False
        '
        'txtFileOrder
        '
        Me.txtFileOrder.ForeColor = System.Drawing.Color.Black
        Me.txtFileOrder.Location = New System.Drawing.Point(81, 71)
        Me.txtFileOrder.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtFileOrder.Name = "txtFileOrder"
        Me.txtFileOrder.Size = New System.Drawing.Size(62, 29)
        Me.txtFileOrder.TabIndex = 14
        Me.txtFileOrder.Visible = False
        '
        'tvFields
        '
        Me.tvFields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvFields.Location = New System.Drawing.Point(6, 71)
        Me.tvFields.Name = "tvFields"
        Me.tvFields.ShowLines = False
        Me.tvFields.Size = New System.Drawing.Size(327, 220)
        Me.tvFields.TabIndex = 15
        '
        'lblLoading
        '
        Me.lblLoading.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblLoading.BackColor = System.Drawing.SystemColors.Window
        Me.lblLoading.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoading.Location = New System.Drawing.Point(136, 138)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(73, 20)
        Me.lblLoading.TabIndex = 16
        Me.lblLoading.Text = "Loading..."
        Me.lblLoading.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLoading.Visible = False
        '
        'picLoadingAnimation
        '
        Me.picLoadingAnimation.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.picLoadingAnimation.BackColor = System.Drawing.SystemColors.Window
        Me.picLoadingAnimation.ErrorImage = My.Resources.Resources.ajax_loader
        Me.picLoadingAnimation.Image = My.Resources.Resources.ajax_loader
        Me.picLoadingAnimation.InitialImage = My.Resources.Resources.ajax_loader
        Me.picLoadingAnimation.Location = New System.Drawing.Point(162, 174)
        Me.picLoadingAnimation.Name = "picLoadingAnimation"
        Me.picLoadingAnimation.Size = New System.Drawing.Size(16, 16)
        Me.picLoadingAnimation.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picLoadingAnimation.TabIndex = 17
        Me.picLoadingAnimation.TabStop = False
        '
        'ucInsertField
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 21.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.picLoadingAnimation)
        Me.Controls.Add(Me.lblLoading)
        Me.Controls.Add(Me.tvFields)
        Me.Controls.Add(Me.txtFileOrder)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkShowHiddenFields)
        Me.Controls.Add(Me.cmdInsert)
        Me.Controls.Add(Me.pbHeader)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.cmbTables)
        Me.Controls.Add(Me.lblHeader)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "ucInsertField"
        Me.Size = New System.Drawing.Size(336, 341)
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsMenuTables.ResumeLayout(False)
        CType(Me.picLoadingAnimation, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbTables As System.Windows.Forms.ComboBox
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents pbHeader As System.Windows.Forms.PictureBox
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents cmdInsert As System.Windows.Forms.Button
    Friend WithEvents chkShowHiddenFields As System.Windows.Forms.CheckBox
    Friend WithEvents cmsMenuTables As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ShowTableXMLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ShowTableListXMLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtFileOrder As System.Windows.Forms.TextBox
    Friend WithEvents tvFields As System.Windows.Forms.TreeView
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents picLoadingAnimation As System.Windows.Forms.PictureBox
End Class
