<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucMapping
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
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.txtFormat = New System.Windows.Forms.TextBox()
        Me.btnSetFormat = New System.Windows.Forms.Button()
        Me.lblFormat = New System.Windows.Forms.Label()
        Me.tcMapping = New System.Windows.Forms.TabControl()
        Me.tpLeapJsPath = New System.Windows.Forms.TabPage()
        Me.UcJsPathList1 = New BrilaTro.ucJsPathList()
        Me.tpLeapAsk = New System.Windows.Forms.TabPage()
        Me.listAsks = New System.Windows.Forms.ListBox()
        Me.tpLeapFunction = New System.Windows.Forms.TabPage()
        Me.listFunctions = New System.Windows.Forms.ListBox()
        Me.tpTemplate = New System.Windows.Forms.TabPage()
        Me.ucTemplateFields = New BrilaTro.ucTemplateFieldList()
        Me.cmbMappingTypes = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.tcMapping.SuspendLayout()
        Me.tpLeapJsPath.SuspendLayout()
        Me.tpLeapAsk.SuspendLayout()
        Me.tpLeapFunction.SuspendLayout()
        Me.tpTemplate.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.txtFormat)
        Me.Panel1.Controls.Add(Me.btnSetFormat)
        Me.Panel1.Controls.Add(Me.lblFormat)
        Me.Panel1.Controls.Add(Me.tcMapping)
        Me.Panel1.Location = New System.Drawing.Point(0, 34)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(465, 478)
        Me.Panel1.TabIndex = 16
        '
        'txtFormat
        '
        Me.txtFormat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txtFormat.Location = New System.Drawing.Point(55, 454)
        Me.txtFormat.Name = "txtFormat"
        Me.txtFormat.ReadOnly = True
        Me.txtFormat.Size = New System.Drawing.Size(310, 22)
        Me.txtFormat.TabIndex = 20
        '
        'btnSetFormat
        '
        Me.btnSetFormat.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btnSetFormat.Location = New System.Drawing.Point(370, 454)
        Me.btnSetFormat.Name = "btnSetFormat"
        Me.btnSetFormat.Size = New System.Drawing.Size(90, 22)
        Me.btnSetFormat.TabIndex = 19
        Me.btnSetFormat.Text = "Set Format"
        Me.btnSetFormat.UseVisualStyleBackColor = True
        '
        'lblFormat
        '
        Me.lblFormat.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.lblFormat.AutoSize = True
        Me.lblFormat.Location = New System.Drawing.Point(1, 457)
        Me.lblFormat.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblFormat.Name = "lblFormat"
        Me.lblFormat.Size = New System.Drawing.Size(50, 16)
        Me.lblFormat.TabIndex = 18
        Me.lblFormat.Text = "Format"
        '
        'tcMapping
        '
        Me.tcMapping.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tcMapping.Appearance = System.Windows.Forms.TabAppearance.FlatButtons
        Me.tcMapping.Controls.Add(Me.tpLeapJsPath)
        Me.tcMapping.Controls.Add(Me.tpLeapAsk)
        Me.tcMapping.Controls.Add(Me.tpLeapFunction)
        Me.tcMapping.Controls.Add(Me.tpTemplate)
        Me.tcMapping.ItemSize = New System.Drawing.Size(80, 20)
        Me.tcMapping.Location = New System.Drawing.Point(0, 0)
        Me.tcMapping.Margin = New System.Windows.Forms.Padding(5)
        Me.tcMapping.Name = "tcMapping"
        Me.tcMapping.SelectedIndex = 0
        Me.tcMapping.Size = New System.Drawing.Size(465, 449)
        Me.tcMapping.SizeMode = System.Windows.Forms.TabSizeMode.Fixed
        Me.tcMapping.TabIndex = 5
        '
        'tpLeapJsPath
        '
        Me.tpLeapJsPath.Controls.Add(Me.UcJsPathList1)
        Me.tpLeapJsPath.Location = New System.Drawing.Point(4, 24)
        Me.tpLeapJsPath.Margin = New System.Windows.Forms.Padding(5)
        Me.tpLeapJsPath.Name = "tpLeapJsPath"
        Me.tpLeapJsPath.Padding = New System.Windows.Forms.Padding(0, 0, 0, 10)
        Me.tpLeapJsPath.Size = New System.Drawing.Size(457, 421)
        Me.tpLeapJsPath.TabIndex = 0
        Me.tpLeapJsPath.Text = "LEAP Jspath"
        Me.tpLeapJsPath.UseVisualStyleBackColor = True
        '
        'UcJsPathList1
        '
        Me.UcJsPathList1.DefaultTable = Nothing
        Me.UcJsPathList1.DefaultTableFileOrder = Nothing
        Me.UcJsPathList1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcJsPathList1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UcJsPathList1.InsertPaneData = Nothing
        Me.UcJsPathList1.ZendaLio = Nothing
        Me.UcJsPathList1.Location = New System.Drawing.Point(0, 0)
        Me.UcJsPathList1.Mapping = Nothing
        Me.UcJsPathList1.Margin = New System.Windows.Forms.Padding(4)
        Me.UcJsPathList1.Mode = InsertFieldMode.Normal
        Me.UcJsPathList1.Name = "UcJsPathList1"
        Me.UcJsPathList1.Size = New System.Drawing.Size(457, 411)
        Me.UcJsPathList1.TabIndex = 0
        '
        'tpLeapAsk
        '
        Me.tpLeapAsk.Controls.Add(Me.listAsks)
        Me.tpLeapAsk.Location = New System.Drawing.Point(4, 24)
        Me.tpLeapAsk.Margin = New System.Windows.Forms.Padding(5)
        Me.tpLeapAsk.Name = "tpLeapAsk"
        Me.tpLeapAsk.Size = New System.Drawing.Size(457, 421)
        Me.tpLeapAsk.TabIndex = 1
        Me.tpLeapAsk.Text = "LEAP Ask"
        Me.tpLeapAsk.UseVisualStyleBackColor = True
        '
        'listAsks
        '
        Me.listAsks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.listAsks.FormattingEnabled = True
        Me.listAsks.ItemHeight = 16
        Me.listAsks.Location = New System.Drawing.Point(0, 0)
        Me.listAsks.Margin = New System.Windows.Forms.Padding(4)
        Me.listAsks.Name = "listAsks"
        Me.listAsks.Size = New System.Drawing.Size(457, 421)
        Me.listAsks.TabIndex = 18
        '
        'tpLeapFunction
        '
        Me.tpLeapFunction.Controls.Add(Me.listFunctions)
        Me.tpLeapFunction.Location = New System.Drawing.Point(4, 24)
        Me.tpLeapFunction.Margin = New System.Windows.Forms.Padding(5)
        Me.tpLeapFunction.Name = "tpLeapFunction"
        Me.tpLeapFunction.Size = New System.Drawing.Size(457, 421)
        Me.tpLeapFunction.TabIndex = 3
        Me.tpLeapFunction.Text = "LEAP Function"
        Me.tpLeapFunction.UseVisualStyleBackColor = True
        '
        'listFunctions
        '
        Me.listFunctions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.listFunctions.FormattingEnabled = True
        Me.listFunctions.ItemHeight = 16
        Me.listFunctions.Location = New System.Drawing.Point(0, 0)
        Me.listFunctions.Margin = New System.Windows.Forms.Padding(4)
        Me.listFunctions.Name = "listFunctions"
        Me.listFunctions.Size = New System.Drawing.Size(457, 421)
        Me.listFunctions.TabIndex = 20
        '
        'tpTemplate
        '
        Me.tpTemplate.Controls.Add(Me.ucTemplateFields)
        Me.tpTemplate.Location = New System.Drawing.Point(4, 24)
        Me.tpTemplate.Margin = New System.Windows.Forms.Padding(5)
        Me.tpTemplate.Name = "tpTemplate"
        Me.tpTemplate.Padding = New System.Windows.Forms.Padding(0, 0, 0, 8)
        Me.tpTemplate.Size = New System.Drawing.Size(457, 421)
        Me.tpTemplate.TabIndex = 4
        Me.tpTemplate.Text = "LEAP Template"
        Me.tpTemplate.UseVisualStyleBackColor = True
        '
        'ucTemplateFields
        '
        Me.ucTemplateFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucTemplateFields.Location = New System.Drawing.Point(0, 0)
        Me.ucTemplateFields.Margin = New System.Windows.Forms.Padding(4)
        Me.ucTemplateFields.Name = "ucTemplateFields"
        Me.ucTemplateFields.Size = New System.Drawing.Size(457, 413)
        Me.ucTemplateFields.TabIndex = 0
        '
        'cmbMappingTypes
        '
        Me.cmbMappingTypes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmbMappingTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMappingTypes.FormattingEnabled = True
        Me.cmbMappingTypes.Location = New System.Drawing.Point(100, 1)
        Me.cmbMappingTypes.Margin = New System.Windows.Forms.Padding(5)
        Me.cmbMappingTypes.Name = "cmbMappingTypes"
        Me.cmbMappingTypes.Size = New System.Drawing.Size(361, 24)
        Me.cmbMappingTypes.TabIndex = 13
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(2, 4)
        Me.Label1.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(99, 16)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Data Source"
        '
        'ucMapping
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmbMappingTypes)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "ucMapping"
        Me.Size = New System.Drawing.Size(465, 512)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.tcMapping.ResumeLayout(False)
        Me.tpLeapJsPath.ResumeLayout(False)
        Me.tpLeapAsk.ResumeLayout(False)
        Me.tpLeapFunction.ResumeLayout(False)
        Me.tpTemplate.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As Panel
    Friend WithEvents tcMapping As TabControl
    Friend WithEvents tpLeapJsPath As TabPage
    Friend WithEvents tpLeapAsk As TabPage
    Friend WithEvents listAsks As ListBox
    Friend WithEvents tpLeapFunction As TabPage
    Friend WithEvents listFunctions As ListBox
    Friend WithEvents cmbMappingTypes As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents UcJsPathList1 As ucJsPathList
    Friend WithEvents tpTemplate As TabPage
    Friend WithEvents ucTemplateFields As ucTemplateFieldList
    Friend WithEvents txtFormat As TextBox
    Friend WithEvents btnSetFormat As Button
    Friend WithEvents lblFormat As Label
End Class
