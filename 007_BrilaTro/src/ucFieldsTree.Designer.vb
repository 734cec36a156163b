<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucFieldsTree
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
        Me.tvFields = New System.Windows.Forms.TreeView()
        Me.menuField = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuAddProperty = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuProperty = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuRenameProperty = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuDeleteProperty = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuField.SuspendLayout()
        Me.menuProperty.SuspendLayout()
        Me.SuspendLayout()
        '
        'tvFields
        '
        Me.tvFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvFields.Location = New System.Drawing.Point(0, 0)
        Me.tvFields.Name = "tvFields"
        Me.tvFields.Size = New System.Drawing.Size(332, 548)
        Me.tvFields.TabIndex = 0
        '
        'menuField
        '
        Me.menuField.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuAddProperty})
        Me.menuField.Name = "menuField"
        Me.menuField.Size = New System.Drawing.Size(145, 26)
        '
        'menuAddProperty
        '
        Me.menuAddProperty.Name = "menuAddProperty"
        Me.menuAddProperty.Size = New System.Drawing.Size(144, 22)
        Me.menuAddProperty.Text = "Add Property"
        '
        'menuProperty
        '
        Me.menuProperty.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuRenameProperty, Me.menuDeleteProperty})
        Me.menuProperty.Name = "menuProperty"
        Me.menuProperty.Size = New System.Drawing.Size(118, 48)
        '
        'menuRenameProperty
        '
        Me.menuRenameProperty.Name = "menuRenameProperty"
        Me.menuRenameProperty.Size = New System.Drawing.Size(180, 22)
        Me.menuRenameProperty.Text = "Rename"
        '
        'menuDeleteProperty
        '
        Me.menuDeleteProperty.Name = "menuDeleteProperty"
        Me.menuDeleteProperty.Size = New System.Drawing.Size(117, 22)
        Me.menuDeleteProperty.Text = "Delete"
        '
        'ucFieldsTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tvFields)
        Me.Name = "ucFieldsTree"
        Me.Size = New System.Drawing.Size(332, 548)
        Me.menuField.ResumeLayout(False)
        Me.menuProperty.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tvFields As TreeView
    Friend WithEvents menuField As ContextMenuStrip
    Friend WithEvents menuAddProperty As ToolStripMenuItem
    Friend WithEvents menuProperty As ContextMenuStrip
    Friend WithEvents menuRenameProperty As ToolStripMenuItem
    Friend WithEvents menuDeleteProperty As ToolStripMenuItem
End Class
