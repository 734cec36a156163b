<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucInsert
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
        Me.ucInsertField = New ucInsertField
        Me.tpIfThenElse = New System.Windows.Forms.TabPage
        Me.UserControlInsertIfThenElse = New Word_ucInsertIfThenElse
        Me.tpFillin = New System.Windows.Forms.TabPage
        Me.UserControlInsertFillin = New Word_ucInsertFillin
        Me.tpAskResult = New System.Windows.Forms.TabPage
        Me.UserControlInsertAskResult = New Word_ucInsertAskResult
        Me.tpAsk = New System.Windows.Forms.TabPage
        Me.UserControlInsertAsk = New Word_ucInsertAsk
        Me.tpSignatures = New System.Windows.Forms.TabPage
        Me.UcInsertSignatureField = New ucInsertField
        Me.tpField = New System.Windows.Forms.TabPage
        Me.UserControlInsertField = New ucInsertField
        Me.tabInsertStuff = New System.Windows.Forms.TabControl
        Me.tpIfThenElse.SuspendLayout()
        Me.tpFillin.SuspendLayout()
        Me.tpAskResult.SuspendLayout()
        Me.tpAsk.SuspendLayout()
        Me.tpSignatures.SuspendLayout()
        Me.tpField.SuspendLayout()
        Me.tabInsertStuff.SuspendLayout()
        Me.SuspendLayout()
        '
        'ucInsertField
        '
        Me.ucInsertField.AccountingDataXML = Nothing
        Me.ucInsertField.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top _
                    Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucInsertField.AuthToken = Nothing
        Me.ucInsertField.AutoScroll = True
        Me.ucInsertField.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ucInsertField.IsLegalAccountingDocument = False
        Me.ucInsertField.Location = New System.Drawing.Point(10, 10)
        Me.ucInsertField.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ucInsertField.MatterGUID = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.ucInsertField.MinimumSize = New System.Drawing.Size(303, 215)
        Me.ucInsertField.Mode = BrilaTro.InsertFieldMode.Normal
        Me.ucInsertField.Name = "ucInsertField"
        Me.ucInsertField.Size = New System.Drawing.Size(406, 807)
        Me.ucInsertField.TabIndex = 0
        '
        'tpIfThenElse
        '
        Me.tpIfThenElse.AutoScroll = True
        Me.tpIfThenElse.AutoScrollMinSize = New System.Drawing.Size(0, 520)
        Me.tpIfThenElse.BackColor = System.Drawing.SystemColors.Control
        Me.tpIfThenElse.Controls.Add(Me.UserControlInsertIfThenElse)
        Me.tpIfThenElse.Location = New System.Drawing.Point(4, 22)
        Me.tpIfThenElse.Name = "tpIfThenElse"
        Me.tpIfThenElse.Padding = New System.Windows.Forms.Padding(3)
        Me.tpIfThenElse.Size = New System.Drawing.Size(297, 375)
        Me.tpIfThenElse.TabIndex = 4
        Me.tpIfThenElse.Text = "If..Then..Else"
        '
        'UserControlInsertIfThenElse
        '
        Me.UserControlInsertIfThenElse.AutoScroll = True
        Me.UserControlInsertIfThenElse.BackColor = System.Drawing.SystemColors.Control
        Me.UserControlInsertIfThenElse.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UserControlInsertIfThenElse.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserControlInsertIfThenElse.Location = New System.Drawing.Point(3, 3)
        Me.UserControlInsertIfThenElse.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.UserControlInsertIfThenElse.MatterGUID = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.UserControlInsertIfThenElse.MinimumSize = New System.Drawing.Size(286, 501)
        Me.UserControlInsertIfThenElse.Name = "UserControlInsertIfThenElse"
        Me.UserControlInsertIfThenElse.Size = New System.Drawing.Size(286, 517)
        Me.UserControlInsertIfThenElse.TabIndex = 0
        '
        'tpFillin
        '
        Me.tpFillin.BackColor = System.Drawing.SystemColors.Control
        Me.tpFillin.Controls.Add(Me.UserControlInsertFillin)
        Me.tpFillin.Location = New System.Drawing.Point(4, 22)
        Me.tpFillin.Name = "tpFillin"
        Me.tpFillin.Padding = New System.Windows.Forms.Padding(3)
        Me.tpFillin.Size = New System.Drawing.Size(297, 375)
        Me.tpFillin.TabIndex = 3
        Me.tpFillin.Text = "Fillin"
        '
        'UserControlInsertFillin
        '
        Me.UserControlInsertFillin.AutoScroll = True
        Me.UserControlInsertFillin.BackColor = System.Drawing.SystemColors.Control
        Me.UserControlInsertFillin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UserControlInsertFillin.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserControlInsertFillin.Location = New System.Drawing.Point(3, 3)
        Me.UserControlInsertFillin.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.UserControlInsertFillin.MinimumSize = New System.Drawing.Size(286, 306)
        Me.UserControlInsertFillin.Name = "UserControlInsertFillin"
        Me.UserControlInsertFillin.Size = New System.Drawing.Size(291, 369)
        Me.UserControlInsertFillin.TabIndex = 3
        '
        'tpAskResult
        '
        Me.tpAskResult.BackColor = System.Drawing.SystemColors.Control
        Me.tpAskResult.Controls.Add(Me.UserControlInsertAskResult)
        Me.tpAskResult.Location = New System.Drawing.Point(4, 22)
        Me.tpAskResult.Name = "tpAskResult"
        Me.tpAskResult.Padding = New System.Windows.Forms.Padding(3)
        Me.tpAskResult.Size = New System.Drawing.Size(297, 375)
        Me.tpAskResult.TabIndex = 2
        Me.tpAskResult.Text = "Ask Result"
        '
        'UserControlInsertAskResult
        '
        Me.UserControlInsertAskResult.AutoScroll = True
        Me.UserControlInsertAskResult.BackColor = System.Drawing.SystemColors.Control
        Me.UserControlInsertAskResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UserControlInsertAskResult.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserControlInsertAskResult.Location = New System.Drawing.Point(3, 3)
        Me.UserControlInsertAskResult.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.UserControlInsertAskResult.MinimumSize = New System.Drawing.Size(286, 306)
        Me.UserControlInsertAskResult.Name = "UserControlInsertAskResult"
        Me.UserControlInsertAskResult.Size = New System.Drawing.Size(291, 369)
        Me.UserControlInsertAskResult.TabIndex = 0
        '
        'tpAsk
        '
        Me.tpAsk.BackColor = System.Drawing.SystemColors.Control
        Me.tpAsk.Controls.Add(Me.UserControlInsertAsk)
        Me.tpAsk.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tpAsk.Location = New System.Drawing.Point(4, 22)
        Me.tpAsk.Name = "tpAsk"
        Me.tpAsk.Padding = New System.Windows.Forms.Padding(3)
        Me.tpAsk.Size = New System.Drawing.Size(297, 375)
        Me.tpAsk.TabIndex = 1
        Me.tpAsk.Text = "Ask"
        '
        'UserControlInsertAsk
        '
        Me.UserControlInsertAsk.AutoScroll = True
        Me.UserControlInsertAsk.BackColor = System.Drawing.SystemColors.Control
        Me.UserControlInsertAsk.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UserControlInsertAsk.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserControlInsertAsk.Location = New System.Drawing.Point(3, 3)
        Me.UserControlInsertAsk.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.UserControlInsertAsk.MinimumSize = New System.Drawing.Size(286, 306)
        Me.UserControlInsertAsk.Name = "UserControlInsertAsk"
        Me.UserControlInsertAsk.Size = New System.Drawing.Size(291, 369)
        Me.UserControlInsertAsk.TabIndex = 0
        '
        'tpSignatures
        '
        Me.tpSignatures.Controls.Add(Me.UcInsertSignatureField)
        Me.tpSignatures.Location = New System.Drawing.Point(4, 22)
        Me.tpSignatures.Name = "tpSignatures"
        Me.tpSignatures.Padding = New System.Windows.Forms.Padding(3)
        Me.tpSignatures.Size = New System.Drawing.Size(297, 375)
        Me.tpSignatures.TabIndex = 5
        Me.tpSignatures.Text = "eSignatures"
        Me.tpSignatures.UseVisualStyleBackColor = True
        '
        'UcInsertSignatureField
        '
        Me.UcInsertSignatureField.AccountingDataXML = Nothing
        Me.UcInsertSignatureField.AuthToken = Nothing
        Me.UcInsertSignatureField.AutoScroll = True
        Me.UcInsertSignatureField.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcInsertSignatureField.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UcInsertSignatureField.IsLegalAccountingDocument = False
        Me.UcInsertSignatureField.Location = New System.Drawing.Point(3, 3)
        Me.UcInsertSignatureField.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.UcInsertSignatureField.MatterGUID = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.UcInsertSignatureField.MinimumSize = New System.Drawing.Size(286, 306)
        Me.UcInsertSignatureField.Mode = BrilaTro.InsertFieldMode.Signature
        Me.UcInsertSignatureField.Name = "UcInsertSignatureField"
        Me.UcInsertSignatureField.Size = New System.Drawing.Size(291, 369)
        Me.UcInsertSignatureField.TabIndex = 1
        '
        'tpField
        '
        Me.tpField.BackColor = System.Drawing.SystemColors.Control
        Me.tpField.Controls.Add(Me.UserControlInsertField)
        Me.tpField.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tpField.Location = New System.Drawing.Point(4, 22)
        Me.tpField.Name = "tpField"
        Me.tpField.Padding = New System.Windows.Forms.Padding(3)
        Me.tpField.Size = New System.Drawing.Size(297, 375)
        Me.tpField.TabIndex = 0
        Me.tpField.Text = "Field"
        '
        'UserControlInsertField
        '
        Me.UserControlInsertField.AccountingDataXML = Nothing
        Me.UserControlInsertField.AuthToken = Nothing
        Me.UserControlInsertField.AutoScroll = True
        Me.UserControlInsertField.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UserControlInsertField.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserControlInsertField.IsLegalAccountingDocument = False
        Me.UserControlInsertField.Location = New System.Drawing.Point(3, 3)
        Me.UserControlInsertField.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.UserControlInsertField.MatterGUID = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.UserControlInsertField.MinimumSize = New System.Drawing.Size(286, 306)
        Me.UserControlInsertField.Mode = BrilaTro.InsertFieldMode.Normal
        Me.UserControlInsertField.Name = "UserControlInsertField"
        Me.UserControlInsertField.Size = New System.Drawing.Size(291, 369)
        Me.UserControlInsertField.TabIndex = 0
        '
        'tabInsertStuff
        '
        Me.tabInsertStuff.Controls.Add(Me.tpField)
        Me.tabInsertStuff.Controls.Add(Me.tpSignatures)
        Me.tabInsertStuff.Controls.Add(Me.tpAsk)
        Me.tabInsertStuff.Controls.Add(Me.tpAskResult)
        Me.tabInsertStuff.Controls.Add(Me.tpFillin)
        Me.tabInsertStuff.Controls.Add(Me.tpIfThenElse)
        Me.tabInsertStuff.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabInsertStuff.Location = New System.Drawing.Point(0, 0)
        Me.tabInsertStuff.Name = "tabInsertStuff"
        Me.tabInsertStuff.SelectedIndex = 0
        Me.tabInsertStuff.Size = New System.Drawing.Size(305, 401)
        Me.tabInsertStuff.TabIndex = 0
        '
        'ucInsert
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tabInsertStuff)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimumSize = New System.Drawing.Size(305, 351)
        Me.Name = "ucInsert"
        Me.Size = New System.Drawing.Size(305, 401)
        Me.tpIfThenElse.ResumeLayout(False)
        Me.tpFillin.ResumeLayout(False)
        Me.tpAskResult.ResumeLayout(False)
        Me.tpAsk.ResumeLayout(False)
        Me.tpSignatures.ResumeLayout(False)
        Me.tpField.ResumeLayout(False)
        Me.tabInsertStuff.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ucInsertField As ucInsertField
    Friend WithEvents tpIfThenElse As System.Windows.Forms.TabPage
    Friend WithEvents UserControlInsertIfThenElse As Word_ucInsertIfThenElse
    Friend WithEvents tpFillin As System.Windows.Forms.TabPage
    Friend WithEvents UserControlInsertFillin As Word_ucInsertFillin
    Friend WithEvents tpAskResult As System.Windows.Forms.TabPage
    Friend WithEvents UserControlInsertAskResult As Word_ucInsertAskResult
    Friend WithEvents tpAsk As System.Windows.Forms.TabPage
    Friend WithEvents UserControlInsertAsk As Word_ucInsertAsk
    Friend WithEvents tpSignatures As System.Windows.Forms.TabPage
    Friend WithEvents UcInsertSignatureField As ucInsertField
    Friend WithEvents tpField As System.Windows.Forms.TabPage
    Friend WithEvents UserControlInsertField As ucInsertField
    Friend WithEvents tabInsertStuff As System.Windows.Forms.TabControl

End Class
