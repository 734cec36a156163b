<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucTestValue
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
        Me.tcDataType = New System.Windows.Forms.TabControl()
        Me.tpTextOrNumber = New System.Windows.Forms.TabPage()
        Me.txtTextValue = New System.Windows.Forms.TextBox()
        Me.tpBoolean = New System.Windows.Forms.TabPage()
        Me.rbTrue = New System.Windows.Forms.RadioButton()
        Me.rbFalse = New System.Windows.Forms.RadioButton()
        Me.cmdEditOrSave = New System.Windows.Forms.Button()
        Me.cmdCancelEdit = New System.Windows.Forms.Button()
        Me.tcDataType.SuspendLayout()
        Me.tpTextOrNumber.SuspendLayout()
        Me.tpBoolean.SuspendLayout()
        Me.SuspendLayout()
        '
        'tcDataType
        '
        Me.tcDataType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcDataType.Appearance = System.Windows.Forms.TabAppearance.FlatButtons
        Me.tcDataType.Controls.Add(Me.tpTextOrNumber)
        Me.tcDataType.Controls.Add(Me.tpBoolean)
        Me.tcDataType.Location = New System.Drawing.Point(0, 0)
        Me.tcDataType.Name = "tcDataType"
        Me.tcDataType.SelectedIndex = 0
        Me.tcDataType.Size = New System.Drawing.Size(160, 57)
        Me.tcDataType.TabIndex = 9
        '
        'tpTextOrNumber
        '
        Me.tpTextOrNumber.BackColor = System.Drawing.SystemColors.Control
        Me.tpTextOrNumber.Controls.Add(Me.txtTextValue)
        Me.tpTextOrNumber.Location = New System.Drawing.Point(4, 25)
        Me.tpTextOrNumber.Name = "tpTextOrNumber"
        Me.tpTextOrNumber.Padding = New System.Windows.Forms.Padding(3)
        Me.tpTextOrNumber.Size = New System.Drawing.Size(152, 28)
        Me.tpTextOrNumber.TabIndex = 0
        Me.tpTextOrNumber.Text = "Text/Number"
        '
        'txtTextValue
        '
        Me.txtTextValue.BackColor = System.Drawing.SystemColors.Control
        Me.txtTextValue.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTextValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTextValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTextValue.Location = New System.Drawing.Point(3, 3)
        Me.txtTextValue.Name = "txtTextValue"
        Me.txtTextValue.ReadOnly = True
        Me.txtTextValue.Size = New System.Drawing.Size(146, 17)
        Me.txtTextValue.TabIndex = 6
        '
        'tpBoolean
        '
        Me.tpBoolean.BackColor = System.Drawing.SystemColors.Control
        Me.tpBoolean.Controls.Add(Me.rbTrue)
        Me.tpBoolean.Controls.Add(Me.rbFalse)
        Me.tpBoolean.Location = New System.Drawing.Point(4, 25)
        Me.tpBoolean.Name = "tpBoolean"
        Me.tpBoolean.Padding = New System.Windows.Forms.Padding(3)
        Me.tpBoolean.Size = New System.Drawing.Size(152, 28)
        Me.tpBoolean.TabIndex = 1
        Me.tpBoolean.Text = "Boolean"
        '
        'rbTrue
        '
        Me.rbTrue.AutoSize = True
        Me.rbTrue.BackColor = System.Drawing.SystemColors.Control
        Me.rbTrue.Enabled = False
        Me.rbTrue.Location = New System.Drawing.Point(59, 6)
        Me.rbTrue.Name = "rbTrue"
        Me.rbTrue.Size = New System.Drawing.Size(43, 17)
        Me.rbTrue.TabIndex = 10
        Me.rbTrue.Text = "true"
        Me.rbTrue.UseVisualStyleBackColor = False
        '
        'rbFalse
        '
        Me.rbFalse.AutoSize = True
        Me.rbFalse.BackColor = System.Drawing.SystemColors.Control
        Me.rbFalse.Checked = True
        Me.rbFalse.Enabled = False
        Me.rbFalse.Location = New System.Drawing.Point(6, 6)
        Me.rbFalse.Name = "rbFalse"
        Me.rbFalse.Size = New System.Drawing.Size(47, 17)
        Me.rbFalse.TabIndex = 9
        Me.rbFalse.TabStop = True
        Me.rbFalse.Text = "false"
        Me.rbFalse.UseVisualStyleBackColor = False
        '
        'cmdEditOrSave
        '
        Me.cmdEditOrSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditOrSave.Image = My.Resources.Resources.pencil
        Me.cmdEditOrSave.Location = New System.Drawing.Point(186, 0)
        Me.cmdEditOrSave.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdEditOrSave.Name = "cmdEditOrSave"
        Me.cmdEditOrSave.Size = New System.Drawing.Size(28, 28)
        Me.cmdEditOrSave.TabIndex = 47
        Me.cmdEditOrSave.UseVisualStyleBackColor = True
        '
        'cmdCancelEdit
        '
        Me.cmdCancelEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancelEdit.Image = My.Resources.Resources.none
        Me.cmdCancelEdit.Location = New System.Drawing.Point(186, 1)
        Me.cmdCancelEdit.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdCancelEdit.Name = "cmdCancelEdit"
        Me.cmdCancelEdit.Size = New System.Drawing.Size(28, 28)
        Me.cmdCancelEdit.TabIndex = 48
        Me.cmdCancelEdit.UseVisualStyleBackColor = True
        Me.cmdCancelEdit.Visible = False
        '
        'ucTestValue
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.cmdEditOrSave)
        Me.Controls.Add(Me.tcDataType)
        Me.Controls.Add(Me.cmdCancelEdit)
        Me.Name = "ucTestValue"
        Me.Size = New System.Drawing.Size(216, 28)
        Me.tcDataType.ResumeLayout(False)
        Me.tpTextOrNumber.ResumeLayout(False)
        Me.tpTextOrNumber.PerformLayout()
        Me.tpBoolean.ResumeLayout(False)
        Me.tpBoolean.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tcDataType As System.Windows.Forms.TabControl
    Friend WithEvents tpTextOrNumber As System.Windows.Forms.TabPage
    Friend WithEvents txtTextValue As System.Windows.Forms.TextBox
    Friend WithEvents tpBoolean As System.Windows.Forms.TabPage
    Friend WithEvents rbTrue As System.Windows.Forms.RadioButton
    Friend WithEvents rbFalse As System.Windows.Forms.RadioButton
    Friend WithEvents cmdEditOrSave As System.Windows.Forms.Button
    Friend WithEvents cmdCancelEdit As System.Windows.Forms.Button
End Class
