<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucFunctionParameter
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides Dispose to clean up the component list.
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
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnEdit = New System.Windows.Forms.Button()
        Me.lblDataType = New System.Windows.Forms.Label()
        Me.lblParameterName = New System.Windows.Forms.Label()
        Me.pnlParameter = New System.Windows.Forms.Panel()
        Me.lblTestValue = New System.Windows.Forms.Label()
        Me.txtTestValue = New System.Windows.Forms.TextBox()
        Me.parameterTooltip = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlParameter.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnDelete
        '
        Me.btnDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelete.Image = Global.BrilaTro.My.Resources.Resources.Delete
        Me.btnDelete.Location = New System.Drawing.Point(356, 10)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(25, 25)
        Me.btnDelete.TabIndex = 3
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnEdit
        '
        Me.btnEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnEdit.Image = Global.BrilaTro.My.Resources.Resources.Edit
        Me.btnEdit.Location = New System.Drawing.Point(329, 10)
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(25, 25)
        Me.btnEdit.TabIndex = 2
        Me.btnEdit.UseVisualStyleBackColor = True
        '
        'lblDataType
        '
        Me.lblDataType.AutoSize = True
        Me.lblDataType.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataType.ForeColor = System.Drawing.Color.RoyalBlue
        Me.lblDataType.Location = New System.Drawing.Point(3, 8)
        Me.lblDataType.Name = "lblDataType"
        Me.lblDataType.Size = New System.Drawing.Size(56, 16)
        Me.lblDataType.TabIndex = 5
        Me.lblDataType.Text = "Number"
        '
        'lblParameterName
        '
        Me.lblParameterName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblParameterName.AutoEllipsis = True
        Me.lblParameterName.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblParameterName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblParameterName.Location = New System.Drawing.Point(55, 8)
        Me.lblParameterName.Name = "lblParameterName"
        Me.lblParameterName.Size = New System.Drawing.Size(268, 16)
        Me.lblParameterName.TabIndex = 4
        Me.lblParameterName.Text = "ParameterName"
        '
        'pnlParameter
        '
        Me.pnlParameter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlParameter.Controls.Add(Me.lblParameterName)
        Me.pnlParameter.Controls.Add(Me.lblDataType)
        Me.pnlParameter.Location = New System.Drawing.Point(0, 6)
        Me.pnlParameter.Name = "pnlParameter"
        Me.pnlParameter.Size = New System.Drawing.Size(326, 30)
        Me.pnlParameter.TabIndex = 11
        '
        'lblTestValue
        '
        Me.lblTestValue.AutoSize = True
        Me.lblTestValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTestValue.Location = New System.Drawing.Point(3, 46)
        Me.lblTestValue.Margin = New System.Windows.Forms.Padding(1, 0, 3, 0)
        Me.lblTestValue.Name = "lblTestValue"
        Me.lblTestValue.Size = New System.Drawing.Size(73, 16)
        Me.lblTestValue.TabIndex = 6
        Me.lblTestValue.Text = "Test Value"
        Me.lblTestValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtTestValue
        '
        Me.txtTestValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTestValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTestValue.Location = New System.Drawing.Point(82, 43)
        Me.txtTestValue.Name = "txtTestValue"
        Me.txtTestValue.Size = New System.Drawing.Size(299, 22)
        Me.txtTestValue.TabIndex = 12
        '
        'ucFunctionParameter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.txtTestValue)
        Me.Controls.Add(Me.pnlParameter)
        Me.Controls.Add(Me.btnEdit)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.lblTestValue)
        Me.Name = "ucFunctionParameter"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.Size = New System.Drawing.Size(385, 71)
        Me.pnlParameter.ResumeLayout(False)
        Me.pnlParameter.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnEdit As System.Windows.Forms.Button
    Friend WithEvents lblDataType As System.Windows.Forms.Label
    Friend WithEvents lblParameterName As System.Windows.Forms.Label
    Friend WithEvents pnlParameter As Panel
    Friend WithEvents lblTestValue As Label
    Friend WithEvents txtTestValue As TextBox
    Friend WithEvents parameterTooltip As ToolTip
End Class
