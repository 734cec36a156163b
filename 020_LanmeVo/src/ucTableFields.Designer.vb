<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucTableFields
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
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lbAvailable = New System.Windows.Forms.ListBox()
        Me.lbSelected = New System.Windows.Forms.ListBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.pgField = New System.Windows.Forms.PropertyGrid()
        Me.cmdMoveDown = New System.Windows.Forms.Button()
        Me.cmdMoveUp = New System.Windows.Forms.Button()
        Me.cmdRemoveOne = New System.Windows.Forms.Button()
        Me.cmdSelectAll = New System.Windows.Forms.Button()
        Me.cmdRemoveAll = New System.Windows.Forms.Button()
        Me.cmdSelectOne = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.chkItemised = New System.Windows.Forms.CheckBox()
        Me.cmdResetFormatting = New System.Windows.Forms.Button()
        Me.chkHighlightTotalRow = New System.Windows.Forms.CheckBox()
        Me.chkAutoFit = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Label2.Location = New System.Drawing.Point(3, 7)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(162, 17)
        Me.Label2.TabIndex = 20
        Me.Label2.Text = "Available Fields"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Label3.Location = New System.Drawing.Point(218, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(162, 17)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Selected Fields"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'lbAvailable
        '
        Me.lbAvailable.AllowDrop = True
        Me.lbAvailable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbAvailable.FormattingEnabled = True
        Me.lbAvailable.ItemHeight = 17
        Me.lbAvailable.Location = New System.Drawing.Point(3, 28)
        Me.lbAvailable.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lbAvailable.Name = "lbAvailable"
        Me.TableLayoutPanel1.SetRowSpan(Me.lbAvailable, 6)
        Me.lbAvailable.Size = New System.Drawing.Size(162, 299)
        Me.lbAvailable.Sorted = True
        Me.lbAvailable.TabIndex = 22
        '
        'lbSelected
        '
        Me.lbSelected.AllowDrop = True
        Me.lbSelected.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbSelected.FormattingEnabled = True
        Me.lbSelected.ItemHeight = 17
        Me.lbSelected.Location = New System.Drawing.Point(218, 28)
        Me.lbSelected.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lbSelected.Name = "lbSelected"
        Me.TableLayoutPanel1.SetRowSpan(Me.lbSelected, 6)
        Me.lbSelected.Size = New System.Drawing.Size(162, 299)
        Me.lbSelected.TabIndex = 23
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Label4.Location = New System.Drawing.Point(427, 7)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(163, 17)
        Me.Label4.TabIndex = 24
        Me.Label4.Text = "Field Properties"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'pgField
        '
        Me.pgField.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgField.Location = New System.Drawing.Point(427, 28)
        Me.pgField.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pgField.Name = "pgField"
        Me.TableLayoutPanel1.SetRowSpan(Me.pgField, 6)
        Me.pgField.Size = New System.Drawing.Size(163, 299)
        Me.pgField.TabIndex = 25
        '
        'cmdMoveDown
        '
        Me.cmdMoveDown.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdMoveDown.Image = My.Resources.Resources.Image_ArrowDown
        Me.cmdMoveDown.Location = New System.Drawing.Point(387, 181)
        Me.cmdMoveDown.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdMoveDown.Name = "cmdMoveDown"
        Me.cmdMoveDown.Size = New System.Drawing.Size(33, 30)
        Me.cmdMoveDown.TabIndex = 27
        Me.cmdMoveDown.UseVisualStyleBackColor = True
        '
        'cmdMoveUp
        '
        Me.cmdMoveUp.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdMoveUp.Image = My.Resources.Resources.Image_ArrowUp
        Me.cmdMoveUp.Location = New System.Drawing.Point(387, 142)
        Me.cmdMoveUp.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdMoveUp.Name = "cmdMoveUp"
        Me.cmdMoveUp.Size = New System.Drawing.Size(33, 30)
        Me.cmdMoveUp.TabIndex = 26
        Me.cmdMoveUp.UseVisualStyleBackColor = True
        '
        'cmdRemoveOne
        '
        Me.cmdRemoveOne.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdRemoveOne.Location = New System.Drawing.Point(171, 220)
        Me.cmdRemoveOne.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdRemoveOne.Name = "cmdRemoveOne"
        Me.cmdRemoveOne.Size = New System.Drawing.Size(40, 30)
        Me.cmdRemoveOne.TabIndex = 29
        Me.cmdRemoveOne.Text = "<"
        Me.cmdRemoveOne.UseVisualStyleBackColor = True
        '
        'cmdSelectAll
        '
        Me.cmdSelectAll.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdSelectAll.Location = New System.Drawing.Point(171, 142)
        Me.cmdSelectAll.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdSelectAll.Name = "cmdSelectAll"
        Me.cmdSelectAll.Size = New System.Drawing.Size(40, 30)
        Me.cmdSelectAll.TabIndex = 31
        Me.cmdSelectAll.Text = ">>"
        Me.cmdSelectAll.UseVisualStyleBackColor = True
        '
        'cmdRemoveAll
        '
        Me.cmdRemoveAll.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdRemoveAll.Location = New System.Drawing.Point(171, 181)
        Me.cmdRemoveAll.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdRemoveAll.Name = "cmdRemoveAll"
        Me.cmdRemoveAll.Size = New System.Drawing.Size(40, 30)
        Me.cmdRemoveAll.TabIndex = 28
        Me.cmdRemoveAll.Text = "<<"
        Me.cmdRemoveAll.UseVisualStyleBackColor = True
        '
        'cmdSelectOne
        '
        Me.cmdSelectOne.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdSelectOne.Location = New System.Drawing.Point(171, 103)
        Me.cmdSelectOne.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdSelectOne.Name = "cmdSelectOne"
        Me.cmdSelectOne.Size = New System.Drawing.Size(40, 30)
        Me.cmdSelectOne.TabIndex = 30
        Me.cmdSelectOne.Text = ">"
        Me.cmdSelectOne.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 5
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 47.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 41.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.pgField, 4, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label4, 4, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lbSelected, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdRemoveOne, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdRemoveAll, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdSelectAll, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdSelectOne, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lbAvailable, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdMoveDown, 3, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdMoveUp, 3, 3)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 13)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 7
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 39.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 39.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 39.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 39.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(593, 331)
        Me.TableLayoutPanel1.TabIndex = 32
        '
        'chkItemised
        '
        Me.chkItemised.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkItemised.AutoSize = True
        Me.chkItemised.Location = New System.Drawing.Point(6, 351)
        Me.chkItemised.Name = "chkItemised"
        Me.chkItemised.Size = New System.Drawing.Size(185, 21)
        Me.chkItemised.TabIndex = 33
        Me.chkItemised.Text = "Show Itemised transactions"
        Me.chkItemised.UseVisualStyleBackColor = True
        '
        'cmdResetFormatting
        '
        Me.cmdResetFormatting.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdResetFormatting.Location = New System.Drawing.Point(427, 345)
        Me.cmdResetFormatting.Name = "cmdResetFormatting"
        Me.cmdResetFormatting.Size = New System.Drawing.Size(163, 30)
        Me.cmdResetFormatting.TabIndex = 34
        Me.cmdResetFormatting.Text = "Reset Formatting"
        Me.cmdResetFormatting.UseVisualStyleBackColor = True
        '
        'chkHighlightTotalRow
        '
        Me.chkHighlightTotalRow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkHighlightTotalRow.AutoSize = True
        Me.chkHighlightTotalRow.Location = New System.Drawing.Point(221, 351)
        Me.chkHighlightTotalRow.Name = "chkHighlightTotalRow"
        Me.chkHighlightTotalRow.Size = New System.Drawing.Size(160, 21)
        Me.chkHighlightTotalRow.TabIndex = 35
        Me.chkHighlightTotalRow.Text = "Include Bold Total Row"
        Me.chkHighlightTotalRow.UseVisualStyleBackColor = True
        '
        'chkAutoFit
        '
        Me.chkAutoFit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkAutoFit.AutoSize = True
        Me.chkAutoFit.Location = New System.Drawing.Point(427, 351)
        Me.chkAutoFit.Name = "chkAutoFit"
        Me.chkAutoFit.Size = New System.Drawing.Size(162, 21)
        Me.chkAutoFit.TabIndex = 36
        Me.chkAutoFit.Text = "Auto Fit Table Contents"
        Me.chkAutoFit.UseVisualStyleBackColor = True
        '
        'ucTableFields
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkAutoFit)
        Me.Controls.Add(Me.chkHighlightTotalRow)
        Me.Controls.Add(Me.cmdResetFormatting)
        Me.Controls.Add(Me.chkItemised)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "ucTableFields"
        Me.Size = New System.Drawing.Size(597, 379)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As Windows.Forms.Label
    Friend WithEvents Label3 As Windows.Forms.Label
    Friend WithEvents lbAvailable As Windows.Forms.ListBox
    Friend WithEvents lbSelected As Windows.Forms.ListBox
    Friend WithEvents Label4 As Windows.Forms.Label
    Friend WithEvents pgField As Windows.Forms.PropertyGrid
    Friend WithEvents cmdMoveDown As Windows.Forms.Button
    Friend WithEvents cmdMoveUp As Windows.Forms.Button
    Friend WithEvents cmdRemoveOne As Windows.Forms.Button
    Friend WithEvents cmdSelectAll As Windows.Forms.Button
    Friend WithEvents cmdRemoveAll As Windows.Forms.Button
    Friend WithEvents cmdSelectOne As Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As Windows.Forms.TableLayoutPanel
    Friend WithEvents chkItemised As Windows.Forms.CheckBox
    Friend WithEvents cmdResetFormatting As Windows.Forms.Button
    Friend WithEvents chkHighlightTotalRow As Windows.Forms.CheckBox
    Friend WithEvents chkAutoFit As Windows.Forms.CheckBox
End Class
