<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fViewAssigneeSubscribers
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
        Me.liSubscribers = New BrightIdeasSoftware.ObjectListView()
        Me.colFullName = New BrightIdeasSoftware.OLVColumn()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.pnlAttendee = New System.Windows.Forms.Panel()
        Me.pbHeader2 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.liAttendees = New BrightIdeasSoftware.ObjectListView()
        Me.OlvColumn1 = New BrightIdeasSoftware.OLVColumn()
        Me.cmdCancel = New LeapButton()
        CType(Me.liSubscribers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlAttendee.SuspendLayout()
        CType(Me.pbHeader2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.liAttendees, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'liSubscribers
        '
        Me.liSubscribers.AllColumns.Add(Me.colFullName)
        Me.liSubscribers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.liSubscribers.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.liSubscribers.CellEditUseWholeCell = False
        Me.liSubscribers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFullName})
        Me.liSubscribers.Cursor = System.Windows.Forms.Cursors.Default
        Me.liSubscribers.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.liSubscribers.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.liSubscribers.HideSelection = False
        Me.liSubscribers.Location = New System.Drawing.Point(11, 67)
        Me.liSubscribers.Name = "liSubscribers"
        Me.liSubscribers.RowHeight = 20
        Me.liSubscribers.ShowHeaderInAllViews = False
        Me.liSubscribers.Size = New System.Drawing.Size(458, 222)
        Me.liSubscribers.TabIndex = 71
        Me.liSubscribers.UseCompatibleStateImageBehavior = False
        Me.liSubscribers.View = System.Windows.Forms.View.List
        '
        'colFullName
        '
        Me.colFullName.AspectName = "Text"
        Me.colFullName.CellVerticalAlignment = System.Drawing.StringAlignment.Center
        Me.colFullName.CheckBoxes = True
        Me.colFullName.HeaderFont = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.colFullName.Text = "FULL NAME"
        Me.colFullName.Width = 300
        '
        'pbHeader
        '
        Me.pbHeader.Location = New System.Drawing.Point(11, 13)
        Me.pbHeader.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(32, 32)
        Me.pbHeader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbHeader.TabIndex = 68
        Me.pbHeader.TabStop = False
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(49, 13)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(201, 32)
        Me.lblHeader.TabIndex = 69
        Me.lblHeader.Text = "Subscribers"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlAttendee
        '
        Me.pnlAttendee.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlAttendee.Controls.Add(Me.pbHeader2)
        Me.pnlAttendee.Controls.Add(Me.Label1)
        Me.pnlAttendee.Controls.Add(Me.liAttendees)
        Me.pnlAttendee.Location = New System.Drawing.Point(0, 295)
        Me.pnlAttendee.Name = "pnlAttendee"
        Me.pnlAttendee.Size = New System.Drawing.Size(484, 312)
        Me.pnlAttendee.TabIndex = 75
        '
        'pbHeader2
        '
        Me.pbHeader2.Location = New System.Drawing.Point(13, 17)
        Me.pbHeader2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pbHeader2.Name = "pbHeader2"
        Me.pbHeader2.Size = New System.Drawing.Size(32, 32)
        Me.pbHeader2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbHeader2.TabIndex = 76
        Me.pbHeader2.TabStop = False
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(51, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(201, 32)
        Me.Label1.TabIndex = 77
        Me.Label1.Text = "Assignees"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'liAttendees
        '
        Me.liAttendees.AllColumns.Add(Me.OlvColumn1)
        Me.liAttendees.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.liAttendees.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.liAttendees.CellEditUseWholeCell = False
        Me.liAttendees.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.OlvColumn1})
        Me.liAttendees.Cursor = System.Windows.Forms.Cursors.Default
        Me.liAttendees.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.liAttendees.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.liAttendees.HideSelection = False
        Me.liAttendees.Location = New System.Drawing.Point(14, 65)
        Me.liAttendees.Name = "liAttendees"
        Me.liAttendees.RowHeight = 20
        Me.liAttendees.ShowHeaderInAllViews = False
        Me.liAttendees.Size = New System.Drawing.Size(455, 230)
        Me.liAttendees.TabIndex = 75
        Me.liAttendees.UseCompatibleStateImageBehavior = False
        Me.liAttendees.View = System.Windows.Forms.View.List
        '
        'OlvColumn1
        '
        Me.OlvColumn1.AspectName = "Text"
        Me.OlvColumn1.CellVerticalAlignment = System.Drawing.StringAlignment.Center
        Me.OlvColumn1.CheckBoxes = True
        Me.OlvColumn1.HeaderFont = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OlvColumn1.Text = "FULL NAME"
        Me.OlvColumn1.Width = 300
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cmdCancel.FlatAppearance.BorderColor = System.Drawing.Color.DarkGray
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.cmdCancel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(72, Byte), Integer), CType(CType(118, Byte), Integer))
        Me.cmdCancel.LeapButtonType = LeapButton.ButtonType.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(352, 604)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(117, 33)
        Me.cmdCancel.TabIndex = 70
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'fViewAssigneeSubscribers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(481, 649)
        Me.Controls.Add(Me.liSubscribers)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.pbHeader)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.pnlAttendee)
        Me.Name = "fViewAssigneeSubscribers"
        Me.Text = "View Assignees and Subscribers"
        CType(Me.liSubscribers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlAttendee.ResumeLayout(False)
        CType(Me.pbHeader2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.liAttendees, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents liSubscribers As BrightIdeasSoftware.ObjectListView
    Friend WithEvents colFullName As BrightIdeasSoftware.OLVColumn
    Friend WithEvents cmdCancel As LeapButton
    Friend WithEvents pbHeader As PictureBox
    Friend WithEvents lblHeader As Label
    Friend WithEvents pnlAttendee As Panel
    Friend WithEvents pbHeader2 As PictureBox
    Friend WithEvents Label1 As Label
    Friend WithEvents liAttendees As BrightIdeasSoftware.ObjectListView
    Friend WithEvents OlvColumn1 As BrightIdeasSoftware.OLVColumn
End Class
