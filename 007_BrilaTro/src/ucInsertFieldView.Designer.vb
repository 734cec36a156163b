<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucInsertFieldView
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
        Me.components = New System.ComponentModel.Container()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.cmdInsert = New System.Windows.Forms.Button()
        Me.cmsMenuTables = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowTableXMLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ShowTableListXMLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsContentControls = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AddCheckboxToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertAsFieldToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertAsRichTextFieldToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertAsIsEmptyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertAsIsNotEmptyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtPreviewFieldValue = New System.Windows.Forms.TextBox()
        Me.UcJsPathList1 = New BrilaTro.ucJsPathList()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsMenuTables.SuspendLayout()
        Me.cmsContentControls.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblHeader
        '
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(54, 14)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(86, 21)
        Me.lblHeader.TabIndex = 9
        Me.lblHeader.Text = "Insert Field"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pbHeader
        '
        Me.pbHeader.Location = New System.Drawing.Point(0, 0)
        Me.pbHeader.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(48, 48)
        Me.pbHeader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbHeader.TabIndex = 8
        Me.pbHeader.TabStop = False
        '
        'cmdInsert
        '
        Me.cmdInsert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdInsert.Location = New System.Drawing.Point(370, 492)
        Me.cmdInsert.Name = "cmdInsert"
        Me.cmdInsert.Size = New System.Drawing.Size(85, 32)
        Me.cmdInsert.TabIndex = 11
        Me.cmdInsert.Text = "Insert"
        Me.cmdInsert.UseVisualStyleBackColor = True
        '
        'cmsMenuTables
        '
        Me.cmsMenuTables.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowTableXMLToolStripMenuItem, Me.ToolStripSeparator1, Me.ShowTableListXMLToolStripMenuItem})
        Me.cmsMenuTables.Name = "cmsMenu"
        Me.cmsMenuTables.Size = New System.Drawing.Size(182, 54)
        '
        'ShowTableXMLToolStripMenuItem
        '
        Me.ShowTableXMLToolStripMenuItem.Name = "ShowTableXMLToolStripMenuItem"
        Me.ShowTableXMLToolStripMenuItem.Size = New System.Drawing.Size(181, 22)
        Me.ShowTableXMLToolStripMenuItem.Text = "Show Table XML"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(178, 6)
        '
        'ShowTableListXMLToolStripMenuItem
        '
        Me.ShowTableListXMLToolStripMenuItem.Name = "ShowTableListXMLToolStripMenuItem"
        Me.ShowTableListXMLToolStripMenuItem.Size = New System.Drawing.Size(181, 22)
        Me.ShowTableListXMLToolStripMenuItem.Text = "Show Table List XML"
        '
        'cmsContentControls
        '
        Me.cmsContentControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InsertAsFieldToolStripMenuItem, Me.AddCheckboxToolStripMenuItem, Me.InsertAsRichTextFieldToolStripMenuItem, Me.InsertAsIsEmptyToolStripMenuItem, Me.InsertAsIsNotEmptyToolStripMenuItem})
        Me.cmsContentControls.Name = "cmsContentControls"
        Me.cmsContentControls.Size = New System.Drawing.Size(195, 136)
        '
        'AddCheckboxToolStripMenuItem
        '
        Me.AddCheckboxToolStripMenuItem.Image = My.Resources.Resources.flash_on
        Me.AddCheckboxToolStripMenuItem.Name = "AddCheckboxToolStripMenuItem"
        Me.AddCheckboxToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.AddCheckboxToolStripMenuItem.Text = "Insert As Checkbox"
        Me.AddCheckboxToolStripMenuItem.Visible = False
        '
        'InsertAsFieldToolStripMenuItem
        '
        Me.InsertAsFieldToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.InsertAsFieldToolStripMenuItem.Image = My.Resources.Resources.flash_on
        Me.InsertAsFieldToolStripMenuItem.Name = "InsertAsFieldToolStripMenuItem"
        Me.InsertAsFieldToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.InsertAsFieldToolStripMenuItem.Text = "Insert As Field"
        '
        'InsertAsRichTextFieldToolStripMenuItem
        '
        Me.InsertAsRichTextFieldToolStripMenuItem.Image = My.Resources.Resources.flash_on
        Me.InsertAsRichTextFieldToolStripMenuItem.Name = "InsertAsRichTextFieldToolStripMenuItem"
        Me.InsertAsRichTextFieldToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.InsertAsRichTextFieldToolStripMenuItem.Text = "Insert As RichText Field"
        '
        'InsertAsIsEmptyToolStripMenuItem
        '
        Me.InsertAsIsEmptyToolStripMenuItem.Image = My.Resources.Resources.flash_on
        Me.InsertAsIsEmptyToolStripMenuItem.Name = "InsertAsIsEmptyToolStripMenuItem"
        Me.InsertAsIsEmptyToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.InsertAsIsEmptyToolStripMenuItem.Text = "Insert As IsEmpty()"
        '
        'InsertAsIsNotEmptyToolStripMenuItem
        '
        Me.InsertAsIsNotEmptyToolStripMenuItem.Image = My.Resources.Resources.flash_on
        Me.InsertAsIsNotEmptyToolStripMenuItem.Name = "InsertAsIsNotEmptyToolStripMenuItem"
        Me.InsertAsIsNotEmptyToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.InsertAsIsNotEmptyToolStripMenuItem.Text = "Insert As IsNotEmpty()"
        '
        'txtPreviewFieldValue
        '
        Me.txtPreviewFieldValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPreviewFieldValue.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPreviewFieldValue.Location = New System.Drawing.Point(3, 492)
        Me.txtPreviewFieldValue.Multiline = True
        Me.txtPreviewFieldValue.Name = "txtPreviewFieldValue"
        Me.txtPreviewFieldValue.ReadOnly = True
        Me.txtPreviewFieldValue.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtPreviewFieldValue.Size = New System.Drawing.Size(364, 29)
        Me.txtPreviewFieldValue.TabIndex = 14
        '
        'UcJsPathList1
        '
        Me.UcJsPathList1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UcJsPathList1.BackColor = System.Drawing.SystemColors.Control
        Me.UcJsPathList1.DefaultTable = Nothing
        Me.UcJsPathList1.DefaultTableFileOrder = Nothing
        Me.UcJsPathList1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UcJsPathList1.InsertPaneData = Nothing
        Me.UcJsPathList1.ZendaLio = Nothing
        Me.UcJsPathList1.Location = New System.Drawing.Point(0, 58)
        Me.UcJsPathList1.Mapping = Nothing
        Me.UcJsPathList1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 3)
        Me.UcJsPathList1.Mode = BrilaTro.InsertFieldMode.Normal
        Me.UcJsPathList1.Name = "UcJsPathList1"
        Me.UcJsPathList1.Size = New System.Drawing.Size(455, 428)
        Me.UcJsPathList1.TabIndex = 12
        '
        'ucInsertFieldView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.txtPreviewFieldValue)
        Me.Controls.Add(Me.cmdInsert)
        Me.Controls.Add(Me.UcJsPathList1)
        Me.Controls.Add(Me.pbHeader)
        Me.Controls.Add(Me.lblHeader)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "ucInsertFieldView"
        Me.Size = New System.Drawing.Size(455, 524)
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsMenuTables.ResumeLayout(False)
        Me.cmsContentControls.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents pbHeader As System.Windows.Forms.PictureBox
    Friend WithEvents cmdInsert As System.Windows.Forms.Button
    Friend WithEvents cmsMenuTables As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ShowTableXMLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ShowTableListXMLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmsContentControls As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents AddCheckboxToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UcJsPathList1 As ucJsPathList
    Friend WithEvents txtPreviewFieldValue As System.Windows.Forms.TextBox
    Friend WithEvents InsertAsRichTextFieldToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertAsIsEmptyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertAsIsNotEmptyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertAsFieldToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
