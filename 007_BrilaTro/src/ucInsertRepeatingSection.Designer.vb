<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucInsertRepeatingSection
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
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.cboMatterTables = New System.Windows.Forms.ComboBox()
        Me.tvFields = New System.Windows.Forms.TreeView()
        Me.picLoadingAnimation = New System.Windows.Forms.PictureBox()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.txtFileOrder = New System.Windows.Forms.TextBox()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.chkTableField = New System.Windows.Forms.CheckBox()
        Me.tabBindingSource = New System.Windows.Forms.TabControl()
        Me.tpMatterTables = New System.Windows.Forms.TabPage()
        Me.tpCalcFields = New System.Windows.Forms.TabPage()
        Me.txtSearchCalculatedFields = New System.Windows.Forms.TextBox()
        Me.ucCalculatedFieldsTreeView = New BrilaTro.ucFieldsTree()
        Me.cboCalculatedFieldsTables = New System.Windows.Forms.ComboBox()
        Me.tpCalcs = New System.Windows.Forms.TabPage()
        Me.ucCalcTreeView = New BrilaTro.ucFieldsTree()
        Me.tpQuestions = New System.Windows.Forms.TabPage()
        Me.ucQuestionsTreeView = New BrilaTro.ucFieldsTree()
        Me.tpTemplateData = New System.Windows.Forms.TabPage()
        Me.ucTemplateTreeView = New BrilaTro.ucFieldsTree()
        Me.cboBindingSource = New System.Windows.Forms.ComboBox()
        CType(Me.picLoadingAnimation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabBindingSource.SuspendLayout()
        Me.tpMatterTables.SuspendLayout()
        Me.tpCalcFields.SuspendLayout()
        Me.tpCalcs.SuspendLayout()
        Me.tpQuestions.SuspendLayout()
        Me.tpTemplateData.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.ForeColor = System.Drawing.Color.Gray
        Me.txtSearch.Location = New System.Drawing.Point(4, 39)
        Me.txtSearch.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(465, 22)
        Me.txtSearch.TabIndex = 27
        Me.txtSearch.Text = "Search Fields"
        '
        'cboMatterTables
        '
        Me.cboMatterTables.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboMatterTables.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMatterTables.FormattingEnabled = True
        Me.cboMatterTables.Location = New System.Drawing.Point(4, 5)
        Me.cboMatterTables.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cboMatterTables.Name = "cboMatterTables"
        Me.cboMatterTables.Size = New System.Drawing.Size(465, 24)
        Me.cboMatterTables.TabIndex = 26
        '
        'tvFields
        '
        Me.tvFields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvFields.HideSelection = False
        Me.tvFields.Location = New System.Drawing.Point(4, 71)
        Me.tvFields.Margin = New System.Windows.Forms.Padding(4, 5, 4, 3)
        Me.tvFields.Name = "tvFields"
        Me.tvFields.ShowLines = False
        Me.tvFields.Size = New System.Drawing.Size(465, 446)
        Me.tvFields.TabIndex = 28
        '
        'picLoadingAnimation
        '
        Me.picLoadingAnimation.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.picLoadingAnimation.BackColor = System.Drawing.SystemColors.Window
        Me.picLoadingAnimation.ErrorImage = Nothing
        Me.picLoadingAnimation.Image = My.Resources.Resources.ajax_loader
        Me.picLoadingAnimation.InitialImage = My.Resources.Resources.ajax_loader
        Me.picLoadingAnimation.Location = New System.Drawing.Point(227, 330)
        Me.picLoadingAnimation.Margin = New System.Windows.Forms.Padding(4)
        Me.picLoadingAnimation.Name = "picLoadingAnimation"
        Me.picLoadingAnimation.Size = New System.Drawing.Size(16, 16)
        Me.picLoadingAnimation.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picLoadingAnimation.TabIndex = 30
        Me.picLoadingAnimation.TabStop = False
        '
        'lblLoading
        '
        Me.lblLoading.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblLoading.BackColor = System.Drawing.SystemColors.Window
        Me.lblLoading.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoading.Location = New System.Drawing.Point(193, 297)
        Me.lblLoading.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(97, 32)
        Me.lblLoading.TabIndex = 29
        Me.lblLoading.Text = "Loading..."
        Me.lblLoading.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtFileOrder
        '
        Me.txtFileOrder.Location = New System.Drawing.Point(324, 39)
        Me.txtFileOrder.Margin = New System.Windows.Forms.Padding(4)
        Me.txtFileOrder.Name = "txtFileOrder"
        Me.txtFileOrder.Size = New System.Drawing.Size(41, 22)
        Me.txtFileOrder.TabIndex = 31
        Me.txtFileOrder.Visible = False
        '
        'pbHeader
        '
        Me.pbHeader.Location = New System.Drawing.Point(0, 0)
        Me.pbHeader.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(48, 48)
        Me.pbHeader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbHeader.TabIndex = 32
        Me.pbHeader.TabStop = False
        '
        'lblHeader
        '
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(54, 14)
        Me.lblHeader.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(215, 21)
        Me.lblHeader.TabIndex = 33
        Me.lblHeader.Text = "Insert Repeating Section Field"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkTableField
        '
        Me.chkTableField.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkTableField.AutoSize = True
        Me.chkTableField.Checked = True
        Me.chkTableField.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTableField.Location = New System.Drawing.Point(383, 34)
        Me.chkTableField.Name = "chkTableField"
        Me.chkTableField.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkTableField.Size = New System.Drawing.Size(96, 20)
        Me.chkTableField.TabIndex = 35
        Me.chkTableField.Text = "Table Field"
        Me.chkTableField.UseVisualStyleBackColor = True
        '
        'tabBindingSource
        '
        Me.tabBindingSource.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabBindingSource.Controls.Add(Me.tpMatterTables)
        Me.tabBindingSource.Controls.Add(Me.tpCalcFields)
        Me.tabBindingSource.Controls.Add(Me.tpCalcs)
        Me.tabBindingSource.Controls.Add(Me.tpQuestions)
        Me.tabBindingSource.Controls.Add(Me.tpTemplateData)
        Me.tabBindingSource.Location = New System.Drawing.Point(3, 87)
        Me.tabBindingSource.Name = "tabBindingSource"
        Me.tabBindingSource.SelectedIndex = 0
        Me.tabBindingSource.Size = New System.Drawing.Size(477, 552)
        Me.tabBindingSource.TabIndex = 36
        '
        'tpMatterTables
        '
        Me.tpMatterTables.Controls.Add(Me.cboMatterTables)
        Me.tpMatterTables.Controls.Add(Me.txtSearch)
        Me.tpMatterTables.Controls.Add(Me.tvFields)
        Me.tpMatterTables.Controls.Add(Me.txtFileOrder)
        Me.tpMatterTables.Location = New System.Drawing.Point(4, 25)
        Me.tpMatterTables.Name = "tpMatterTables"
        Me.tpMatterTables.Padding = New System.Windows.Forms.Padding(3)
        Me.tpMatterTables.Size = New System.Drawing.Size(469, 523)
        Me.tpMatterTables.TabIndex = 0
        Me.tpMatterTables.Text = "Matter Tables"
        Me.tpMatterTables.UseVisualStyleBackColor = True
        '
        'tpCalcFields
        '
        Me.tpCalcFields.Controls.Add(Me.txtSearchCalculatedFields)
        Me.tpCalcFields.Controls.Add(Me.ucCalculatedFieldsTreeView)
        Me.tpCalcFields.Controls.Add(Me.cboCalculatedFieldsTables)
        Me.tpCalcFields.Location = New System.Drawing.Point(4, 25)
        Me.tpCalcFields.Name = "tpCalcFields"
        Me.tpCalcFields.Size = New System.Drawing.Size(469, 523)
        Me.tpCalcFields.TabIndex = 3
        Me.tpCalcFields.Text = "Calc Fields"
        Me.tpCalcFields.UseVisualStyleBackColor = True
        '
        'txtSearchCalculatedFields
        '
        Me.txtSearchCalculatedFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearchCalculatedFields.ForeColor = System.Drawing.Color.Gray
        Me.txtSearchCalculatedFields.Location = New System.Drawing.Point(4, 39)
        Me.txtSearchCalculatedFields.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtSearchCalculatedFields.Name = "txtSearchCalculatedFields"
        Me.txtSearchCalculatedFields.Size = New System.Drawing.Size(465, 22)
        Me.txtSearchCalculatedFields.TabIndex = 31
        Me.txtSearchCalculatedFields.Text = "Search Fields"
        '
        'ucCalculatedFieldsTreeView
        '
        Me.ucCalculatedFieldsTreeView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucCalculatedFieldsTreeView.EditProperties = True
        Me.ucCalculatedFieldsTreeView.Fields = Nothing
        Me.ucCalculatedFieldsTreeView.Location = New System.Drawing.Point(4, 71)
        Me.ucCalculatedFieldsTreeView.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.ucCalculatedFieldsTreeView.Name = "ucCalculatedFieldsTreeView"
        Me.ucCalculatedFieldsTreeView.Size = New System.Drawing.Size(465, 446)
        Me.ucCalculatedFieldsTreeView.TabIndex = 30
        '
        'cboCalculatedFieldsTables
        '
        Me.cboCalculatedFieldsTables.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboCalculatedFieldsTables.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCalculatedFieldsTables.FormattingEnabled = True
        Me.cboCalculatedFieldsTables.Location = New System.Drawing.Point(4, 5)
        Me.cboCalculatedFieldsTables.Margin = New System.Windows.Forms.Padding(5, 6, 5, 6)
        Me.cboCalculatedFieldsTables.Name = "cboCalculatedFieldsTables"
        Me.cboCalculatedFieldsTables.Size = New System.Drawing.Size(465, 24)
        Me.cboCalculatedFieldsTables.TabIndex = 29
        '
        'tpCalcs
        '
        Me.tpCalcs.Controls.Add(Me.ucCalcTreeView)
        Me.tpCalcs.Location = New System.Drawing.Point(4, 25)
        Me.tpCalcs.Name = "tpCalcs"
        Me.tpCalcs.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCalcs.Size = New System.Drawing.Size(469, 523)
        Me.tpCalcs.TabIndex = 1
        Me.tpCalcs.Text = "Calcs"
        Me.tpCalcs.UseVisualStyleBackColor = True
        '
        'ucCalcTreeView
        '
        Me.ucCalcTreeView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucCalcTreeView.EditProperties = True
        Me.ucCalcTreeView.Fields = Nothing
        Me.ucCalcTreeView.Location = New System.Drawing.Point(4, 5)
        Me.ucCalcTreeView.Margin = New System.Windows.Forms.Padding(4)
        Me.ucCalcTreeView.Name = "ucCalcTreeView"
        Me.ucCalcTreeView.Size = New System.Drawing.Size(465, 512)
        Me.ucCalcTreeView.TabIndex = 1
        '
        'tpQuestions
        '
        Me.tpQuestions.Controls.Add(Me.ucQuestionsTreeView)
        Me.tpQuestions.Location = New System.Drawing.Point(4, 25)
        Me.tpQuestions.Name = "tpQuestions"
        Me.tpQuestions.Size = New System.Drawing.Size(469, 523)
        Me.tpQuestions.TabIndex = 4
        Me.tpQuestions.Text = "Questions"
        Me.tpQuestions.UseVisualStyleBackColor = True
        '
        'ucQuestionsTreeView
        '
        Me.ucQuestionsTreeView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucQuestionsTreeView.EditProperties = True
        Me.ucQuestionsTreeView.Fields = Nothing
        Me.ucQuestionsTreeView.Location = New System.Drawing.Point(4, 5)
        Me.ucQuestionsTreeView.Margin = New System.Windows.Forms.Padding(5)
        Me.ucQuestionsTreeView.Name = "ucQuestionsTreeView"
        Me.ucQuestionsTreeView.Size = New System.Drawing.Size(465, 515)
        Me.ucQuestionsTreeView.TabIndex = 2
        '
        'tpTemplateData
        '
        Me.tpTemplateData.Controls.Add(Me.ucTemplateTreeView)
        Me.tpTemplateData.Location = New System.Drawing.Point(4, 25)
        Me.tpTemplateData.Name = "tpTemplateData"
        Me.tpTemplateData.Size = New System.Drawing.Size(469, 523)
        Me.tpTemplateData.TabIndex = 2
        Me.tpTemplateData.Text = "Template Data"
        Me.tpTemplateData.UseVisualStyleBackColor = True
        '
        'ucTemplateTreeView
        '
        Me.ucTemplateTreeView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucTemplateTreeView.EditProperties = True
        Me.ucTemplateTreeView.Fields = Nothing
        Me.ucTemplateTreeView.Location = New System.Drawing.Point(4, 5)
        Me.ucTemplateTreeView.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.ucTemplateTreeView.Name = "ucTemplateTreeView"
        Me.ucTemplateTreeView.Size = New System.Drawing.Size(465, 512)
        Me.ucTemplateTreeView.TabIndex = 3
        '
        'cboBindingSource
        '
        Me.cboBindingSource.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboBindingSource.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBindingSource.FormattingEnabled = True
        Me.cboBindingSource.Location = New System.Drawing.Point(11, 62)
        Me.cboBindingSource.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cboBindingSource.Name = "cboBindingSource"
        Me.cboBindingSource.Size = New System.Drawing.Size(465, 24)
        Me.cboBindingSource.TabIndex = 37
        '
        'ucInsertRepeatingSection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cboBindingSource)
        Me.Controls.Add(Me.tabBindingSource)
        Me.Controls.Add(Me.chkTableField)
        Me.Controls.Add(Me.pbHeader)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.picLoadingAnimation)
        Me.Controls.Add(Me.lblLoading)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "ucInsertRepeatingSection"
        Me.Size = New System.Drawing.Size(483, 642)
        CType(Me.picLoadingAnimation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabBindingSource.ResumeLayout(False)
        Me.tpMatterTables.ResumeLayout(False)
        Me.tpMatterTables.PerformLayout()
        Me.tpCalcFields.ResumeLayout(False)
        Me.tpCalcFields.PerformLayout()
        Me.tpCalcs.ResumeLayout(False)
        Me.tpQuestions.ResumeLayout(False)
        Me.tpTemplateData.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents cboMatterTables As System.Windows.Forms.ComboBox
    Friend WithEvents tvFields As System.Windows.Forms.TreeView
    Friend WithEvents picLoadingAnimation As System.Windows.Forms.PictureBox
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents txtFileOrder As System.Windows.Forms.TextBox
    Friend WithEvents pbHeader As System.Windows.Forms.PictureBox
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents chkTableField As System.Windows.Forms.CheckBox
    Friend WithEvents tabBindingSource As System.Windows.Forms.TabControl
    Friend WithEvents tpMatterTables As System.Windows.Forms.TabPage
    Friend WithEvents tpCalcs As System.Windows.Forms.TabPage
    Friend WithEvents tpTemplateData As System.Windows.Forms.TabPage
    Friend WithEvents cboBindingSource As System.Windows.Forms.ComboBox
    Friend WithEvents tpCalcFields As System.Windows.Forms.TabPage
    Friend WithEvents ucCalcTreeView As BrilaTro.ucFieldsTree
    Friend WithEvents tpQuestions As System.Windows.Forms.TabPage
    Friend WithEvents ucQuestionsTreeView As BrilaTro.ucFieldsTree
    Friend WithEvents ucTemplateTreeView As BrilaTro.ucFieldsTree
    Friend WithEvents ucCalculatedFieldsTreeView As ucFieldsTree
    Friend WithEvents cboCalculatedFieldsTables As ComboBox
    Friend WithEvents txtSearchCalculatedFields As TextBox
End Class
