Partial Class ucInsertAskView
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucInsertAskView))
        Dim LeapValue1 As ElriZa.Content.Models.LeapValue = New ElriZa.Content.Models.LeapValue()
        Dim LeapValue2 As ElriZa.Content.Models.LeapValue = New ElriZa.Content.Models.LeapValue()
        Dim LeapValue3 As ElriZa.Content.Models.LeapValue = New ElriZa.Content.Models.LeapValue()
        Dim LeapValue4 As ElriZa.Content.Models.LeapValue = New ElriZa.Content.Models.LeapValue()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tpChoices = New System.Windows.Forms.TabPage()
        Me.pnlAnswerType = New System.Windows.Forms.Panel()
        Me.rbSingle = New System.Windows.Forms.RadioButton()
        Me.rbList = New System.Windows.Forms.RadioButton()
        Me.cboUIControlType = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tabAnswerType = New System.Windows.Forms.TabControl()
        Me.tpText = New System.Windows.Forms.TabPage()
        Me.pnlDefaultText = New System.Windows.Forms.Panel()
        Me.rbStaticDefaultText = New System.Windows.Forms.RadioButton()
        Me.rbDeafultTextFromField = New System.Windows.Forms.RadioButton()
        Me.tabDefaultText = New System.Windows.Forms.TabControl()
        Me.tpStaticText = New System.Windows.Forms.TabPage()
        Me.pnlStaticDefaultAnswer = New System.Windows.Forms.Panel()
        Me.txtAnswer = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.tpTextFromField = New System.Windows.Forms.TabPage()
        Me.mapDefaultTextMapping = New ucMappingValue()
        Me.lblFromFieldMapping = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tpList = New System.Windows.Forms.TabPage()
        Me.pnlSourceListType = New System.Windows.Forms.Panel()
        Me.rbStaticList = New System.Windows.Forms.RadioButton()
        Me.rbListFromField = New System.Windows.Forms.RadioButton()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.tabSourceList = New System.Windows.Forms.TabControl()
        Me.tpStaticList = New System.Windows.Forms.TabPage()
        Me.dgvChoices = New System.Windows.Forms.DataGridView()
        Me.colText = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIsDefault = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.tpListFromField = New System.Windows.Forms.TabPage()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.mapOptionsMapping = New ucMappingValue()
        Me.tpCheckbox = New System.Windows.Forms.TabPage()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.rbStaticDefaultState = New System.Windows.Forms.RadioButton()
        Me.rbFromFieldDefaultState = New System.Windows.Forms.RadioButton()
        Me.tabDefaultCheckboxState = New System.Windows.Forms.TabControl()
        Me.tpStaticDefaultState = New System.Windows.Forms.TabPage()
        Me.rbChecked = New System.Windows.Forms.RadioButton()
        Me.rbUnchecked = New System.Windows.Forms.RadioButton()
        Me.tpFromFieldDefaultState = New System.Windows.Forms.TabPage()
        Me.mapDefaultStateMapping = New ucMappingValue()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tpCondition = New System.Windows.Forms.TabPage()
        Me.chkConditionValueNotEmpty = New System.Windows.Forms.CheckBox()
        Me.rbHidden = New System.Windows.Forms.RadioButton()
        Me.rbDisabled = New System.Windows.Forms.RadioButton()
        Me.lblConditionUnmetDisplay = New System.Windows.Forms.Label()
        Me.txtConditionTestValue = New System.Windows.Forms.TextBox()
        Me.lblConditionTestValue = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.mapCondition = New ucMappingValue()
        Me.tpPromptParameters = New System.Windows.Forms.TabPage()
        Me.dgParameters = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Mapping = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmdAddParameter = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPrompt = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.sbNew = New SplitButton()
        Me.menuNew = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsNewQuestion = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsNewGroup = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmdEditHeader = New System.Windows.Forms.Button()
        Me.cmdCancelEditHeader = New System.Windows.Forms.Button()
        Me.txtHeader = New System.Windows.Forms.TextBox()
        Me.pbHeader = New System.Windows.Forms.PictureBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.tvAsks = New System.Windows.Forms.TreeView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.menu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuInsert = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuInsertAsCheckbox = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuInsertAsIsEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuInsertAsIsNotEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuParam = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuChoices = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsDeleteOption = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsMoveChoiceUp = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsMoveChoiceDown = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabControl1.SuspendLayout()
        Me.tpChoices.SuspendLayout()
        Me.pnlAnswerType.SuspendLayout()
        Me.tabAnswerType.SuspendLayout()
        Me.tpText.SuspendLayout()
        Me.pnlDefaultText.SuspendLayout()
        Me.tabDefaultText.SuspendLayout()
        Me.tpStaticText.SuspendLayout()
        Me.pnlStaticDefaultAnswer.SuspendLayout()
        Me.tpTextFromField.SuspendLayout()
        Me.tpList.SuspendLayout()
        Me.pnlSourceListType.SuspendLayout()
        Me.tabSourceList.SuspendLayout()
        Me.tpStaticList.SuspendLayout()
        CType(Me.dgvChoices, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpListFromField.SuspendLayout()
        Me.tpCheckbox.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.tabDefaultCheckboxState.SuspendLayout()
        Me.tpStaticDefaultState.SuspendLayout()
        Me.tpFromFieldDefaultState.SuspendLayout()
        Me.tpCondition.SuspendLayout()
        Me.tpPromptParameters.SuspendLayout()
        CType(Me.dgParameters, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.menuNew.SuspendLayout()
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.menu.SuspendLayout()
        Me.menuParam.SuspendLayout()
        Me.menuChoices.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "Question.png")
        Me.ImageList1.Images.SetKeyName(1, "QuestionGroup")
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.tpChoices)
        Me.TabControl1.Controls.Add(Me.tpCondition)
        Me.TabControl1.Controls.Add(Me.tpPromptParameters)
        Me.TabControl1.Location = New System.Drawing.Point(0, 110)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Padding = New System.Drawing.Point(0, 0)
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(341, 479)
        Me.TabControl1.TabIndex = 37
        '
        'tpChoices
        '
        Me.tpChoices.AutoScroll = True
        Me.tpChoices.BackColor = System.Drawing.SystemColors.Control
        Me.tpChoices.Controls.Add(Me.pnlAnswerType)
        Me.tpChoices.Controls.Add(Me.cboUIControlType)
        Me.tpChoices.Controls.Add(Me.Label8)
        Me.tpChoices.Controls.Add(Me.tabAnswerType)
        Me.tpChoices.Controls.Add(Me.Label5)
        Me.tpChoices.Location = New System.Drawing.Point(4, 26)
        Me.tpChoices.Margin = New System.Windows.Forms.Padding(0)
        Me.tpChoices.Name = "tpChoices"
        Me.tpChoices.Padding = New System.Windows.Forms.Padding(3)
        Me.tpChoices.Size = New System.Drawing.Size(333, 449)
        Me.tpChoices.TabIndex = 1
        Me.tpChoices.Text = "Answer"
        '
        'pnlAnswerType
        '
        Me.pnlAnswerType.Controls.Add(Me.rbSingle)
        Me.pnlAnswerType.Controls.Add(Me.rbList)
        Me.pnlAnswerType.Location = New System.Drawing.Point(97, 11)
        Me.pnlAnswerType.Name = "pnlAnswerType"
        Me.pnlAnswerType.Size = New System.Drawing.Size(140, 28)
        Me.pnlAnswerType.TabIndex = 53
        '
        'rbSingle
        '
        Me.rbSingle.AutoSize = True
        Me.rbSingle.Checked = True
        Me.rbSingle.Location = New System.Drawing.Point(3, 3)
        Me.rbSingle.Name = "rbSingle"
        Me.rbSingle.Size = New System.Drawing.Size(61, 21)
        Me.rbSingle.TabIndex = 51
        Me.rbSingle.TabStop = True
        Me.rbSingle.Text = "Single"
        Me.rbSingle.UseVisualStyleBackColor = True
        '
        'rbList
        '
        Me.rbList.AutoSize = True
        Me.rbList.Location = New System.Drawing.Point(70, 3)
        Me.rbList.Name = "rbList"
        Me.rbList.Size = New System.Drawing.Size(45, 21)
        Me.rbList.TabIndex = 52
        Me.rbList.Text = "List"
        Me.rbList.UseVisualStyleBackColor = True
        '
        'cboUIControlType
        '
        Me.cboUIControlType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboUIControlType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboUIControlType.FormattingEnabled = True
        Me.cboUIControlType.Items.AddRange(New Object() {"Single Value", "List"})
        Me.cboUIControlType.Location = New System.Drawing.Point(97, 45)
        Me.cboUIControlType.Name = "cboUIControlType"
        Me.cboUIControlType.Size = New System.Drawing.Size(219, 25)
        Me.cboUIControlType.TabIndex = 50
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 48)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(67, 17)
        Me.Label8.TabIndex = 49
        Me.Label8.Text = "UI Control"
        '
        'tabAnswerType
        '
        Me.tabAnswerType.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabAnswerType.Controls.Add(Me.tpText)
        Me.tabAnswerType.Controls.Add(Me.tpList)
        Me.tabAnswerType.Controls.Add(Me.tpCheckbox)
        Me.tabAnswerType.Location = New System.Drawing.Point(0, 73)
        Me.tabAnswerType.Margin = New System.Windows.Forms.Padding(0)
        Me.tabAnswerType.Name = "tabAnswerType"
        Me.tabAnswerType.SelectedIndex = 0
        Me.tabAnswerType.Size = New System.Drawing.Size(333, 369)
        Me.tabAnswerType.TabIndex = 47
        '
        'tpText
        '
        Me.tpText.BackColor = System.Drawing.SystemColors.Control
        Me.tpText.Controls.Add(Me.pnlDefaultText)
        Me.tpText.Controls.Add(Me.tabDefaultText)
        Me.tpText.Controls.Add(Me.Label3)
        Me.tpText.Location = New System.Drawing.Point(4, 26)
        Me.tpText.Name = "tpText"
        Me.tpText.Padding = New System.Windows.Forms.Padding(3)
        Me.tpText.Size = New System.Drawing.Size(325, 339)
        Me.tpText.TabIndex = 1
        Me.tpText.Text = "Text"
        '
        'pnlDefaultText
        '
        Me.pnlDefaultText.Controls.Add(Me.rbStaticDefaultText)
        Me.pnlDefaultText.Controls.Add(Me.rbDeafultTextFromField)
        Me.pnlDefaultText.Location = New System.Drawing.Point(93, 3)
        Me.pnlDefaultText.Name = "pnlDefaultText"
        Me.pnlDefaultText.Size = New System.Drawing.Size(171, 28)
        Me.pnlDefaultText.TabIndex = 54
        '
        'rbStaticDefaultText
        '
        Me.rbStaticDefaultText.AutoSize = True
        Me.rbStaticDefaultText.Checked = True
        Me.rbStaticDefaultText.Location = New System.Drawing.Point(0, 0)
        Me.rbStaticDefaultText.Name = "rbStaticDefaultText"
        Me.rbStaticDefaultText.Size = New System.Drawing.Size(57, 21)
        Me.rbStaticDefaultText.TabIndex = 53
        Me.rbStaticDefaultText.TabStop = True
        Me.rbStaticDefaultText.Text = "Static"
        Me.rbStaticDefaultText.UseVisualStyleBackColor = True
        '
        'rbDeafultTextFromField
        '
        Me.rbDeafultTextFromField.AutoSize = True
        Me.rbDeafultTextFromField.Location = New System.Drawing.Point(70, 0)
        Me.rbDeafultTextFromField.Name = "rbDeafultTextFromField"
        Me.rbDeafultTextFromField.Size = New System.Drawing.Size(87, 21)
        Me.rbDeafultTextFromField.TabIndex = 54
        Me.rbDeafultTextFromField.Text = "From Field"
        Me.rbDeafultTextFromField.UseVisualStyleBackColor = True
        '
        'tabDefaultText
        '
        Me.tabDefaultText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabDefaultText.Controls.Add(Me.tpStaticText)
        Me.tabDefaultText.Controls.Add(Me.tpTextFromField)
        Me.tabDefaultText.Location = New System.Drawing.Point(2, 30)
        Me.tabDefaultText.Name = "tabDefaultText"
        Me.tabDefaultText.SelectedIndex = 0
        Me.tabDefaultText.Size = New System.Drawing.Size(324, 325)
        Me.tabDefaultText.TabIndex = 29
        '
        'tpStaticText
        '
        Me.tpStaticText.Controls.Add(Me.pnlStaticDefaultAnswer)
        Me.tpStaticText.Location = New System.Drawing.Point(4, 26)
        Me.tpStaticText.Name = "tpStaticText"
        Me.tpStaticText.Padding = New System.Windows.Forms.Padding(3)
        Me.tpStaticText.Size = New System.Drawing.Size(316, 295)
        Me.tpStaticText.TabIndex = 1
        Me.tpStaticText.Text = "Static Text"
        Me.tpStaticText.UseVisualStyleBackColor = True
        '
        'pnlStaticDefaultAnswer
        '
        Me.pnlStaticDefaultAnswer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlStaticDefaultAnswer.BackColor = System.Drawing.SystemColors.Control
        Me.pnlStaticDefaultAnswer.Controls.Add(Me.txtAnswer)
        Me.pnlStaticDefaultAnswer.Controls.Add(Me.Label11)
        Me.pnlStaticDefaultAnswer.Location = New System.Drawing.Point(3, 3)
        Me.pnlStaticDefaultAnswer.Name = "pnlStaticDefaultAnswer"
        Me.pnlStaticDefaultAnswer.Size = New System.Drawing.Size(310, 294)
        Me.pnlStaticDefaultAnswer.TabIndex = 46
        '
        'txtAnswer
        '
        Me.txtAnswer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAnswer.Location = New System.Drawing.Point(0, 27)
        Me.txtAnswer.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtAnswer.Multiline = True
        Me.txtAnswer.Name = "txtAnswer"
        Me.txtAnswer.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtAnswer.Size = New System.Drawing.Size(307, 262)
        Me.txtAnswer.TabIndex = 23
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(-3, 6)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(95, 17)
        Me.Label11.TabIndex = 24
        Me.Label11.Text = "Default Answer"
        '
        'tpTextFromField
        '
        Me.tpTextFromField.BackColor = System.Drawing.SystemColors.Control
        Me.tpTextFromField.Controls.Add(Me.mapDefaultTextMapping)
        Me.tpTextFromField.Controls.Add(Me.lblFromFieldMapping)
        Me.tpTextFromField.Location = New System.Drawing.Point(4, 22)
        Me.tpTextFromField.Name = "tpTextFromField"
        Me.tpTextFromField.Padding = New System.Windows.Forms.Padding(3)
        Me.tpTextFromField.Size = New System.Drawing.Size(316, 299)
        Me.tpTextFromField.TabIndex = 0
        Me.tpTextFromField.Text = "From Field"
        '
        'mapDefaultTextMapping
        '
        Me.mapDefaultTextMapping.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mapDefaultTextMapping.BackColor = System.Drawing.Color.White
        Me.mapDefaultTextMapping.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mapDefaultTextMapping.Location = New System.Drawing.Point(3, 36)
        Me.mapDefaultTextMapping.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.mapDefaultTextMapping.MaximumSize = New System.Drawing.Size(299, 26)
        Me.mapDefaultTextMapping.Name = "mapDefaultTextMapping"
        Me.mapDefaultTextMapping.Size = New System.Drawing.Size(299, 26)
        Me.mapDefaultTextMapping.TabIndex = 25
        LeapValue1.DataType = Nothing
        LeapValue1.DisplayName = Nothing
        LeapValue1.FieldId = Nothing
        LeapValue1.FileOrder = Nothing
        LeapValue1.Format = Nothing
        LeapValue1.Mapping = Nothing
        LeapValue1.MappingType = ElriZa.Content.Contracts.Models.MappingType.Field
        LeapValue1.Name = Nothing
        LeapValue1.Op = ElriZa.Content.Contracts.Models.LeapValueOps.NoOp
        LeapValue1.TableId = Nothing
        LeapValue1.Value = Nothing
        Me.mapDefaultTextMapping.Value = LeapValue1
        '
        'lblFromFieldMapping
        '
        Me.lblFromFieldMapping.AutoSize = True
        Me.lblFromFieldMapping.Location = New System.Drawing.Point(0, 14)
        Me.lblFromFieldMapping.Name = "lblFromFieldMapping"
        Me.lblFromFieldMapping.Size = New System.Drawing.Size(66, 17)
        Me.lblFromFieldMapping.TabIndex = 24
        Me.lblFromFieldMapping.Text = "Mapping*"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 5)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 17)
        Me.Label3.TabIndex = 28
        Me.Label3.Text = "Default Text:"
        '
        'tpList
        '
        Me.tpList.BackColor = System.Drawing.SystemColors.Control
        Me.tpList.Controls.Add(Me.pnlSourceListType)
        Me.tpList.Controls.Add(Me.Label12)
        Me.tpList.Controls.Add(Me.tabSourceList)
        Me.tpList.Location = New System.Drawing.Point(4, 22)
        Me.tpList.Name = "tpList"
        Me.tpList.Padding = New System.Windows.Forms.Padding(3)
        Me.tpList.Size = New System.Drawing.Size(325, 343)
        Me.tpList.TabIndex = 0
        Me.tpList.Text = "List"
        '
        'pnlSourceListType
        '
        Me.pnlSourceListType.Controls.Add(Me.rbStaticList)
        Me.pnlSourceListType.Controls.Add(Me.rbListFromField)
        Me.pnlSourceListType.Location = New System.Drawing.Point(93, 6)
        Me.pnlSourceListType.Name = "pnlSourceListType"
        Me.pnlSourceListType.Size = New System.Drawing.Size(171, 27)
        Me.pnlSourceListType.TabIndex = 58
        '
        'rbStaticList
        '
        Me.rbStaticList.AutoSize = True
        Me.rbStaticList.Checked = True
        Me.rbStaticList.Location = New System.Drawing.Point(0, -1)
        Me.rbStaticList.Name = "rbStaticList"
        Me.rbStaticList.Size = New System.Drawing.Size(57, 21)
        Me.rbStaticList.TabIndex = 56
        Me.rbStaticList.TabStop = True
        Me.rbStaticList.Text = "Static"
        Me.rbStaticList.UseVisualStyleBackColor = True
        '
        'rbListFromField
        '
        Me.rbListFromField.AutoSize = True
        Me.rbListFromField.Location = New System.Drawing.Point(70, 0)
        Me.rbListFromField.Name = "rbListFromField"
        Me.rbListFromField.Size = New System.Drawing.Size(87, 21)
        Me.rbListFromField.TabIndex = 57
        Me.rbListFromField.Text = "From Field"
        Me.rbListFromField.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(6, 3)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(74, 17)
        Me.Label12.TabIndex = 55
        Me.Label12.Text = "List Source:"
        '
        'tabSourceList
        '
        Me.tabSourceList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabSourceList.Controls.Add(Me.tpStaticList)
        Me.tabSourceList.Controls.Add(Me.tpListFromField)
        Me.tabSourceList.Location = New System.Drawing.Point(0, 30)
        Me.tabSourceList.Name = "tabSourceList"
        Me.tabSourceList.SelectedIndex = 0
        Me.tabSourceList.Size = New System.Drawing.Size(325, 401)
        Me.tabSourceList.TabIndex = 40
        '
        'tpStaticList
        '
        Me.tpStaticList.BackColor = System.Drawing.SystemColors.Control
        Me.tpStaticList.Controls.Add(Me.dgvChoices)
        Me.tpStaticList.Controls.Add(Me.Label7)
        Me.tpStaticList.Location = New System.Drawing.Point(4, 26)
        Me.tpStaticList.Name = "tpStaticList"
        Me.tpStaticList.Padding = New System.Windows.Forms.Padding(3)
        Me.tpStaticList.Size = New System.Drawing.Size(317, 371)
        Me.tpStaticList.TabIndex = 1
        Me.tpStaticList.Text = "Static List"
        '
        'dgvChoices
        '
        Me.dgvChoices.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvChoices.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvChoices.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colText, Me.colValue, Me.colIsDefault})
        Me.dgvChoices.Location = New System.Drawing.Point(3, 23)
        Me.dgvChoices.Name = "dgvChoices"
        Me.dgvChoices.RowHeadersVisible = False
        Me.dgvChoices.RowHeadersWidth = 20
        Me.dgvChoices.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvChoices.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvChoices.Size = New System.Drawing.Size(308, 269)
        Me.dgvChoices.TabIndex = 38
        '
        'colText
        '
        Me.colText.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colText.DataPropertyName = "Text"
        Me.colText.FillWeight = 50.0!
        Me.colText.HeaderText = "Choice Text"
        Me.colText.MinimumWidth = 6
        Me.colText.Name = "colText"
        '
        'colValue
        '
        Me.colValue.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colValue.DataPropertyName = "Value"
        Me.colValue.FillWeight = 30.0!
        Me.colValue.HeaderText = "Value"
        Me.colValue.MinimumWidth = 6
        Me.colValue.Name = "colValue"
        '
        'colIsDefault
        '
        Me.colIsDefault.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.colIsDefault.DataPropertyName = "IsDefault"
        Me.colIsDefault.FalseValue = "false"
        Me.colIsDefault.FillWeight = 10.0!
        Me.colIsDefault.HeaderText = "Default Answer"
        Me.colIsDefault.MinimumWidth = 6
        Me.colIsDefault.Name = "colIsDefault"
        Me.colIsDefault.TrueValue = "true"
        Me.colIsDefault.Width = 101
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(2, 3)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(196, 17)
        Me.Label7.TabIndex = 39
        Me.Label7.Text = "Please input at least two choices"
        '
        'tpListFromField
        '
        Me.tpListFromField.BackColor = System.Drawing.SystemColors.Control
        Me.tpListFromField.Controls.Add(Me.Label9)
        Me.tpListFromField.Controls.Add(Me.mapOptionsMapping)
        Me.tpListFromField.Location = New System.Drawing.Point(4, 22)
        Me.tpListFromField.Name = "tpListFromField"
        Me.tpListFromField.Padding = New System.Windows.Forms.Padding(3)
        Me.tpListFromField.Size = New System.Drawing.Size(317, 375)
        Me.tpListFromField.TabIndex = 0
        Me.tpListFromField.Text = "From Field"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(2, 3)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(61, 17)
        Me.Label9.TabIndex = 21
        Me.Label9.Text = "Mapping"
        '
        'mapOptionsMapping
        '
        Me.mapOptionsMapping.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mapOptionsMapping.BackColor = System.Drawing.Color.White
        Me.mapOptionsMapping.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mapOptionsMapping.Location = New System.Drawing.Point(89, 0)
        Me.mapOptionsMapping.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.mapOptionsMapping.MaximumSize = New System.Drawing.Size(348, 35)
        Me.mapOptionsMapping.Name = "mapOptionsMapping"
        Me.mapOptionsMapping.Size = New System.Drawing.Size(219, 27)
        Me.mapOptionsMapping.TabIndex = 22
        LeapValue2.DataType = Nothing
        LeapValue2.DisplayName = Nothing
        LeapValue2.FieldId = Nothing
        LeapValue2.FileOrder = Nothing
        LeapValue2.Format = Nothing
        LeapValue2.Mapping = Nothing
        LeapValue2.MappingType = ElriZa.Content.Contracts.Models.MappingType.Field
        LeapValue2.Name = Nothing
        LeapValue2.Op = ElriZa.Content.Contracts.Models.LeapValueOps.NoOp
        LeapValue2.TableId = Nothing
        LeapValue2.Value = Nothing
        Me.mapOptionsMapping.Value = LeapValue2
        '
        'tpCheckbox
        '
        Me.tpCheckbox.BackColor = System.Drawing.SystemColors.Control
        Me.tpCheckbox.Controls.Add(Me.Label10)
        Me.tpCheckbox.Controls.Add(Me.Panel1)
        Me.tpCheckbox.Controls.Add(Me.tabDefaultCheckboxState)
        Me.tpCheckbox.Location = New System.Drawing.Point(4, 26)
        Me.tpCheckbox.Name = "tpCheckbox"
        Me.tpCheckbox.Size = New System.Drawing.Size(325, 339)
        Me.tpCheckbox.TabIndex = 2
        Me.tpCheckbox.Text = "Checkbox"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 6)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(85, 17)
        Me.Label10.TabIndex = 29
        Me.Label10.Text = "Default State:"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.rbStaticDefaultState)
        Me.Panel1.Controls.Add(Me.rbFromFieldDefaultState)
        Me.Panel1.Location = New System.Drawing.Point(93, 6)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(180, 27)
        Me.Panel1.TabIndex = 59
        '
        'rbStaticDefaultState
        '
        Me.rbStaticDefaultState.AutoSize = True
        Me.rbStaticDefaultState.Checked = True
        Me.rbStaticDefaultState.Location = New System.Drawing.Point(3, 0)
        Me.rbStaticDefaultState.Name = "rbStaticDefaultState"
        Me.rbStaticDefaultState.Size = New System.Drawing.Size(57, 21)
        Me.rbStaticDefaultState.TabIndex = 56
        Me.rbStaticDefaultState.TabStop = True
        Me.rbStaticDefaultState.Text = "Static"
        Me.rbStaticDefaultState.UseVisualStyleBackColor = True
        '
        'rbFromFieldDefaultState
        '
        Me.rbFromFieldDefaultState.AutoSize = True
        Me.rbFromFieldDefaultState.Location = New System.Drawing.Point(70, -2)
        Me.rbFromFieldDefaultState.Name = "rbFromFieldDefaultState"
        Me.rbFromFieldDefaultState.Size = New System.Drawing.Size(87, 21)
        Me.rbFromFieldDefaultState.TabIndex = 57
        Me.rbFromFieldDefaultState.Text = "From Field"
        Me.rbFromFieldDefaultState.UseVisualStyleBackColor = True
        '
        'tabDefaultCheckboxState
        '
        Me.tabDefaultCheckboxState.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabDefaultCheckboxState.Controls.Add(Me.tpStaticDefaultState)
        Me.tabDefaultCheckboxState.Controls.Add(Me.tpFromFieldDefaultState)
        Me.tabDefaultCheckboxState.Location = New System.Drawing.Point(3, 33)
        Me.tabDefaultCheckboxState.Name = "tabDefaultCheckboxState"
        Me.tabDefaultCheckboxState.SelectedIndex = 0
        Me.tabDefaultCheckboxState.Size = New System.Drawing.Size(322, 307)
        Me.tabDefaultCheckboxState.TabIndex = 30
        '
        'tpStaticDefaultState
        '
        Me.tpStaticDefaultState.BackColor = System.Drawing.SystemColors.Control
        Me.tpStaticDefaultState.Controls.Add(Me.rbChecked)
        Me.tpStaticDefaultState.Controls.Add(Me.rbUnchecked)
        Me.tpStaticDefaultState.Location = New System.Drawing.Point(4, 26)
        Me.tpStaticDefaultState.Name = "tpStaticDefaultState"
        Me.tpStaticDefaultState.Padding = New System.Windows.Forms.Padding(3)
        Me.tpStaticDefaultState.Size = New System.Drawing.Size(314, 277)
        Me.tpStaticDefaultState.TabIndex = 0
        Me.tpStaticDefaultState.Text = "Static"
        '
        'rbChecked
        '
        Me.rbChecked.AutoSize = True
        Me.rbChecked.Location = New System.Drawing.Point(2, 27)
        Me.rbChecked.Name = "rbChecked"
        Me.rbChecked.Size = New System.Drawing.Size(75, 21)
        Me.rbChecked.TabIndex = 1
        Me.rbChecked.Text = "Checked"
        Me.rbChecked.UseVisualStyleBackColor = True
        '
        'rbUnchecked
        '
        Me.rbUnchecked.AutoSize = True
        Me.rbUnchecked.Checked = True
        Me.rbUnchecked.Location = New System.Drawing.Point(2, 0)
        Me.rbUnchecked.Name = "rbUnchecked"
        Me.rbUnchecked.Size = New System.Drawing.Size(89, 21)
        Me.rbUnchecked.TabIndex = 0
        Me.rbUnchecked.TabStop = True
        Me.rbUnchecked.Text = "Unchecked"
        Me.rbUnchecked.UseVisualStyleBackColor = True
        '
        'tpFromFieldDefaultState
        '
        Me.tpFromFieldDefaultState.BackColor = System.Drawing.SystemColors.Control
        Me.tpFromFieldDefaultState.Controls.Add(Me.mapDefaultStateMapping)
        Me.tpFromFieldDefaultState.Controls.Add(Me.Label13)
        Me.tpFromFieldDefaultState.Location = New System.Drawing.Point(4, 22)
        Me.tpFromFieldDefaultState.Name = "tpFromFieldDefaultState"
        Me.tpFromFieldDefaultState.Padding = New System.Windows.Forms.Padding(3)
        Me.tpFromFieldDefaultState.Size = New System.Drawing.Size(314, 285)
        Me.tpFromFieldDefaultState.TabIndex = 1
        Me.tpFromFieldDefaultState.Text = "From Field"
        '
        'mapDefaultStateMapping
        '
        Me.mapDefaultStateMapping.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mapDefaultStateMapping.BackColor = System.Drawing.Color.White
        Me.mapDefaultStateMapping.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mapDefaultStateMapping.Location = New System.Drawing.Point(89, 0)
        Me.mapDefaultStateMapping.Margin = New System.Windows.Forms.Padding(3, 7, 3, 7)
        Me.mapDefaultStateMapping.MaximumSize = New System.Drawing.Size(348, 33)
        Me.mapDefaultStateMapping.Name = "mapDefaultStateMapping"
        Me.mapDefaultStateMapping.Size = New System.Drawing.Size(219, 27)
        Me.mapDefaultStateMapping.TabIndex = 27
        LeapValue3.DataType = Nothing
        LeapValue3.DisplayName = Nothing
        LeapValue3.FieldId = Nothing
        LeapValue3.FileOrder = Nothing
        LeapValue3.Format = Nothing
        LeapValue3.Mapping = Nothing
        LeapValue3.MappingType = ElriZa.Content.Contracts.Models.MappingType.Field
        LeapValue3.Name = Nothing
        LeapValue3.Op = ElriZa.Content.Contracts.Models.LeapValueOps.NoOp
        LeapValue3.TableId = Nothing
        LeapValue3.Value = Nothing
        Me.mapDefaultStateMapping.Value = LeapValue3
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(-1, 8)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(66, 17)
        Me.Label13.TabIndex = 26
        Me.Label13.Text = "Mapping*"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 17)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(81, 17)
        Me.Label5.TabIndex = 32
        Me.Label5.Text = "Answer Type"
        '
        'tpCondition
        '
        Me.tpCondition.AutoScroll = True
        Me.tpCondition.BackColor = System.Drawing.SystemColors.Control
        Me.tpCondition.Controls.Add(Me.chkConditionValueNotEmpty)
        Me.tpCondition.Controls.Add(Me.rbHidden)
        Me.tpCondition.Controls.Add(Me.rbDisabled)
        Me.tpCondition.Controls.Add(Me.lblConditionUnmetDisplay)
        Me.tpCondition.Controls.Add(Me.txtConditionTestValue)
        Me.tpCondition.Controls.Add(Me.lblConditionTestValue)
        Me.tpCondition.Controls.Add(Me.Label6)
        Me.tpCondition.Controls.Add(Me.mapCondition)
        Me.tpCondition.Location = New System.Drawing.Point(4, 26)
        Me.tpCondition.Name = "tpCondition"
        Me.tpCondition.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCondition.Size = New System.Drawing.Size(333, 449)
        Me.tpCondition.TabIndex = 2
        Me.tpCondition.Text = "Condition"
        '
        'chkConditionValueNotEmpty
        '
        Me.chkConditionValueNotEmpty.AutoSize = True
        Me.chkConditionValueNotEmpty.Location = New System.Drawing.Point(80, 74)
        Me.chkConditionValueNotEmpty.Name = "chkConditionValueNotEmpty"
        Me.chkConditionValueNotEmpty.Size = New System.Drawing.Size(149, 21)
        Me.chkConditionValueNotEmpty.TabIndex = 23
        Me.chkConditionValueNotEmpty.Text = "Any non-empty value"
        Me.chkConditionValueNotEmpty.UseVisualStyleBackColor = True
        '
        'rbHidden
        '
        Me.rbHidden.AutoSize = True
        Me.rbHidden.Location = New System.Drawing.Point(172, 132)
        Me.rbHidden.Name = "rbHidden"
        Me.rbHidden.Size = New System.Drawing.Size(68, 21)
        Me.rbHidden.TabIndex = 22
        Me.rbHidden.Text = "Hidden"
        Me.rbHidden.UseVisualStyleBackColor = True
        '
        'rbDisabled
        '
        Me.rbDisabled.AutoSize = True
        Me.rbDisabled.Checked = True
        Me.rbDisabled.Location = New System.Drawing.Point(80, 132)
        Me.rbDisabled.Name = "rbDisabled"
        Me.rbDisabled.Size = New System.Drawing.Size(77, 21)
        Me.rbDisabled.TabIndex = 21
        Me.rbDisabled.TabStop = True
        Me.rbDisabled.Text = "Disabled"
        Me.rbDisabled.UseVisualStyleBackColor = True
        '
        'lblConditionUnmetDisplay
        '
        Me.lblConditionUnmetDisplay.AutoSize = True
        Me.lblConditionUnmetDisplay.Location = New System.Drawing.Point(13, 112)
        Me.lblConditionUnmetDisplay.Name = "lblConditionUnmetDisplay"
        Me.lblConditionUnmetDisplay.Size = New System.Drawing.Size(235, 17)
        Me.lblConditionUnmetDisplay.TabIndex = 18
        Me.lblConditionUnmetDisplay.Text = "Display Mode while Condition is unmet"
        '
        'txtConditionTestValue
        '
        Me.txtConditionTestValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtConditionTestValue.Location = New System.Drawing.Point(80, 43)
        Me.txtConditionTestValue.MaximumSize = New System.Drawing.Size(300, 25)
        Me.txtConditionTestValue.Name = "txtConditionTestValue"
        Me.txtConditionTestValue.Size = New System.Drawing.Size(247, 25)
        Me.txtConditionTestValue.TabIndex = 17
        '
        'lblConditionTestValue
        '
        Me.lblConditionTestValue.AutoSize = True
        Me.lblConditionTestValue.Location = New System.Drawing.Point(13, 46)
        Me.lblConditionTestValue.Name = "lblConditionTestValue"
        Me.lblConditionTestValue.Size = New System.Drawing.Size(39, 17)
        Me.lblConditionTestValue.TabIndex = 16
        Me.lblConditionTestValue.Text = "Value"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(13, 17)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(61, 17)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Mapping"
        '
        'mapCondition
        '
        Me.mapCondition.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mapCondition.BackColor = System.Drawing.Color.White
        Me.mapCondition.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mapCondition.Location = New System.Drawing.Point(80, 10)
        Me.mapCondition.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.mapCondition.MaximumSize = New System.Drawing.Size(299, 27)
        Me.mapCondition.Name = "mapCondition"
        Me.mapCondition.Size = New System.Drawing.Size(247, 27)
        Me.mapCondition.TabIndex = 20
        LeapValue4.DataType = Nothing
        LeapValue4.DisplayName = Nothing
        LeapValue4.FieldId = Nothing
        LeapValue4.FileOrder = Nothing
        LeapValue4.Format = Nothing
        LeapValue4.Mapping = Nothing
        LeapValue4.MappingType = ElriZa.Content.Contracts.Models.MappingType.Field
        LeapValue4.Name = Nothing
        LeapValue4.Op = ElriZa.Content.Contracts.Models.LeapValueOps.NoOp
        LeapValue4.TableId = Nothing
        LeapValue4.Value = Nothing
        Me.mapCondition.Value = LeapValue4
        '
        'tpPromptParameters
        '
        Me.tpPromptParameters.BackColor = System.Drawing.SystemColors.Control
        Me.tpPromptParameters.Controls.Add(Me.dgParameters)
        Me.tpPromptParameters.Controls.Add(Me.cmdAddParameter)
        Me.tpPromptParameters.Location = New System.Drawing.Point(4, 22)
        Me.tpPromptParameters.Name = "tpPromptParameters"
        Me.tpPromptParameters.Size = New System.Drawing.Size(333, 453)
        Me.tpPromptParameters.TabIndex = 3
        Me.tpPromptParameters.Text = "Text Parameters"
        '
        'dgParameters
        '
        Me.dgParameters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgParameters.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgParameters.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.Mapping})
        Me.dgParameters.Location = New System.Drawing.Point(0, 38)
        Me.dgParameters.Name = "dgParameters"
        Me.dgParameters.RowHeadersVisible = False
        Me.dgParameters.RowHeadersWidth = 20
        Me.dgParameters.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgParameters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgParameters.Size = New System.Drawing.Size(333, 418)
        Me.dgParameters.TabIndex = 37
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "Name"
        Me.DataGridViewTextBoxColumn1.FillWeight = 30.0!
        Me.DataGridViewTextBoxColumn1.HeaderText = "Name"
        Me.DataGridViewTextBoxColumn1.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn2.DataPropertyName = "MappingType"
        Me.DataGridViewTextBoxColumn2.FillWeight = 40.0!
        Me.DataGridViewTextBoxColumn2.HeaderText = "Mapping Type"
        Me.DataGridViewTextBoxColumn2.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'Mapping
        '
        Me.Mapping.FillWeight = 30.0!
        Me.Mapping.HeaderText = "Mapping"
        Me.Mapping.MinimumWidth = 6
        Me.Mapping.Name = "Mapping"
        Me.Mapping.ReadOnly = True
        Me.Mapping.Width = 125
        '
        'cmdAddParameter
        '
        Me.cmdAddParameter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddParameter.Location = New System.Drawing.Point(274, 3)
        Me.cmdAddParameter.Name = "cmdAddParameter"
        Me.cmdAddParameter.Size = New System.Drawing.Size(56, 29)
        Me.cmdAddParameter.TabIndex = 38
        Me.cmdAddParameter.Text = "New"
        Me.cmdAddParameter.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(0, 7)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 17)
        Me.Label4.TabIndex = 39
        Me.Label4.Text = "Name*"
        '
        'txtPrompt
        '
        Me.txtPrompt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPrompt.Location = New System.Drawing.Point(58, 36)
        Me.txtPrompt.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtPrompt.Multiline = True
        Me.txtPrompt.Name = "txtPrompt"
        Me.txtPrompt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtPrompt.Size = New System.Drawing.Size(283, 67)
        Me.txtPrompt.TabIndex = 41
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(58, 4)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(283, 25)
        Me.txtName.TabIndex = 40
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.AutoScroll = True
        Me.SplitContainer1.Panel1.Controls.Add(Me.sbNew)
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmdEditHeader)
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmdCancelEditHeader)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtHeader)
        Me.SplitContainer1.Panel1.Controls.Add(Me.pbHeader)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblHeader)
        Me.SplitContainer1.Panel1.Controls.Add(Me.tvAsks)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel1MinSize = 150
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.AutoScroll = True
        Me.SplitContainer1.Panel2.Controls.Add(Me.txtPrompt)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label2)
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmdSave)
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmdCancel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.TabControl1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label4)
        Me.SplitContainer1.Panel2.Controls.Add(Me.txtName)
        Me.SplitContainer1.Panel2MinSize = 430
        Me.SplitContainer1.Size = New System.Drawing.Size(341, 978)
        Me.SplitContainer1.SplitterDistance = 345
        Me.SplitContainer1.SplitterIncrement = 2
        Me.SplitContainer1.TabIndex = 42
        '
        'sbNew
        '
        Me.sbNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sbNew.Image = CType(resources.GetObject("sbNew.Image"), System.Drawing.Image)
        Me.sbNew.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.sbNew.Location = New System.Drawing.Point(270, 9)
        Me.sbNew.Name = "sbNew"
        Me.sbNew.Size = New System.Drawing.Size(66, 32)
        Me.sbNew.SplitMenuStrip = Me.menuNew
        Me.sbNew.TabIndex = 48
        Me.sbNew.Text = "New"
        Me.sbNew.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Me.sbNew.UseVisualStyleBackColor = True
        '
        'menuNew
        '
        Me.menuNew.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsNewQuestion, Me.tsNewGroup})
        Me.menuNew.Name = "menuTestValue"
        Me.menuNew.Size = New System.Drawing.Size(154, 48)
        '
        'tsNewQuestion
        '
        Me.tsNewQuestion.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.tsNewQuestion.Name = "tsNewQuestion"
        Me.tsNewQuestion.Size = New System.Drawing.Size(153, 22)
        Me.tsNewQuestion.Text = "New Question"
        '
        'tsNewGroup
        '
        Me.tsNewGroup.Name = "tsNewGroup"
        Me.tsNewGroup.Size = New System.Drawing.Size(153, 22)
        Me.tsNewGroup.Text = "New Group"
        '
        'cmdEditHeader
        '
        Me.cmdEditHeader.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditHeader.Image = My.Resources.Resources.Edit
        Me.cmdEditHeader.Location = New System.Drawing.Point(270, 58)
        Me.cmdEditHeader.Margin = New System.Windows.Forms.Padding(5)
        Me.cmdEditHeader.Name = "cmdEditHeader"
        Me.cmdEditHeader.Size = New System.Drawing.Size(66, 25)
        Me.cmdEditHeader.TabIndex = 46
        Me.cmdEditHeader.UseVisualStyleBackColor = True
        '
        'cmdCancelEditHeader
        '
        Me.cmdCancelEditHeader.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancelEditHeader.Image = My.Resources.Resources.cancel
        Me.cmdCancelEditHeader.Location = New System.Drawing.Point(308, 58)
        Me.cmdCancelEditHeader.Name = "cmdCancelEditHeader"
        Me.cmdCancelEditHeader.Size = New System.Drawing.Size(28, 25)
        Me.cmdCancelEditHeader.TabIndex = 47
        Me.cmdCancelEditHeader.UseVisualStyleBackColor = True
        '
        'txtHeader
        '
        Me.txtHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtHeader.Location = New System.Drawing.Point(52, 58)
        Me.txtHeader.Name = "txtHeader"
        Me.txtHeader.ReadOnly = True
        Me.txtHeader.Size = New System.Drawing.Size(206, 25)
        Me.txtHeader.TabIndex = 45
        '
        'pbHeader
        '
        Me.pbHeader.Image = My.Resources.Resources.Questions_Primary
        Me.pbHeader.Location = New System.Drawing.Point(0, 0)
        Me.pbHeader.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pbHeader.Name = "pbHeader"
        Me.pbHeader.Size = New System.Drawing.Size(48, 48)
        Me.pbHeader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbHeader.TabIndex = 40
        Me.pbHeader.TabStop = False
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(54, 14)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(116, 21)
        Me.lblHeader.TabIndex = 41
        Me.lblHeader.Text = TITLE
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tvAsks
        '
        Me.tvAsks.AllowDrop = True
        Me.tvAsks.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvAsks.ImageIndex = 0
        Me.tvAsks.ImageList = Me.ImageList1
        Me.tvAsks.Location = New System.Drawing.Point(0, 95)
        Me.tvAsks.Name = "tvAsks"
        Me.tvAsks.SelectedImageIndex = 0
        Me.tvAsks.ShowLines = False
        Me.tvAsks.Size = New System.Drawing.Size(341, 250)
        Me.tvAsks.TabIndex = 43
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(0, 62)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 17)
        Me.Label1.TabIndex = 42
        Me.Label1.Text = "Header"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(0, 36)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(36, 17)
        Me.Label2.TabIndex = 44
        Me.Label2.Text = "Text*"
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(156, 592)
        Me.cmdSave.Margin = New System.Windows.Forms.Padding(5)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(85, 32)
        Me.cmdSave.TabIndex = 43
        Me.cmdSave.Text = "Save"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(251, 592)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(5)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(85, 32)
        Me.cmdCancel.TabIndex = 42
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'menu
        '
        Me.menu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.menu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuInsert, Me.menuInsertAsCheckbox, Me.menuInsertAsIsEmpty, Me.menuInsertAsIsNotEmpty, Me.menuCopy, Me.menuDuplicate, Me.menuPaste, Me.menuDelete})
        Me.menu.Name = "menu"
        Me.menu.Size = New System.Drawing.Size(197, 212)
        '
        'menuInsert
        '
        Me.menuInsert.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.menuInsert.Image = My.Resources.Resources.flash_on
        Me.menuInsert.Name = "menuInsert"
        Me.menuInsert.Size = New System.Drawing.Size(196, 26)
        Me.menuInsert.Text = "Insert as Field"
        '
        'menuInsertAsCheckbox
        '
        Me.menuInsertAsCheckbox.Image = My.Resources.Resources.flash_on
        Me.menuInsertAsCheckbox.Name = "menuInsertAsCheckbox"
        Me.menuInsertAsCheckbox.Size = New System.Drawing.Size(196, 26)
        Me.menuInsertAsCheckbox.Text = "Insert as Checkbox"
        '
        'menuInsertAsIsEmpty
        '
        Me.menuInsertAsIsEmpty.Image = My.Resources.Resources.flash_on
        Me.menuInsertAsIsEmpty.Name = "menuInsertAsIsEmpty"
        Me.menuInsertAsIsEmpty.Size = New System.Drawing.Size(196, 26)
        Me.menuInsertAsIsEmpty.Text = "Insert As IsEmpty()"
        '
        'menuInsertAsIsNotEmpty
        '
        Me.menuInsertAsIsNotEmpty.Image = My.Resources.Resources.flash_on
        Me.menuInsertAsIsNotEmpty.Name = "menuInsertAsIsNotEmpty"
        Me.menuInsertAsIsNotEmpty.Size = New System.Drawing.Size(196, 26)
        Me.menuInsertAsIsNotEmpty.Text = "Insert As IsNotEmpty()"
        '
        'menuCopy
        '
        Me.menuCopy.Image = My.Resources.Resources.copy
        Me.menuCopy.Name = "menuCopy"
        Me.menuCopy.Size = New System.Drawing.Size(196, 26)
        Me.menuCopy.Text = "Copy"
        '
        'menuDuplicate
        '
        Me.menuDuplicate.Image = My.Resources.Resources.copy
        Me.menuDuplicate.Name = "menuDuplicate"
        Me.menuDuplicate.Size = New System.Drawing.Size(196, 26)
        Me.menuDuplicate.Text = "Duplicate"
        '
        'menuPaste
        '
        Me.menuPaste.Image = My.Resources.Resources.paste
        Me.menuPaste.Name = "menuPaste"
        Me.menuPaste.Size = New System.Drawing.Size(196, 26)
        Me.menuPaste.Text = "Paste"
        '
        'menuDelete
        '
        Me.menuDelete.Image = My.Resources.Resources.Delete
        Me.menuDelete.Name = "menuDelete"
        Me.menuDelete.Size = New System.Drawing.Size(196, 26)
        Me.menuDelete.Text = "Delete"
        '
        'menuParam
        '
        Me.menuParam.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.menuParam.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsEdit, Me.tsDelete})
        Me.menuParam.Name = "menuParam"
        Me.menuParam.Size = New System.Drawing.Size(112, 56)
        '
        'tsEdit
        '
        Me.tsEdit.Image = My.Resources.Resources.Edit
        Me.tsEdit.Name = "tsEdit"
        Me.tsEdit.Size = New System.Drawing.Size(111, 26)
        Me.tsEdit.Text = "Edit"
        '
        'tsDelete
        '
        Me.tsDelete.Image = My.Resources.Resources.Delete
        Me.tsDelete.Name = "tsDelete"
        Me.tsDelete.Size = New System.Drawing.Size(111, 26)
        Me.tsDelete.Text = "Delete"
        '
        'menuChoices
        '
        Me.menuChoices.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.menuChoices.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsDeleteOption, Me.tsMoveChoiceUp, Me.tsMoveChoiceDown})
        Me.menuChoices.Name = "menuParam"
        Me.menuChoices.Size = New System.Drawing.Size(143, 82)
        '
        'tsDeleteOption
        '
        Me.tsDeleteOption.Image = My.Resources.Resources.Delete
        Me.tsDeleteOption.Name = "tsDeleteOption"
        Me.tsDeleteOption.Size = New System.Drawing.Size(142, 26)
        Me.tsDeleteOption.Text = "Delete"
        '
        'tsMoveChoiceUp
        '
        Me.tsMoveChoiceUp.Image = My.Resources.Resources.new_arrow_up
        Me.tsMoveChoiceUp.Name = "tsMoveChoiceUp"
        Me.tsMoveChoiceUp.Size = New System.Drawing.Size(142, 26)
        Me.tsMoveChoiceUp.Text = "Move Up"
        '
        'tsMoveChoiceDown
        '
        Me.tsMoveChoiceDown.Image = My.Resources.Resources.new_arrow_down
        Me.tsMoveChoiceDown.Name = "tsMoveChoiceDown"
        Me.tsMoveChoiceDown.Size = New System.Drawing.Size(142, 26)
        Me.tsMoveChoiceDown.Text = "Move Down"
        '
        'ucInsertAskView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.SplitContainer1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimumSize = New System.Drawing.Size(300, 500)
        Me.Name = "ucInsertAskView"
        Me.Size = New System.Drawing.Size(341, 978)
        Me.TabControl1.ResumeLayout(False)
        Me.tpChoices.ResumeLayout(False)
        Me.tpChoices.PerformLayout()
        Me.pnlAnswerType.ResumeLayout(False)
        Me.pnlAnswerType.PerformLayout()
        Me.tabAnswerType.ResumeLayout(False)
        Me.tpText.ResumeLayout(False)
        Me.tpText.PerformLayout()
        Me.pnlDefaultText.ResumeLayout(False)
        Me.pnlDefaultText.PerformLayout()
        Me.tabDefaultText.ResumeLayout(False)
        Me.tpStaticText.ResumeLayout(False)
        Me.pnlStaticDefaultAnswer.ResumeLayout(False)
        Me.pnlStaticDefaultAnswer.PerformLayout()
        Me.tpTextFromField.ResumeLayout(False)
        Me.tpTextFromField.PerformLayout()
        Me.tpList.ResumeLayout(False)
        Me.tpList.PerformLayout()
        Me.pnlSourceListType.ResumeLayout(False)
        Me.pnlSourceListType.PerformLayout()
        Me.tabSourceList.ResumeLayout(False)
        Me.tpStaticList.ResumeLayout(False)
        Me.tpStaticList.PerformLayout()
        CType(Me.dgvChoices, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpListFromField.ResumeLayout(False)
        Me.tpListFromField.PerformLayout()
        Me.tpCheckbox.ResumeLayout(False)
        Me.tpCheckbox.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.tabDefaultCheckboxState.ResumeLayout(False)
        Me.tpStaticDefaultState.ResumeLayout(False)
        Me.tpStaticDefaultState.PerformLayout()
        Me.tpFromFieldDefaultState.ResumeLayout(False)
        Me.tpFromFieldDefaultState.PerformLayout()
        Me.tpCondition.ResumeLayout(False)
        Me.tpCondition.PerformLayout()
        Me.tpPromptParameters.ResumeLayout(False)
        CType(Me.dgParameters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.menuNew.ResumeLayout(False)
        CType(Me.pbHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.menu.ResumeLayout(False)
        Me.menuParam.ResumeLayout(False)
        Me.menuChoices.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
