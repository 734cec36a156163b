<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucInsertUnboundField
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
        pbHeader = New PictureBox()
        lblHeader = New Label()
        cmdInsert = New Button()
        txtTitle = New TextBox()
        Label1 = New Label()
        CType(pbHeader, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pbHeader
        ' 
        pbHeader.Location = New Point(7, 11)
        pbHeader.Margin = New Padding(4, 5, 4, 5)
        pbHeader.Name = "pbHeader"
        pbHeader.Size = New Size(43, 39)
        pbHeader.TabIndex = 10
        pbHeader.TabStop = False
        ' 
        ' lblHeader
        ' 
        lblHeader.AutoSize = True
        lblHeader.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblHeader.Location = New Point(57, 11)
        lblHeader.Margin = New Padding(4, 0, 4, 0)
        lblHeader.Name = "lblHeader"
        lblHeader.Size = New Size(164, 21)
        lblHeader.TabIndex = 11
        lblHeader.Text = "Insert Unbound Field..."
        lblHeader.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cmdInsert
        ' 
        cmdInsert.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmdInsert.Location = New Point(121, 111)
        cmdInsert.Margin = New Padding(4, 4, 4, 4)
        cmdInsert.Name = "cmdInsert"
        cmdInsert.Size = New Size(100, 28)
        cmdInsert.TabIndex = 12
        cmdInsert.Text = "Insert"
        cmdInsert.UseVisualStyleBackColor = True
        ' 
        ' txtTitle
        ' 
        txtTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtTitle.Location = New Point(7, 81)
        txtTitle.Margin = New Padding(4, 4, 4, 4)
        txtTitle.Name = "txtTitle"
        txtTitle.Size = New Size(214, 22)
        txtTitle.TabIndex = 13
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(11, 61)
        Label1.Margin = New Padding(4, 0, 4, 0)
        Label1.Name = "Label1"
        Label1.Size = New Size(93, 16)
        Label1.TabIndex = 14
        Label1.Text = "Title (optional)"
        ' 
        ' ucInsertUnboundField
        ' 
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(Label1)
        Controls.Add(txtTitle)
        Controls.Add(cmdInsert)
        Controls.Add(pbHeader)
        Controls.Add(lblHeader)
        Font = New Font("Microsoft Sans Serif", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Margin = New Padding(4, 4, 4, 4)
        Name = "ucInsertUnboundField"
        Size = New Size(230, 167)
        CType(pbHeader, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents pbHeader As PictureBox
    Friend WithEvents lblHeader As Label
    Friend WithEvents cmdInsert As Button
    Friend WithEvents txtTitle As TextBox
    Friend WithEvents Label1 As Label
End Class
