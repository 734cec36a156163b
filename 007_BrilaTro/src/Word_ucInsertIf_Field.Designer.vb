<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Word_ucInsertIf_Field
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblFieldName = New System.Windows.Forms.Label()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.lblTable = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(-3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Table:"
        Me.Label1.ForeColor = System.Drawing.Color.Black
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(-3, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(42, 17)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Field:"
        Me.Label2.ForeColor = System.Drawing.Color.Black
        '
        'lblFieldName
        '
        Me.lblFieldName.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFieldName.Location = New System.Drawing.Point(-3, 63)
        Me.lblFieldName.Name = "lblFieldName"
        Me.lblFieldName.Size = New System.Drawing.Size(279, 29)
        Me.lblFieldName.TabIndex = 5
        Me.lblFieldName.Text = "No Field Selected"
        Me.lblFieldName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblFieldName.ForeColor = System.Drawing.Color.Black
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.cmdBrowse.Location = New System.Drawing.Point(0, 96)
        Me.cmdBrowse.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(87, 30)
        Me.cmdBrowse.TabIndex = 6
        Me.cmdBrowse.Text = "Select..."
        Me.cmdBrowse.UseVisualStyleBackColor = True
        Me.cmdBrowse.ForeColor = System.Drawing.Color.Black
        '
        'lblTable
        '
        Me.lblTable.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTable.Location = New System.Drawing.Point(-3, 17)
        Me.lblTable.Name = "lblTable"
        Me.lblTable.Size = New System.Drawing.Size(279, 29)
        Me.lblTable.TabIndex = 7
        Me.lblTable.Text = "No Table Selected"
        Me.lblTable.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblTable.ForeColor = System.Drawing.Color.Black
        '
        'Word_ucInsertIf_Field
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblTable)
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.lblFieldName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "Word_ucInsertIf_Field"
        Me.Size = New System.Drawing.Size(286, 127)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents lblFieldName As Label
    Friend WithEvents cmdBrowse As Button
    Friend WithEvents lblTable As Label
End Class
