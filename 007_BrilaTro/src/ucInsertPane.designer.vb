<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucInsertPane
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
    Me.tabInsertStuff = New System.Windows.Forms.TabControl()
    Me.tpField = New System.Windows.Forms.TabPage()
    Me.UcInsertFieldView2 = New BrilaTro.ucInsertFieldView()
    Me.tpESignatures = New System.Windows.Forms.TabPage()
    Me.UcInsertFieldView3 = New BrilaTro.ucInsertFieldView()
    Me.tpQuestion = New System.Windows.Forms.TabPage()
    Me.UcInsertAskView1 = New BrilaTro.ucInsertAskView()
    Me.tpFunction = New System.Windows.Forms.TabPage()
    Me.UcInsertFunctionView1 = New BrilaTro.ucInsertFunctionView()
    Me.tpConditional = New System.Windows.Forms.TabPage()
    Me.UcInsertConditionalField1 = New BrilaTro.ucInsertConditionalField()
    Me.tpRepeating = New System.Windows.Forms.TabPage()
    Me.UcInsertRepeatingSection1 = New BrilaTro.ucInsertRepeatingSection()
    Me.tpInsertUnboundField = New System.Windows.Forms.TabPage()
    Me.UcInsertUnboundField1 = New BrilaTro.ucInsertUnboundField()
    Me.UcInsert1 = New LanmeVo.ucInsert()
    Me.tabInsertStuff.SuspendLayout
    Me.tpField.SuspendLayout
    Me.tpESignatures.SuspendLayout
    Me.tpQuestion.SuspendLayout
    Me.tpFunction.SuspendLayout
    Me.tpConditional.SuspendLayout
    Me.tpRepeating.SuspendLayout
    Me.tpInsertUnboundField.SuspendLayout
    Me.SuspendLayout
    '
    'tabInsertStuff
    '
    Me.tabInsertStuff.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
    Me.tabInsertStuff.Controls.Add(Me.tpField)
    Me.tabInsertStuff.Controls.Add(Me.tpESignatures)
    Me.tabInsertStuff.Controls.Add(Me.tpQuestion)
    Me.tabInsertStuff.Controls.Add(Me.tpFunction)
    Me.tabInsertStuff.Controls.Add(Me.tpConditional)
    Me.tabInsertStuff.Controls.Add(Me.tpRepeating)
    Me.tabInsertStuff.Controls.Add(Me.tpInsertUnboundField)
    Me.tabInsertStuff.Location = New System.Drawing.Point(0, 1)
    Me.tabInsertStuff.Name = "tabInsertStuff"
    Me.tabInsertStuff.SelectedIndex = 0
    Me.tabInsertStuff.Size = New System.Drawing.Size(627, 710)
    Me.tabInsertStuff.TabIndex = 0
    '
    'tpField
    '
    Me.tpField.BackColor = System.Drawing.SystemColors.Control
    Me.tpField.Controls.Add(Me.UcInsertFieldView2)
    Me.tpField.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.tpField.Location = New System.Drawing.Point(4, 22)
    Me.tpField.Name = "tpField"
    Me.tpField.Padding = New System.Windows.Forms.Padding(3, 3, 3, 5)
    Me.tpField.Size = New System.Drawing.Size(619, 684)
    Me.tpField.TabIndex = 0
    Me.tpField.Text = "Fields"
    '
    'UcInsertFieldView2
    '
    Me.UcInsertFieldView2.AutoScroll = true
    Me.UcInsertFieldView2.Dock = System.Windows.Forms.DockStyle.Fill
    Me.UcInsertFieldView2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.UcInsertFieldView2.InsertPaneData = Nothing
    Me.UcInsertFieldView2.Location = New System.Drawing.Point(3, 3)
    Me.UcInsertFieldView2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.UcInsertFieldView2.Mode = BrilaTro.InsertFieldMode.Normal
    Me.UcInsertFieldView2.Name = "UcInsertFieldView2"
    Me.UcInsertFieldView2.Size = New System.Drawing.Size(613, 676)
    Me.UcInsertFieldView2.TabIndex = 0
    '
    'tpESignatures
    '
    Me.tpESignatures.BackColor = System.Drawing.SystemColors.Control
    Me.tpESignatures.Controls.Add(Me.UcInsertFieldView3)
    Me.tpESignatures.Location = New System.Drawing.Point(4, 22)
    Me.tpESignatures.Name = "tpESignatures"
    Me.tpESignatures.Padding = New System.Windows.Forms.Padding(3, 3, 3, 5)
    Me.tpESignatures.Size = New System.Drawing.Size(619, 684)
    Me.tpESignatures.TabIndex = 7
    Me.tpESignatures.Text = "eSignatures"
    '
    'UcInsertFieldView3
    '
    Me.UcInsertFieldView3.AutoScroll = true
    Me.UcInsertFieldView3.Dock = System.Windows.Forms.DockStyle.Fill
    Me.UcInsertFieldView3.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.UcInsertFieldView3.InsertPaneData = Nothing
    Me.UcInsertFieldView3.Location = New System.Drawing.Point(3, 3)
    Me.UcInsertFieldView3.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.UcInsertFieldView3.Mode = BrilaTro.InsertFieldMode.Normal
    Me.UcInsertFieldView3.Name = "UcInsertFieldView3"
    Me.UcInsertFieldView3.Size = New System.Drawing.Size(613, 676)
    Me.UcInsertFieldView3.TabIndex = 0
    '
    'tpQuestion
    '
    Me.tpQuestion.BackColor = System.Drawing.SystemColors.Control
    Me.tpQuestion.Controls.Add(Me.UcInsertAskView1)
    Me.tpQuestion.Location = New System.Drawing.Point(4, 22)
    Me.tpQuestion.Name = "tpQuestion"
    Me.tpQuestion.Padding = New System.Windows.Forms.Padding(3, 3, 3, 5)
    Me.tpQuestion.Size = New System.Drawing.Size(619, 684)
    Me.tpQuestion.TabIndex = 1
    Me.tpQuestion.Text = "Questions"
    '
    'UcInsertAskView1
    '
    Me.UcInsertAskView1.AutoScroll = true
    Me.UcInsertAskView1.BackColor = System.Drawing.SystemColors.Control
    Me.UcInsertAskView1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.UcInsertAskView1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.UcInsertAskView1.InsertPaneData = Nothing
    Me.UcInsertAskView1.Location = New System.Drawing.Point(3, 3)
    Me.UcInsertAskView1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.UcInsertAskView1.MinimumSize = New System.Drawing.Size(300, 500)
    Me.UcInsertAskView1.Name = "UcInsertAskView1"
    Me.UcInsertAskView1.Size = New System.Drawing.Size(613, 676)
    Me.UcInsertAskView1.TabIndex = 0
    '
    'tpFunction
    '
    Me.tpFunction.BackColor = System.Drawing.SystemColors.Control
    Me.tpFunction.Controls.Add(Me.UcInsertFunctionView1)
    Me.tpFunction.Location = New System.Drawing.Point(4, 22)
    Me.tpFunction.Name = "tpFunction"
    Me.tpFunction.Padding = New System.Windows.Forms.Padding(3, 3, 3, 5)
    Me.tpFunction.Size = New System.Drawing.Size(619, 684)
    Me.tpFunction.TabIndex = 2
    Me.tpFunction.Text = "Calculations"
    '
    'UcInsertFunctionView1
    '
    Me.UcInsertFunctionView1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.UcInsertFunctionView1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.UcInsertFunctionView1.InsertPaneData = Nothing
    Me.UcInsertFunctionView1.Location = New System.Drawing.Point(3, 3)
    Me.UcInsertFunctionView1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.UcInsertFunctionView1.Name = "UcInsertFunctionView1"
    Me.UcInsertFunctionView1.Size = New System.Drawing.Size(613, 676)
    Me.UcInsertFunctionView1.TabIndex = 0
    '
    'tpConditional
    '
    Me.tpConditional.BackColor = System.Drawing.SystemColors.Control
    Me.tpConditional.Controls.Add(Me.UcInsertConditionalField1)
    Me.tpConditional.Location = New System.Drawing.Point(4, 22)
    Me.tpConditional.Name = "tpConditional"
    Me.tpConditional.Padding = New System.Windows.Forms.Padding(3, 3, 3, 5)
    Me.tpConditional.Size = New System.Drawing.Size(619, 684)
    Me.tpConditional.TabIndex = 3
    Me.tpConditional.Text = "Conditional"
    '
    'UcInsertConditionalField1
    '
    Me.UcInsertConditionalField1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.UcInsertConditionalField1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.UcInsertConditionalField1.InsertPaneData = Nothing
    Me.UcInsertConditionalField1.Location = New System.Drawing.Point(3, 3)
    Me.UcInsertConditionalField1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.UcInsertConditionalField1.Name = "UcInsertConditionalField1"
    Me.UcInsertConditionalField1.Size = New System.Drawing.Size(613, 676)
    Me.UcInsertConditionalField1.TabIndex = 0
    '
    'tpRepeating
    '
    Me.tpRepeating.BackColor = System.Drawing.SystemColors.Control
    Me.tpRepeating.Controls.Add(Me.UcInsertRepeatingSection1)
    Me.tpRepeating.Location = New System.Drawing.Point(4, 22)
    Me.tpRepeating.Name = "tpRepeating"
    Me.tpRepeating.Padding = New System.Windows.Forms.Padding(3, 3, 3, 5)
    Me.tpRepeating.Size = New System.Drawing.Size(619, 684)
    Me.tpRepeating.TabIndex = 8
    Me.tpRepeating.Text = "Repeating Sections"
    '
    'UcInsertRepeatingSection1
    '
    Me.UcInsertRepeatingSection1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.UcInsertRepeatingSection1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.UcInsertRepeatingSection1.InsertPaneData = Nothing
    Me.UcInsertRepeatingSection1.MatterZendaLio = Nothing
    Me.UcInsertRepeatingSection1.Location = New System.Drawing.Point(3, 3)
    Me.UcInsertRepeatingSection1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.UcInsertRepeatingSection1.Name = "UcInsertRepeatingSection1"
    Me.UcInsertRepeatingSection1.Size = New System.Drawing.Size(613, 676)
    Me.UcInsertRepeatingSection1.TabIndex = 0
    '
    'tpInsertUnboundField
    '
    Me.tpInsertUnboundField.Controls.Add(Me.UcInsertUnboundField1)
    Me.tpInsertUnboundField.Location = New System.Drawing.Point(4, 22)
    Me.tpInsertUnboundField.Name = "tpInsertUnboundField"
    Me.tpInsertUnboundField.Padding = New System.Windows.Forms.Padding(3, 3, 3, 5)
    Me.tpInsertUnboundField.Size = New System.Drawing.Size(619, 684)
    Me.tpInsertUnboundField.TabIndex = 5
    Me.tpInsertUnboundField.Text = "Unbound Fields"
    Me.tpInsertUnboundField.UseVisualStyleBackColor = true
    '
    'UcInsertUnboundField1
    '
    Me.UcInsertUnboundField1.BackColor = System.Drawing.SystemColors.Control
    Me.UcInsertUnboundField1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.UcInsertUnboundField1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.UcInsertUnboundField1.Location = New System.Drawing.Point(3, 3)
    Me.UcInsertUnboundField1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.UcInsertUnboundField1.Name = "UcInsertUnboundField1"
    Me.UcInsertUnboundField1.Size = New System.Drawing.Size(613, 676)
    Me.UcInsertUnboundField1.TabIndex = 0
    '
    'UcInsert1
    '
    Me.UcInsert1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.UcInsert1.Location = New System.Drawing.Point(60, 29)
    Me.UcInsert1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.UcInsert1.Name = "UcInsert1"
    Me.UcInsert1.Size = New System.Drawing.Size(44, 8)
    Me.UcInsert1.TabIndex = 1
    '
    'ucInsertPane
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.tabInsertStuff)
    Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
    Me.MinimumSize = New System.Drawing.Size(305, 351)
    Me.Name = "ucInsertPane"
    Me.Size = New System.Drawing.Size(627, 714)
    Me.tabInsertStuff.ResumeLayout(false)
    Me.tpField.ResumeLayout(false)
    Me.tpESignatures.ResumeLayout(false)
    Me.tpQuestion.ResumeLayout(false)
    Me.tpFunction.ResumeLayout(false)
    Me.tpConditional.ResumeLayout(false)
    Me.tpRepeating.ResumeLayout(false)
    Me.tpInsertUnboundField.ResumeLayout(false)
    Me.ResumeLayout(false)

End Sub

  Friend WithEvents tabInsertStuff As TabControl
  Friend WithEvents tpField As TabPage
  Friend WithEvents ucInsertField As ucInsertField
  Friend WithEvents UcInsertFieldView1 As ucInsertFieldView
  Friend WithEvents tpQuestion As TabPage
  Friend WithEvents UcInsert1 As LanmeVo.ucInsert
  Friend WithEvents UcInsertAskView1 As ucInsertAskView
  Friend WithEvents tpFunction As TabPage
  Friend WithEvents UcInsertFieldView2 As ucInsertFieldView
  Friend WithEvents UcInsertFunctionView1 As ucInsertFunctionView
  Friend WithEvents tpConditional As TabPage
  Friend WithEvents UcInsertConditionalField1 As ucInsertConditionalField
  Friend WithEvents tpInsertUnboundField As TabPage
  Friend WithEvents UcInsertUnboundField1 As ucInsertUnboundField
  Friend WithEvents tpESignatures As TabPage
  Friend WithEvents UcInsertFieldView3 As ucInsertFieldView
  Friend WithEvents tpRepeating As TabPage
  Friend WithEvents UcInsertRepeatingSection1 As ucInsertRepeatingSection
End Class
