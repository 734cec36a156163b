<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucJsPathList
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.txtFileOrder = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkShowHiddenFields = New System.Windows.Forms.CheckBox()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.cmbTables = New System.Windows.Forms.ComboBox()
        Me.tvFields = New System.Windows.Forms.TreeView()
        Me.picLoadingAnimation = New System.Windows.Forms.PictureBox()
        Me.cmbChildTables = New System.Windows.Forms.ComboBox()
        CType(Me.picLoadingAnimation, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblLoading
        '
        Me.lblLoading.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblLoading.BackColor = System.Drawing.SystemColors.Window
        Me.lblLoading.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoading.Location = New System.Drawing.Point(146, 194)
        Me.lblLoading.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(73, 26)
        Me.lblLoading.TabIndex = 26
        Me.lblLoading.Text = "Loading..."
        Me.lblLoading.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtFileOrder
        '
        Me.txtFileOrder.ForeColor = System.Drawing.Color.Black
        Me.txtFileOrder.Location = New System.Drawing.Point(67, 69)
        Me.txtFileOrder.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtFileOrder.Name = "txtFileOrder"
        Me.txtFileOrder.Size = New System.Drawing.Size(65, 22)
        Me.txtFileOrder.TabIndex = 24
        Me.txtFileOrder.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(-3, 66)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 16)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "File Order:"
        Me.Label1.Visible = False
        '
        'chkShowHiddenFields
        '
        Me.chkShowHiddenFields.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkShowHiddenFields.AutoSize = True
        Me.chkShowHiddenFields.Location = New System.Drawing.Point(260, 71)
        Me.chkShowHiddenFields.Name = "chkShowHiddenFields"
        Me.chkShowHiddenFields.Size = New System.Drawing.Size(104, 20)
        Me.chkShowHiddenFields.TabIndex = 22
        Me.chkShowHiddenFields.Text = "Show hidden"
        Me.chkShowHiddenFields.UseVisualStyleBackColor = True
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.ForeColor = System.Drawing.Color.Gray
        Me.txtSearch.Location = New System.Drawing.Point(0, 68)
        Me.txtSearch.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(252, 22)
        Me.txtSearch.TabIndex = 20
        Me.txtSearch.Text = "Search Fields"
        '
        'cmbTables
        '
        Me.cmbTables.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTables.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTables.FormattingEnabled = True
        Me.cmbTables.Location = New System.Drawing.Point(0, 0)
        Me.cmbTables.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cmbTables.Name = "cmbTables"
        Me.cmbTables.Size = New System.Drawing.Size(364, 24)
        Me.cmbTables.TabIndex = 17
        '
        'tvFields
        '
        Me.tvFields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvFields.HideSelection = False
        Me.tvFields.Location = New System.Drawing.Point(0, 99)
        Me.tvFields.Name = "tvFields"
        Me.tvFields.ShowLines = False
        Me.tvFields.Size = New System.Drawing.Size(364, 335)
        Me.tvFields.TabIndex = 25
        '
        'picLoadingAnimation
        '
        Me.picLoadingAnimation.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.picLoadingAnimation.BackColor = System.Drawing.SystemColors.Window
        Me.picLoadingAnimation.ErrorImage = Nothing
        Me.picLoadingAnimation.Image = My.Resources.Resources.ajax_loader
        Me.picLoadingAnimation.InitialImage = My.Resources.Resources.ajax_loader
        Me.picLoadingAnimation.Location = New System.Drawing.Point(172, 223)
        Me.picLoadingAnimation.Name = "picLoadingAnimation"
        Me.picLoadingAnimation.Size = New System.Drawing.Size(16, 16)
        Me.picLoadingAnimation.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picLoadingAnimation.TabIndex = 27
        Me.picLoadingAnimation.TabStop = False
        '
        'cmbChildTables
        '
        Me.cmbChildTables.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbChildTables.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbChildTables.FormattingEnabled = True
        Me.cmbChildTables.Location = New System.Drawing.Point(0, 34)
        Me.cmbChildTables.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cmbChildTables.Name = "cmbChildTables"
        Me.cmbChildTables.Size = New System.Drawing.Size(364, 24)
        Me.cmbChildTables.TabIndex = 28
        '
        'ucJsPathList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.cmbChildTables)
        Me.Controls.Add(Me.picLoadingAnimation)
        Me.Controls.Add(Me.lblLoading)
        Me.Controls.Add(Me.txtFileOrder)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkShowHiddenFields)
        Me.Controls.Add(Me.cmbTables)
        Me.Controls.Add(Me.tvFields)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "ucJsPathList"
        Me.Size = New System.Drawing.Size(364, 435)
        CType(Me.picLoadingAnimation, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents txtFileOrder As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkShowHiddenFields As System.Windows.Forms.CheckBox
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents cmbTables As System.Windows.Forms.ComboBox
    Friend WithEvents tvFields As System.Windows.Forms.TreeView
    Friend WithEvents picLoadingAnimation As System.Windows.Forms.PictureBox
    Friend WithEvents cmbChildTables As ComboBox
End Class
