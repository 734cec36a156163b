<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucMappingValue
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
    Friend WithEvents picType As System.Windows.Forms.PictureBox

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucMappingValue))
        Me.picType = New System.Windows.Forms.PictureBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.imgMappingTypes = New System.Windows.Forms.ImageList(Me.components)
        Me.btnEdit = New System.Windows.Forms.Button()
        CType(Me.picType, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picType
        '
        Me.picType.Image = My.Resources.Resources._nothing
        Me.picType.InitialImage = My.Resources.Resources._nothing
        Me.picType.Location = New System.Drawing.Point(3, 5)
        Me.picType.Name = "picType"
        Me.picType.Size = New System.Drawing.Size(16, 16)
        Me.picType.TabIndex = 0
        Me.picType.TabStop = False
        '
        'lblName
        '
        Me.lblName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblName.AutoSize = True
        Me.lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Location = New System.Drawing.Point(23, 5)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(82, 16)
        Me.lblName.TabIndex = 1
        Me.lblName.Text = "No Data Source"
        '
        'imgMappingTypes
        '
        Me.imgMappingTypes.ImageStream = CType(resources.GetObject("imgMappingTypes.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgMappingTypes.TransparentColor = System.Drawing.Color.Transparent
        Me.imgMappingTypes.Images.SetKeyName(0, "nothing.png")
        Me.imgMappingTypes.Images.SetKeyName(1, "Fields.png")
        Me.imgMappingTypes.Images.SetKeyName(2, "Question.png")
        Me.imgMappingTypes.Images.SetKeyName(3, "Function.png")
        Me.imgMappingTypes.Images.SetKeyName(4, "template.png")
        '
        'btnEdit
        '
        Me.btnEdit.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnEdit.Image = My.Resources.Resources.Edit
        Me.btnEdit.Location = New System.Drawing.Point(174, 0)
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(25, 27)
        Me.btnEdit.TabIndex = 2
        Me.btnEdit.UseVisualStyleBackColor = True
        '
        'ucMappingValue
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.btnEdit)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.picType)
        Me.Name = "ucMappingValue"
        Me.Size = New System.Drawing.Size(199, 27)
        CType(Me.picType, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents imgMappingTypes As System.Windows.Forms.ImageList
    Friend WithEvents btnEdit As System.Windows.Forms.Button

End Class
