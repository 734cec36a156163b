<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucInsertFunctionView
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucInsertFunctionView))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.menu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuInsert = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuInsertRichText = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuInsertCheckbox = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuInsertAsIsEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuInsertAsIsNotEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.btnNew = New System.Windows.Forms.Button()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.tvFunctions = New System.Windows.Forms.TreeView()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.btnViewCode = New System.Windows.Forms.Button()
        Me.cmbDataTypes = New System.Windows.Forms.ComboBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.colEdit = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDatatype = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colMappingType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colMapping = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDefaultValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.menu.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "Function.png")
        Me.ImageList1.Images.SetKeyName(1, "String.png")
        '
        'menu
        '
        Me.menu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuInsert, Me.menuInsertRichText, Me.menuInsertCheckbox, Me.menuInsertAsIsEmpty, Me.menuInsertAsIsNotEmpty, Me.menuCopy, Me.menuDuplicate, Me.menuPaste, Me.menuDelete})
        Me.menu.Name = "menu"
        Me.menu.Size = New System.Drawing.Size(193, 202)
        '
        'menuInsert
        '
        Me.menuInsert.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.menuInsert.Image = My.Resources.Resources.flash_on
        Me.menuInsert.Name = "menuInsert"
        Me.menuInsert.Size = New System.Drawing.Size(192, 22)
        Me.menuInsert.Text = "Insert as Field"
        '
        'menuInsertRichText
        '
        Me.menuInsertRichText.Image = My.Resources.Resources.flash_on
        Me.menuInsertRichText.Name = "menuInsertRichText"
        Me.menuInsertRichText.Size = New System.Drawing.Size(192, 22)
        Me.menuInsertRichText.Text = "Insert as RichText Field"
        '
        'menuInsertCheckbox
        '
        Me.menuInsertCheckbox.Image = My.Resources.Resources.flash_on
        Me.menuInsertCheckbox.Name = "menuInsertCheckbox"
        Me.menuInsertCheckbox.Size = New System.Drawing.Size(192, 22)
        Me.menuInsertCheckbox.Text = "Insert as Checkbox"
        '
        'menuInsertAsIsEmpty
        '
        Me.menuInsertAsIsEmpty.Image = My.Resources.Resources.flash_on
        Me.menuInsertAsIsEmpty.Name = "menuInsertAsIsEmpty"
        Me.menuInsertAsIsEmpty.Size = New System.Drawing.Size(192, 22)
        Me.menuInsertAsIsEmpty.Text = "Insert As IsEmpty()"
        '
        'menuInsertAsIsNotEmpty
        '
        Me.menuInsertAsIsNotEmpty.Image = My.Resources.Resources.flash_on
        Me.menuInsertAsIsNotEmpty.Name = "menuInsertAsIsNotEmpty"
        Me.menuInsertAsIsNotEmpty.Size = New System.Drawing.Size(192, 22)
        Me.menuInsertAsIsNotEmpty.Text = "Insert As IsNotEmpty()"
        '
        'menuCopy
        '
        Me.menuCopy.Image = My.Resources.Resources.copy
        Me.menuCopy.Name = "menuCopy"
        Me.menuCopy.Size = New System.Drawing.Size(192, 22)
        Me.menuCopy.Text = "Copy"
        '
        'menuDuplicate
        '
        Me.menuDuplicate.Image = My.Resources.Resources.copy
        Me.menuDuplicate.Name = "menuDuplicate"
        Me.menuDuplicate.Size = New System.Drawing.Size(192, 22)
        Me.menuDuplicate.Text = "Duplicate"
        '
        'menuPaste
        '
        Me.menuPaste.Image = My.Resources.Resources.paste
        Me.menuPaste.Name = "menuPaste"
        Me.menuPaste.Size = New System.Drawing.Size(192, 22)
        Me.menuPaste.Text = "Paste"
        '
        'menuDelete
        '
        Me.menuDelete.Image = My.Resources.Resources.Delete
        Me.menuDelete.Name = "menuDelete"
        Me.menuDelete.Size = New System.Drawing.Size(192, 22)
        Me.menuDelete.Text = "Delete"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnNew)
        Me.SplitContainer1.Panel1.Controls.Add(Me.pbHeader)
        Me.SplitContainer1.Panel1.Controls.Add(Me.tvFunctions)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblHeader)
        Me.SplitContainer1.Panel1MinSize = 100
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnViewCode)
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmbDataTypes)
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmdCancel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnSave)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblName)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblDescription)
        Me.SplitContainer1.Panel2.Controls.Add(Me.txtDescription)
        Me.SplitContainer1.Panel2.Controls.Add(Me.txtName)
        Me.SplitContainer1.Panel2MinSize = 375
        Me.SplitContainer1.Size = New System.Drawing.Size(386, 584)
        Me.SplitContainer1.SplitterDistance = 205
        Me.SplitContainer1.TabIndex = 41
        '
        'btnNew
        '
        Me.btnNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNew.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnNew.Location = New System.Drawing.Point(326, 9)
        Me.btnNew.Margin = New System.Windows.Forms.Padding(5)
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(55, 32)
        Me.btnNew.TabIndex = 31
        Me.btnNew.Text = "New"
        Me.btnNew.UseVisualStyleBackColor = True
        '
        'pbHeader
        '
        Me.pbHeader.BackColor = System.Drawing.Color.Transparent
        Me.pbHeader.Image = My.Resources.Resources.calc_primary
        Me.pbHeader.Location = New System.Drawing.Point(-1, -1)
        Me.pbHeader.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(48, 48)
        Me.pbHeader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbHeader.TabIndex = 7
        Me.pbHeader.TabStop = False
        '
        'tvFunctions
        '
        Me.tvFunctions.AllowDrop = True
        Me.tvFunctions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tvFunctions.ImageIndex = 0
        Me.tvFunctions.ImageList = Me.ImageList1
        Me.tvFunctions.Location = New System.Drawing.Point(0, 58)
        Me.tvFunctions.Margin = New System.Windows.Forms.Padding(4)
        Me.tvFunctions.Name = "tvFunctions"
        Me.tvFunctions.SelectedImageIndex = 0
        Me.tvFunctions.Size = New System.Drawing.Size(386, 147)
        Me.tvFunctions.TabIndex = 32
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(54, 14)
        Me.lblHeader.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(130, 21)
        Me.lblHeader.TabIndex = 8
        Me.lblHeader.Text = "Insert Calculation"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnViewCode
        '
        Me.btnViewCode.Enabled = False
        Me.btnViewCode.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnViewCode.Location = New System.Drawing.Point(0, 170)
        Me.btnViewCode.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnViewCode.Name = "btnViewCode"
        Me.btnViewCode.Size = New System.Drawing.Size(123, 32)
        Me.btnViewCode.TabIndex = 44
        Me.btnViewCode.Text = "Edit JavaScript"
        Me.btnViewCode.UseVisualStyleBackColor = True
        '
        'cmbDataTypes
        '
        Me.cmbDataTypes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbDataTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDataTypes.FormattingEnabled = True
        Me.cmbDataTypes.Location = New System.Drawing.Point(0, 136)
        Me.cmbDataTypes.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cmbDataTypes.Name = "cmbDataTypes"
        Me.cmbDataTypes.Size = New System.Drawing.Size(386, 24)
        Me.cmbDataTypes.TabIndex = 38
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(296, 337)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(5)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(85, 32)
        Me.cmdCancel.TabIndex = 43
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(0, 116)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(82, 16)
        Me.Label1.TabIndex = 37
        Me.Label1.Text = "Return Type"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(201, 337)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(5)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(85, 32)
        Me.btnSave.TabIndex = 30
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Location = New System.Drawing.Point(0, 5)
        Me.lblName.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(50, 16)
        Me.lblName.TabIndex = 33
        Me.lblName.Text = "Name*"
        '
        'lblDescription
        '
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(0, 51)
        Me.lblDescription.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(76, 16)
        Me.lblDescription.TabIndex = 34
        Me.lblDescription.Text = "Description"
        '
        'txtDescription
        '
        Me.txtDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDescription.Location = New System.Drawing.Point(0, 71)
        Me.txtDescription.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(386, 41)
        Me.txtDescription.TabIndex = 36
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(0, 25)
        Me.txtName.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(386, 22)
        Me.txtName.TabIndex = 35
        '
        'colEdit
        '
        Me.colEdit.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colEdit.HeaderText = ""
        Me.colEdit.MinimumWidth = 40
        Me.colEdit.Name = "colEdit"
        Me.colEdit.ReadOnly = True
        Me.colEdit.Text = "Edit"
        Me.colEdit.UseColumnTextForButtonValue = True
        Me.colEdit.Width = 40
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colName.DataPropertyName = "Name"
        Me.colName.HeaderText = "Name"
        Me.colName.MinimumWidth = 70
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        '
        'colDatatype
        '
        Me.colDatatype.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDatatype.FillWeight = 120.0!
        Me.colDatatype.HeaderText = "Data Type"
        Me.colDatatype.MinimumWidth = 70
        Me.colDatatype.Name = "colDatatype"
        Me.colDatatype.ReadOnly = True
        '
        'colMappingType
        '
        Me.colMappingType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colMappingType.FillWeight = 120.0!
        Me.colMappingType.HeaderText = "Mapping Type"
        Me.colMappingType.MinimumWidth = 70
        Me.colMappingType.Name = "colMappingType"
        Me.colMappingType.ReadOnly = True
        '
        'colMapping
        '
        Me.colMapping.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colMapping.FillWeight = 200.0!
        Me.colMapping.HeaderText = "Mapping"
        Me.colMapping.MinimumWidth = 70
        Me.colMapping.Name = "colMapping"
        Me.colMapping.ReadOnly = True
        Me.colMapping.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'colDefaultValue
        '
        Me.colDefaultValue.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDefaultValue.DataPropertyName = "DefaultValue.Value"
        Me.colDefaultValue.HeaderText = "Default Value"
        Me.colDefaultValue.MinimumWidth = 60
        Me.colDefaultValue.Name = "colDefaultValue"
        Me.colDefaultValue.ReadOnly = True
        '
        'ucInsertFunctionView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "ucInsertFunctionView"
        Me.Size = New System.Drawing.Size(386, 584)
        Me.menu.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents pbHeader As System.Windows.Forms.PictureBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnNew As System.Windows.Forms.Button
    Friend WithEvents tvFunctions As System.Windows.Forms.TreeView
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents colEdit As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDatatype As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colMappingType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colMapping As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDefaultValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents menu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents menuDuplicate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuInsert As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmbDataTypes As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents menuInsertCheckbox As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents btnViewCode As System.Windows.Forms.Button
    Friend WithEvents menuInsertRichText As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuInsertAsIsEmpty As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuInsertAsIsNotEmpty As System.Windows.Forms.ToolStripMenuItem

End Class
