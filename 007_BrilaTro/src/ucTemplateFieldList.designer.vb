<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucTemplateFieldList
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
        Me.tvTemplateFields = New System.Windows.Forms.TreeView()
        Me.SuspendLayout()
        '
        'tvTemplateFields
        '
        Me.tvTemplateFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvTemplateFields.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvTemplateFields.Location = New System.Drawing.Point(0, 0)
        Me.tvTemplateFields.Name = "tvTemplateFields"
        Me.tvTemplateFields.ShowLines = False
        Me.tvTemplateFields.Size = New System.Drawing.Size(307, 348)
        Me.tvTemplateFields.TabIndex = 0
        '
        'ucTemplateFieldList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tvTemplateFields)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "ucTemplateFieldList"
        Me.Size = New System.Drawing.Size(307, 348)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tvTemplateFields As System.Windows.Forms.TreeView

End Class
