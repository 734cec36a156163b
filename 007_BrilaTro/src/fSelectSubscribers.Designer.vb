<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fSelectSubscribers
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
        Me.components = New System.ComponentModel.Container()
        Me.cmdCancel = New BrilaTro.LeapButton()
        Me.cmdOK = New BrilaTro.LeapButton()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.liChkStaff = New BrightIdeasSoftware.ObjectListView()
        Me.colFullName = CType(New BrightIdeasSoftware.OLVColumn(), BrightIdeasSoftware.OLVColumn)
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.liChkStaff, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cmdCancel.FlatAppearance.BorderColor = System.Drawing.Color.DarkGray
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.cmdCancel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(72, Byte), Integer), CType(CType(118, Byte), Integer))
        Me.cmdCancel.LeapButtonType = BrilaTro.LeapButton.ButtonType.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(358, 349)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(117, 33)
        Me.cmdCancel.TabIndex = 52
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(54, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.cmdOK.FlatAppearance.BorderColor = System.Drawing.Color.DarkGray
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.cmdOK.ForeColor = System.Drawing.Color.White
        Me.cmdOK.LeapButtonType = LeapButton.ButtonType.Ok
        Me.cmdOK.Location = New System.Drawing.Point(234, 349)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(117, 33)
        Me.cmdOK.TabIndex = 49
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'pbHeader
        '
        Me.pbHeader.Location = New System.Drawing.Point(12, 13)
        Me.pbHeader.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(32, 32)
        Me.pbHeader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbHeader.TabIndex = 50
        Me.pbHeader.TabStop = False
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(50, 13)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(201, 32)
        Me.lblHeader.TabIndex = 51
        Me.lblHeader.Text = "Select Subscribers"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 20)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'liChkStaff
        '
        Me.liChkStaff.AllColumns.Add(Me.colFullName)
        Me.liChkStaff.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.liChkStaff.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.liChkStaff.CellEditUseWholeCell = False
        Me.liChkStaff.CheckBoxes = True
        Me.liChkStaff.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFullName})
        Me.liChkStaff.Cursor = System.Windows.Forms.Cursors.Default
        Me.liChkStaff.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.liChkStaff.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.liChkStaff.HideSelection = False
        Me.liChkStaff.Location = New System.Drawing.Point(12, 67)
        Me.liChkStaff.Name = "liChkStaff"
        Me.liChkStaff.RowHeight = 20
        Me.liChkStaff.ShowHeaderInAllViews = False
        Me.liChkStaff.Size = New System.Drawing.Size(458, 265)
        Me.liChkStaff.TabIndex = 53
        Me.liChkStaff.UseCompatibleStateImageBehavior = False
        Me.liChkStaff.View = System.Windows.Forms.View.List
        '
        'colFullName
        '
        Me.colFullName.AspectName = "Text"
        Me.colFullName.CellVerticalAlignment = CType(System.Drawing.StringAlignment.Center, System.Nullable(Of System.Drawing.StringAlignment))
        Me.colFullName.CheckBoxes = True
        Me.colFullName.HeaderFont = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.colFullName.Text = "FULL NAME"
        Me.colFullName.Width = 300
        '
        'fSelectSubscribers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(482, 399)
        Me.Controls.Add(Me.liChkStaff)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.pbHeader)
        Me.Controls.Add(Me.lblHeader)
        Me.Name = "fSelectSubscribers"
        Me.Text = "Subscribers"
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.liChkStaff, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdCancel As LeapButton
    Friend WithEvents cmdOK As LeapButton
    Friend WithEvents pbHeader As PictureBox
    Friend WithEvents lblHeader As Label
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents liChkStaff As BrightIdeasSoftware.ObjectListView
    Friend WithEvents colFullName As BrightIdeasSoftware.OLVColumn
End Class
