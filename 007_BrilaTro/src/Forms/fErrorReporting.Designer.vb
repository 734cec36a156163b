Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fErrorReporting
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.cmdSendReport = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.pbProductIcon = New System.Windows.Forms.PictureBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.lblBody = New System.Windows.Forms.Label()
        Me.lblViewReport = New System.Windows.Forms.Label()
        Me.lnklblReport = New System.Windows.Forms.LinkLabel()
        Me.lblBoldHeading = New System.Windows.Forms.Label()
        CType(Me.pbProductIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdSendReport
        '
        Me.cmdSendReport.FlatAppearance.BorderColor = System.Drawing.Color.PowderBlue
        Me.cmdSendReport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSendReport.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSendReport.ForeColor = System.Drawing.Color.MidnightBlue
        Me.cmdSendReport.Image = My.Resources.Resources.Next_32
        Me.cmdSendReport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSendReport.Location = New System.Drawing.Point(87, 192)
        Me.cmdSendReport.Name = "cmdSendReport"
        Me.cmdSendReport.Size = New System.Drawing.Size(311, 37)
        Me.cmdSendReport.TabIndex = 0
        Me.cmdSendReport.Text = "&Send report to LEAP"
        Me.cmdSendReport.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdSendReport.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.FlatAppearance.BorderColor = System.Drawing.Color.PowderBlue
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.Color.MidnightBlue
        Me.cmdCancel.Image = My.Resources.Resources.cancel
        Me.cmdCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCancel.Location = New System.Drawing.Point(87, 235)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(311, 37)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "&Close"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'pbProductIcon
        '
        Me.pbProductIcon.Location = New System.Drawing.Point(12, 21)
        Me.pbProductIcon.Name = "pbProductIcon"
        Me.pbProductIcon.Size = New System.Drawing.Size(64, 64)
        Me.pbProductIcon.TabIndex = 2
        Me.pbProductIcon.TabStop = False
        '
        'lblHeader
        '
        Me.lblHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblHeader.Location = New System.Drawing.Point(82, 21)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(316, 32)
        Me.lblHeader.TabIndex = 3
        Me.lblHeader.Text = "LEAP has encountered an error"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBody
        '
        Me.lblBody.Font = New System.Drawing.Font("Trebuchet MS", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBody.Location = New System.Drawing.Point(84, 100)
        Me.lblBody.Name = "lblBody"
        Me.lblBody.Size = New System.Drawing.Size(314, 70)
        Me.lblBody.TabIndex = 4
        Me.lblBody.Text = "We have created a report that you can send to us." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "All details will be kept confidential."
        '
        'lblViewReport
        '
        Me.lblViewReport.AutoSize = True
        Me.lblViewReport.Font = New System.Drawing.Font("Trebuchet MS", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblViewReport.Location = New System.Drawing.Point(84, 152)
        Me.lblViewReport.Name = "lblViewReport"
        Me.lblViewReport.Size = New System.Drawing.Size(209, 18)
        Me.lblViewReport.TabIndex = 5
        Me.lblViewReport.Text = "To view the contents of this report,"
        '
        'lnklblReport
        '
        Me.lnklblReport.AutoSize = True
        Me.lnklblReport.Font = New System.Drawing.Font("Trebuchet MS", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnklblReport.Location = New System.Drawing.Point(288, 153)
        Me.lnklblReport.Name = "lnklblReport"
        Me.lnklblReport.Size = New System.Drawing.Size(68, 18)
        Me.lnklblReport.TabIndex = 6
        Me.lnklblReport.TabStop = True
        Me.lnklblReport.Text = "click here."
        '
        'lblBoldHeading
        '
        Me.lblBoldHeading.AutoSize = True
        Me.lblBoldHeading.Font = New System.Drawing.Font("Arial Rounded MT Bold", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBoldHeading.Location = New System.Drawing.Point(84, 70)
        Me.lblBoldHeading.Name = "lblBoldHeading"
        Me.lblBoldHeading.Size = New System.Drawing.Size(221, 15)
        Me.lblBoldHeading.TabIndex = 7
        Me.lblBoldHeading.Text = "Please tell LEAP about this error."
        '
        'fErrorReporting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(434, 289)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblBoldHeading)
        Me.Controls.Add(Me.lnklblReport)
        Me.Controls.Add(Me.lblViewReport)
        Me.Controls.Add(Me.lblBody)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.pbProductIcon)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSendReport)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "fErrorReporting"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "LEAP Error Report"
        Me.TopMost = True
        CType(Me.pbProductIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdSendReport As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents pbProductIcon As System.Windows.Forms.PictureBox
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents lblBody As System.Windows.Forms.Label
    Friend WithEvents lblViewReport As System.Windows.Forms.Label
    Friend WithEvents lnklblReport As System.Windows.Forms.LinkLabel
    Friend WithEvents lblBoldHeading As System.Windows.Forms.Label
End Class
End Namespace
