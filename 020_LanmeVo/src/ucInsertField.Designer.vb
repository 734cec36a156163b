<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucInsertField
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
        Dim ListViewGroup1 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("Tables", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup2 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("Fields", System.Windows.Forms.HorizontalAlignment.Left)
        Me.lvFields = New System.Windows.Forms.ListView()
        Me.chFields = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cmdInsert = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lvFields
        '
        Me.lvFields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvFields.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chFields})
        Me.lvFields.GridLines = True
        ListViewGroup1.Header = "Tables"
        ListViewGroup1.Name = "lvgTables"
        ListViewGroup2.Header = "Fields"
        ListViewGroup2.Name = "lvgFields"
        Me.lvFields.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup1, ListViewGroup2})
        Me.lvFields.Location = New System.Drawing.Point(0, 0)
        Me.lvFields.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lvFields.Name = "lvFields"
        Me.lvFields.Size = New System.Drawing.Size(166, 165)
        Me.lvFields.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvFields.TabIndex = 0
        Me.lvFields.UseCompatibleStateImageBehavior = False
        Me.lvFields.View = System.Windows.Forms.View.Details
        '
        'chFields
        '
        Me.chFields.Text = "Available"
        Me.chFields.Width = 365
        '
        'cmdInsert
        '
        Me.cmdInsert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdInsert.Location = New System.Drawing.Point(50, 167)
        Me.cmdInsert.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdInsert.Name = "cmdInsert"
        Me.cmdInsert.Size = New System.Drawing.Size(117, 33)
        Me.cmdInsert.TabIndex = 1
        Me.cmdInsert.Text = "Insert"
        Me.cmdInsert.UseVisualStyleBackColor = True
        '
        'ucInsertField
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmdInsert)
        Me.Controls.Add(Me.lvFields)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "ucInsertField"
        Me.Size = New System.Drawing.Size(167, 204)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lvFields As System.Windows.Forms.ListView
    Friend WithEvents cmdInsert As System.Windows.Forms.Button
    Friend WithEvents chFields As ColumnHeader
End Class
