' Lets a user pick a field from the tree in UcJsPathList1 and insert it as a plain value, as rich
' text, as an is-empty or is-not-empty test, or as a checkbox. The caller sets InsertPaneData and
' Mode, then calls InitializeUserControl, which passes both down to the tree control. Every value
' insert goes through PerformAction, which hands the selected field, matter GUID and auth token to
' WordInsertFieldCommon.PerformAction_JS. A right-click shows a context menu whose items depend on
' the node's AlbeRel data type, and CurrentSelectedNode carries that node to the checkbox handler.
Imports ElriZa.Services.Utils
Imports Newtonsoft.Json.Linq
Imports ElriZa.Services.Logging

Public Class ucInsertFieldView
    Private Const SEARCH_TEXT = "Search Fields"
    Private m_oMatterJSON As JObject

    Private RepeatingContentControlId As String = String.Empty

    ''' <summary>
    ''' Set on right-click and read by AddCheckboxToolStripMenuItem_Click, whose Finally block
    ''' resets it to Nothing.
    ''' </summary>
    Private CurrentSelectedNode As Object = Nothing
    Private nodeRawValue As String = String.Empty
    Private Const ALBEREL As String = "AlbeRel"
    Private Const LEAPTABLEFIELD As String = "LEAPTableField"

    Private m_sCollection As String = String.Empty
    Private m_bLoading As Boolean = False
    Private m_bOnEnterLeave As Boolean = False
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("ucInsertFieldView")
    ''' <summary>
    ''' This must be assigned before InitializeUserControl or any insert, since PerformAction, the
    ''' checkbox handler and the preview all read its token or matter GUID.
    ''' </summary>
    Public Property InsertPaneData As InsertPaneSettings

    Public Sub New()
        _logger.Debug("****ucInserFieldView Constructor*****")
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The signature flag comes from Mode, the fifth argument is always False, and Op defaults to
    ''' AsValue. Every caller in this control discards the returned result.
    ''' </summary>
    Private Function PerformAction(IsRichText As Boolean, Optional Op As ElriZa.Content.Contracts.Models.LeapValueOps = ElriZa.Content.Contracts.Models.LeapValueOps.AsValue) As LEAPFunctionResult
        Dim bIsSignature As Boolean = (Mode = InsertFieldMode.Signature)
        Return WordInsertFieldCommon.PerformAction_JS(UcJsPathList1.SelectedField, InsertPaneData.MatterGUID, InsertPaneData.AuthToken, bIsSignature, False, IsRichText, Op)
    End Function
    ''' <summary>
    ''' Stores the hidden-fields checkbox state in settings and saves them when the control is
    ''' disposed.
    ''' </summary>
    Private Sub ucInsertField_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        My.InsertFieldSettings.ShowHiddenFields = UcJsPathList1.chkShowHiddenFields.Checked
        My.AutomationSettings.Save()
    End Sub
    ''' <summary>
    ''' Header text, image and tooltip follow Mode, so Mode must be set before the control loads for
    ''' the signature header to appear. Any failure is logged and shown to the user.
    ''' </summary>
    Private Sub ucInsertField_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _logger.Debug("****ucInserFieldView Load Event*****")
        ThemeColor.SetPrimaryButtonColor(cmdInsert)
        Dim myToolTip As New ToolTip
        myToolTip.AutoPopDelay = LEAP_TOOLTIP_DELAY

        Try
            Dim strInsertText = String.Empty
            If Mode = InsertFieldMode.Signature Then
                lblHeader.Text = "Insert eSignatures"
                pbHeader.Image = My.Resources.Resources.eSignatures_Primary
                ' The tooltip resource is a format string that takes the application name as its
                ' argument.
                strInsertText = String.Format(My.Resources.Resources.ToolTipText_InsertSignature, My.AutomationSettings.ApplicationName)
                myToolTip.ToolTipTitle = "Insert eSignatures"
            Else
                lblHeader.Text = "Insert Fields"
                pbHeader.Image = My.Resources.Resources.Fields_Primary
                strInsertText = String.Format(My.Resources.Resources.ToolTipText_InsertField, My.AutomationSettings.ApplicationName)
                myToolTip.ToolTipTitle = "Insert Fields"
            End If

            myToolTip.SetToolTip(lblHeader, strInsertText)
            myToolTip.SetToolTip(pbHeader, strInsertText)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the double-click and rich-text paths, this inserts without checking that the selected
    ''' node is a leaf.
    ''' </summary>
    Private Sub cmdInsert_Click(sender As Object, e As EventArgs) Handles cmdInsert.Click
        PerformAction(False)
    End Sub



    Private Sub ucJSPathList_DoubleClickedField() Handles UcJsPathList1.DoubleClickedField
        ' Only a leaf node (one with no children) triggers an insert, so double-clicking a branch
        ' to expand it inserts nothing.
        If (UcJsPathList1.tvFields.SelectedNode IsNot Nothing AndAlso UcJsPathList1.tvFields.SelectedNode.Nodes.Count = 0) Then
            PerformAction(False)
        End If
    End Sub

    ''' <summary>
    ''' The checkbox item is hidden first because SetMenuItemVisibility only shows it for a boolean
    ''' AlbeRel.
    ''' </summary>
    Private Sub UcJsPathList1_RightClickedField(treeview As TreeView, node As TreeNode, mouseClickPoint As Point) Handles UcJsPathList1.RightClickedField
        If (node IsNot Nothing) Then
            AddCheckboxToolStripMenuItem.Visible = False
            ' Selecting the clicked node means the leaf checks in the menu handlers, which read
            ' tvFields.SelectedNode, test this node.
            treeview.SelectedNode = node
            CurrentSelectedNode = node
            SetMenuItemVisibility(node)
            cmsContentControls.Show(treeview, mouseClickPoint)
        End If
    End Sub

    ''' <summary>
    ''' This only changes items when the Tag is a AlbeRel. For any other node, the rich-text and
    ''' empty-test items keep whatever visibility the last node gave them.
    ''' </summary>
    Private Sub SetMenuItemVisibility(node As Windows.Forms.TreeNode)
        If TypeOf (node.Tag) Is AlbeRel Then
            ' For example, "Boolean" becomes "boolean", which shows only the checkbox item.
            ' "RichText" becomes "richtext", which contains "text" and shows the rich-text and
            ' both empty-test items. "Date" shows the empty tests but not the rich-text item.
            Dim dataType As String = CType(node.Tag, AlbeRel).dataType.ToLower()
            AddCheckboxToolStripMenuItem.Visible = (dataType = "boolean")
            InsertAsRichTextFieldToolStripMenuItem.Visible = dataType.Contains("text")
            Dim IsNumberOrText As Boolean = (dataType = "number") OrElse (dataType.Contains("text")) OrElse (dataType = "date")
            InsertAsIsEmptyToolStripMenuItem.Visible = IsNumberOrText
            InsertAsIsNotEmptyToolStripMenuItem.Visible = IsNumberOrText
        End If
    End Sub

    Private Sub AddCheckboxToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddCheckboxToolStripMenuItem.Click
        Try
            ' CurrentSelectedNode is typed Object, so its Tag is read late-bound and converted. A
            ' tag that is not an AlbeRel throws, and the Catch block logs and reports it.
            Dim oAlbeRel As AlbeRel = CurrentSelectedNode.Tag
            ' The table name and file order are read as plain text from the tree control's inputs.
            WordInsertFieldCommon.InsertCheckboxContentControl(oAlbeRel, UcJsPathList1.ZendaLio, UcJsPathList1.cmbTables.Text, UcJsPathList1.txtFileOrder.Text, InsertPaneData.AuthToken, InsertPaneData.MatterGUID)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' This runs whether the insert succeeded or failed, so a stale node is never reused
            ' and the checkbox item starts hidden next time.
            CurrentSelectedNode = Nothing
            AddCheckboxToolStripMenuItem.Visible = False
        End Try
    End Sub

    Private Sub InsertAsRichTextFieldToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InsertAsRichTextFieldToolStripMenuItem.Click
        If (UcJsPathList1.tvFields.SelectedNode IsNot Nothing AndAlso UcJsPathList1.tvFields.SelectedNode.Nodes.Count = 0) Then
            PerformAction(True)
        End If
    End Sub
    Private Sub InsertAsIsEmptyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InsertAsIsEmptyToolStripMenuItem.Click
        If (UcJsPathList1.tvFields.SelectedNode IsNot Nothing AndAlso UcJsPathList1.tvFields.SelectedNode.Nodes.Count = 0) Then
            ' This inserts an is-empty test rather than the field value, under the same leaf-only
            ' guard.
            PerformAction(False, ElriZa.Content.Contracts.Models.LeapValueOps.IsEmpty)
        End If
    End Sub
    Private Sub InsertAsIsNotEmptyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InsertAsIsNotEmptyToolStripMenuItem.Click
        If (UcJsPathList1.tvFields.SelectedNode IsNot Nothing AndAlso UcJsPathList1.tvFields.SelectedNode.Nodes.Count = 0) Then
            PerformAction(False, ElriZa.Content.Contracts.Models.LeapValueOps.IsNotEmpty)
        End If
    End Sub

    Private Sub UcJsPathList1_SelectedFieldChanged(sender As Object, e As EventArgs) Handles UcJsPathList1.SelectedFieldChanged
        ' The tag is converted to AlbeRel, and together with the selected table it decides the
        ' preview shown below.
        Dim lf As AlbeRel = UcJsPathList1.SelectedField.SelectedNodeTag
        Dim oTable As LEAPTable = UcJsPathList1.SelectedField.SelectedTable

        txtPreviewFieldValue.Text = WordInsertFieldCommon.GetAlbeRelPreviewValue(lf, oTable, InsertPaneData.AuthToken)
    End Sub

    Private Sub InsertAsFieldToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InsertAsFieldToolStripMenuItem.Click
        ' The context-menu plain insert, like the Insert button, has no leaf check.
        PerformAction(False)
    End Sub

#Region "Public Functions / Subs"
    ''' <summary>
    ''' Pane data and mode are copied down before the tree control initializes, so both must be set
    ''' beforehand.
    ''' </summary>
    Public Async Sub InitializeUserControl()
        UcJsPathList1.InsertPaneData = Me.InsertPaneData
        UcJsPathList1.Mode = Me.Mode
        UcJsPathList1.InitializeUserControl()
    End Sub
    ''' <summary>
    ''' Normal by default; Signature changes the header and sets the signature flag in
    ''' PerformAction.
    ''' </summary>
    Public Property Mode As InsertFieldMode = InsertFieldMode.Normal
#End Region

End Class
