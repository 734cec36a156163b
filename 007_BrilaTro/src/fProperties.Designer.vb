<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fProperties
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pgProperties = New System.Windows.Forms.PropertyGrid()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.cmsShowProperties = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowPropertiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsShowProperties.SuspendLayout()
        Me.SuspendLayout()
        '
        'pgProperties
        '
        Me.pgProperties.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pgProperties.ContextMenuStrip = Me.cmsShowProperties
        Me.pgProperties.Location = New System.Drawing.Point(12, 50)
        Me.pgProperties.Name = "pgProperties"
        Me.pgProperties.Size = New System.Drawing.Size(459, 354)
        Me.pgProperties.TabIndex = 0
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(354, 410)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(117, 33)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(50, 12)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(241, 32)
        Me.lblHeader.TabIndex = 5
        Me.lblHeader.Text = "Properties"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pbHeader
        '
        Me.pbHeader.Location = New System.Drawing.Point(12, 12)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(32, 32)
        Me.pbHeader.TabIndex = 4
        Me.pbHeader.TabStop = False
        '
        'cmsShowProperties
        '
        Me.cmsShowProperties.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowPropertiesToolStripMenuItem})
        Me.cmsShowProperties.Name = "cmsShowProperties"
        Me.cmsShowProperties.Size = New System.Drawing.Size(160, 26)
        '
        'ShowPropertiesToolStripMenuItem
        '
        Me.ShowPropertiesToolStripMenuItem.Name = "ShowPropertiesToolStripMenuItem"
        Me.ShowPropertiesToolStripMenuItem.Size = New System.Drawing.Size(159, 22)
        Me.ShowPropertiesToolStripMenuItem.Text = "Show Properties"
        '
        'fProperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(483, 455)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.pbHeader)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.pgProperties)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fProperties"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Properties"
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsShowProperties.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pgProperties As System.Windows.Forms.PropertyGrid
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents pbHeader As System.Windows.Forms.PictureBox
    Friend WithEvents cmsShowProperties As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ShowPropertiesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
