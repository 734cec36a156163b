<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class fAttachments
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdLock = New System.Windows.Forms.CheckBox()
        Me.cmdMoveDown = New System.Windows.Forms.Button()
        Me.cmdMoveUp = New System.Windows.Forms.Button()
        Me.txtCombinedPDF = New System.Windows.Forms.TextBox()
        Me.chkCombined = New System.Windows.Forms.CheckBox()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.lvAttachments = New System.Windows.Forms.ListView()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(50, 13)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(194, 32)
        Me.lblHeader.TabIndex = 6
        Me.lblHeader.Text = "Attachments ..."
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(273, 515)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(117, 33)
        Me.cmdOK.TabIndex = 9
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdLock
        '
        Me.cmdLock.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdLock.Appearance = System.Windows.Forms.Appearance.Button
        Me.cmdLock.BackgroundImage = My.Resources.Resources.Image_Lock
        Me.cmdLock.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdLock.Location = New System.Drawing.Point(478, 477)
        Me.cmdLock.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdLock.Name = "cmdLock"
        Me.cmdLock.Size = New System.Drawing.Size(35, 30)
        Me.cmdLock.TabIndex = 25
        Me.cmdLock.UseVisualStyleBackColor = True
        '
        'cmdMoveDown
        '
        Me.cmdMoveDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMoveDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdMoveDown.Enabled = False
        Me.cmdMoveDown.Image = My.Resources.Resources.Arrow_Down
        Me.cmdMoveDown.Location = New System.Drawing.Point(414, 477)
        Me.cmdMoveDown.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdMoveDown.Name = "cmdMoveDown"
        Me.cmdMoveDown.Size = New System.Drawing.Size(35, 30)
        Me.cmdMoveDown.TabIndex = 24
        Me.cmdMoveDown.UseVisualStyleBackColor = True
        '
        'cmdMoveUp
        '
        Me.cmdMoveUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMoveUp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdMoveUp.Enabled = False
        Me.cmdMoveUp.Image = My.Resources.Resources.Arrow_Up
        Me.cmdMoveUp.Location = New System.Drawing.Point(373, 477)
        Me.cmdMoveUp.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdMoveUp.Name = "cmdMoveUp"
        Me.cmdMoveUp.Size = New System.Drawing.Size(35, 30)
        Me.cmdMoveUp.TabIndex = 23
        Me.cmdMoveUp.UseVisualStyleBackColor = True
        '
        'txtCombinedPDF
        '
        Me.txtCombinedPDF.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCombinedPDF.Enabled = False
        Me.txtCombinedPDF.ForeColor = System.Drawing.Color.Gray
        Me.txtCombinedPDF.Location = New System.Drawing.Point(131, 481)
        Me.txtCombinedPDF.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtCombinedPDF.Name = "txtCombinedPDF"
        Me.txtCombinedPDF.Size = New System.Drawing.Size(236, 25)
        Me.txtCombinedPDF.TabIndex = 22
        Me.txtCombinedPDF.Text = "Combined PDF Name"
        '
        'chkCombined
        '
        Me.chkCombined.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkCombined.AutoSize = True
        Me.chkCombined.Location = New System.Drawing.Point(12, 483)
        Me.chkCombined.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCombined.Name = "chkCombined"
        Me.chkCombined.Size = New System.Drawing.Size(113, 21)
        Me.chkCombined.TabIndex = 21
        Me.chkCombined.Text = "Combined PDF"
        Me.chkCombined.UseVisualStyleBackColor = True
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.ForeColor = System.Drawing.Color.Gray
        Me.txtSearch.Location = New System.Drawing.Point(266, 20)
        Me.txtSearch.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(247, 25)
        Me.txtSearch.TabIndex = 20
        Me.txtSearch.Text = "Search Attachments"
        '
        'lvAttachments
        '
        Me.lvAttachments.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvAttachments.CheckBoxes = True
        Me.lvAttachments.FullRowSelect = True
        Me.lvAttachments.GridLines = True
        Me.lvAttachments.HideSelection = False
        Me.lvAttachments.Location = New System.Drawing.Point(12, 49)
        Me.lvAttachments.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lvAttachments.Name = "lvAttachments"
        Me.lvAttachments.OwnerDraw = True
        Me.lvAttachments.Size = New System.Drawing.Size(501, 420)
        Me.lvAttachments.TabIndex = 19
        Me.lvAttachments.UseCompatibleStateImageBehavior = False
        Me.lvAttachments.View = System.Windows.Forms.View.Details
        '
        'pbHeader
        '
        Me.pbHeader.Location = New System.Drawing.Point(12, 13)
        Me.pbHeader.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(32, 32)
        Me.pbHeader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbHeader.TabIndex = 5
        Me.pbHeader.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(396, 515)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(117, 33)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'fAttachments
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(525, 561)
        Me.Controls.Add(Me.cmdLock)
        Me.Controls.Add(Me.cmdMoveDown)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdMoveUp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.txtCombinedPDF)
        Me.Controls.Add(Me.chkCombined)
        Me.Controls.Add(Me.pbHeader)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.lvAttachments)
        Me.Controls.Add(Me.txtSearch)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimumSize = New System.Drawing.Size(541, 599)
        Me.Name = "fAttachments"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "fAttachments"
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblHeader As Label
    Friend WithEvents cmdOK As Button
    Friend WithEvents pbHeader As PictureBox
    Friend WithEvents cmdCancel As Button
    Friend WithEvents txtSearch As TextBox
    Friend WithEvents lvAttachments As ListView
    Friend WithEvents txtCombinedPDF As TextBox
    Friend WithEvents chkCombined As CheckBox
    Friend WithEvents cmdMoveDown As Button
    Friend WithEvents cmdMoveUp As Button
    Friend WithEvents cmdLock As CheckBox
End Class
