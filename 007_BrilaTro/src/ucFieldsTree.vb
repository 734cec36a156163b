' Shows the Fields list as a tree. Each field becomes a top-level node tagged with its FieldInfo,
' and each entry in its schema's Properties becomes a child node under it. When EditProperties is
' on, context menus, the Delete key and label editing let the user add, rename and delete
' properties. Each such change is written straight back into field.Schema.Properties and announced
' through PropertiesChanged. Double-clicks on a label raise FieldDoubleClicked or
' PropertyDoubleClicked, and a flag set on mouse-down keeps those double-clicks from also
' expanding or collapsing the node. Fields must be assigned before LoadFields is called.
Imports ElriZa.Content.Models
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Public Class ucFieldsTree

    Public Property Fields As IList(Of FieldInfo)

    ''' <summary>
    ''' LoadFields and CreateFieldTreeNode read this only while building, so set it before
    ''' LoadFields; the Delete-key handler reads it live.
    ''' </summary>
    Public Property EditProperties As Boolean = True

    Public Event PropertiesChanged(field As FieldInfo)

    Public Event PropertyDoubleClicked(field As FieldInfo, propertyName As String)

    Public Event FieldDoubleClicked(field As FieldInfo)
    Private ReadOnly _logger As ILogger

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _logger = LoggerFactory.Create(Of ucFieldsTree)()
    End Sub

    Private Sub ucFieldsTree_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree from Fields. Nodes are collected first and added in one AddRange
    ''' between BeginUpdate and EndUpdate, so the tree repaints once. Errors are logged and shown to
    ''' the user rather than rethrown.
    ''' </summary>
    Public Sub LoadFields()
        Try
            tvFields.Nodes.Clear()
            tvFields.LabelEdit = EditProperties

            Dim nodes As List(Of TreeNode) = New List(Of TreeNode)()

            For Each field As FieldInfo In Fields

                Dim fieldNode As TreeNode = CreateFieldTreeNode(field)
                nodes.Add(fieldNode)

            Next

            tvFields.BeginUpdate()
            tvFields.Nodes.AddRange(nodes.ToArray())
        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            tvFields.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Property nodes carry no Tag. Their field is reached through Parent.Tag, and their position
    ''' among siblings matches their index in Schema.Properties, which DeleteProperty depends on.
    ''' </summary>
    Private Function CreateFieldTreeNode(field As FieldInfo) As TreeNode

        Dim fieldNode As TreeNode = New TreeNode()
        fieldNode.Text = field.Name
        fieldNode.Tag = field

        If EditProperties Then
            fieldNode.ContextMenuStrip = menuField
        End If

        If field.Schema.Properties.Count > 0 Then

            For Each prop As ObjectProperty In field.Schema.Properties

                Dim propNode As TreeNode = New TreeNode(prop.Name)
                If EditProperties Then
                    propNode.ContextMenuStrip = menuProperty
                End If

                fieldNode.Nodes.Add(propNode)
            Next
        End If

        Return fieldNode
    End Function

    ''' <summary>
    ''' Only field nodes carry menuField, so the clicked node's Tag is a FieldInfo. The new name
    ''' comes from MakeNameUnique on "Property" against the existing names. The property is appended
    ''' to both the list and the tree so indexes stay aligned. The node then opens for editing, and
    ''' the rename goes through AfterLabelEdit.
    ''' </summary>
    Private Sub menuAddProperty_Click(sender As Object, e As EventArgs) Handles menuAddProperty.Click

        Dim treeNode As TreeNode = GetContextMenuSelectedTreeNode(CType(sender, ToolStripMenuItem))

        If treeNode IsNot Nothing Then

            ' Select node that context menu was invoked on.
            tvFields.SelectedNode = treeNode

            Dim field As FieldInfo = CType(tvFields.SelectedNode.Tag, FieldInfo)

            Dim propertyNames As List(Of String) = field.Schema.Properties.[Select](Function(p) p.Name).ToList()
            Dim newPropertyName As String = UniqueNaming.MakeNameUnique("Property", propertyNames)
            field.Schema.Properties.Add(New ObjectProperty(newPropertyName))

            Dim newNode As TreeNode = New TreeNode()
            newNode.Text = newPropertyName
            newNode.ContextMenuStrip = menuProperty

            tvFields.SelectedNode.Nodes.Add(newNode)

            RaiseEvent PropertiesChanged(field)

            tvFields.SelectedNode.Expand()
            newNode.BeginEdit()
        End If
    End Sub

    Private Sub menuRenameProperty_Click(sender As Object, e As EventArgs) Handles menuRenameProperty.Click

        Dim treeNode As TreeNode = GetContextMenuSelectedTreeNode(CType(sender, ToolStripMenuItem))

        If treeNode IsNot Nothing Then
            tvFields.SelectedNode = treeNode
            tvFields.SelectedNode.BeginEdit()
        End If

    End Sub

    Private Sub menuDeleteProperty_Click(sender As Object, e As EventArgs) Handles menuDeleteProperty.Click

        Dim treeNode As TreeNode = GetContextMenuSelectedTreeNode(CType(sender, ToolStripMenuItem))

        If treeNode IsNot Nothing Then
            tvFields.SelectedNode = treeNode
            DeleteProperty()
        End If

    End Sub

    ''' <summary>
    ''' Finds the node under the spot where the context menu opened. It converts the menu's screen
    ''' location into tree coordinates and hit-tests it. Returns Nothing when there is no menu item
    ''' or no node at that point.
    ''' </summary>
    Private Function GetContextMenuSelectedTreeNode(menuItem As ToolStripMenuItem) As TreeNode
        If menuItem IsNot Nothing Then
            Dim m As ContextMenuStrip = DirectCast(menuItem.Owner, ContextMenuStrip)
            If m IsNot Nothing Then
                Return tvFields.GetNodeAt(tvFields.PointToClient(New Point(CType(m.Location, Size))))
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Assumes SelectedNode is a property node with a field parent. The index is read before
    ''' Remove, because a removed node no longer has a sibling position. The bounds check skips the
    ''' list removal if the list and the tree have fallen out of step.
    ''' </summary>
    Public Sub DeleteProperty()
        If MessageBox.Show("Are you sure you want to delete this property?", My.AutomationSettings.ApplicationName, MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning) = DialogResult.Yes Then

            Dim field As FieldInfo = CType(tvFields.SelectedNode.Parent.Tag, FieldInfo)
            Dim propertyIndex As Integer = tvFields.SelectedNode.Index
            tvFields.SelectedNode.Remove()

            If propertyIndex >= 0 AndAlso propertyIndex < field.Schema.Properties.Count Then
                field.Schema.Properties.RemoveAt(propertyIndex)
            End If

            RaiseEvent PropertiesChanged(field)
        End If
    End Sub

    ''' <summary>
    ''' e.Label is Nothing when the edit is cancelled, so nothing happens then. Text is assigned by
    ''' hand because the node still holds its old text during this event. The whole Properties list
    ''' is then rebuilt from the child node texts in tree order, not renamed in place. On a
    ''' validation error the edit is cancelled and reopened so the user can correct the name.
    ''' </summary>
    Private Sub tvFields_AfterLabelEdit(sender As Object, e As NodeLabelEditEventArgs) Handles tvFields.AfterLabelEdit

        If e.Label IsNot Nothing Then
            Try
                ValidatePropertyName(e.Label)
                e.Node.EndEdit(False)
                e.Node.Text = e.Label

                Dim field As FieldInfo = CType(e.Node.Parent.Tag, FieldInfo)
                field.Schema.Properties = GetPropertiesFromFieldNode(e.Node.Parent)

                RaiseEvent PropertiesChanged(field)

            Catch ex As Exception
                _logger.Error(ex, Nothing)

                e.CancelEdit = True

                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
                e.Node.BeginEdit()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Delete only removes property nodes, which are level 1 and deeper, and only while editing is
    ''' enabled.
    ''' </summary>
    Private Sub tvFields_KeyUp(sender As Object, e As KeyEventArgs) Handles tvFields.KeyUp

        If tvFields.SelectedNode IsNot Nothing Then

            If tvFields.SelectedNode.Level > 0 AndAlso EditProperties Then
                If e.KeyCode = Keys.Delete Then
                    DeleteProperty()
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Only double-clicks on label text count. A field node yields its FieldInfo; a property node
    ''' yields its parent's FieldInfo plus the property name.
    ''' </summary>
    Private Sub tvFields_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvFields.NodeMouseDoubleClick
        Try
            If tvFields.HitTest(e.Location).Location = TreeViewHitTestLocations.Label Then
                Dim treeNode As TreeNode = tvFields.GetNodeAt(e.Location)
                If treeNode IsNot Nothing Then
                    If treeNode.Level = 0 Then
                        RaiseEvent FieldDoubleClicked(CType(treeNode.Tag, FieldInfo))
                    Else
                        RaiseEvent PropertyDoubleClicked(CType(treeNode.Parent.Tag, FieldInfo), treeNode.Text)
                    End If
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' True only when the last mouse-down was a left double-click, so single clicks on the expander
    ''' still toggle. KeyDown clears it so keyboard expand and collapse are never blocked.
    ''' </summary>
    Private dblClick As Boolean
    Private Sub tvFields_MouseDown(sender As Object, e As MouseEventArgs) Handles tvFields.MouseDown
        dblClick = (e.Button = MouseButtons.Left And e.Clicks = 2)
    End Sub

    Private Sub tvFields_KeyDown(sender As Object, e As KeyEventArgs) Handles tvFields.KeyDown
        dblClick = False
    End Sub

    Private Sub tvFields_BeforeExpand(sender As Object, e As TreeViewCancelEventArgs) Handles tvFields.BeforeExpand
        If e.Action = TreeViewAction.Expand Then
            e.Cancel = dblClick
        End If
    End Sub

    Private Sub tvFields_BeforeCollapse(sender As Object, e As TreeViewCancelEventArgs) Handles tvFields.BeforeCollapse
        If e.Action = TreeViewAction.Collapse Then
            e.Cancel = dblClick
        End If
    End Sub
    ''' <summary>
    ''' Field names cannot be edited, so only property labels reach AfterLabelEdit.
    ''' </summary>
    Private Sub tvFields_BeforeLabelEdit(sender As Object, e As NodeLabelEditEventArgs) Handles tvFields.BeforeLabelEdit
        If e.Node.Level = 0 Then
            e.CancelEdit = True
        End If
    End Sub
    ''' <summary>
    ''' Creates fresh ObjectProperty instances holding only each child node's text.
    ''' </summary>
    Private Function GetPropertiesFromFieldNode(fieldNode As TreeNode) As List(Of ObjectProperty)

        Dim props As List(Of ObjectProperty) = New List(Of ObjectProperty)()

        For Each node As TreeNode In fieldNode.Nodes
            props.Add(New ObjectProperty(node.Text))
        Next

        Return props
    End Function

    ''' <summary>
    ''' Throws so that AfterLabelEdit's catch rejects the edit. For example, "first name" fails on
    ''' its space, while other whitespace such as a tab is not checked.
    ''' </summary>
    Private Sub ValidatePropertyName(propertyName As String)
        If propertyName.Length = 0 Then
            Throw New ApplicationException("Property name cannot be blank.")
        End If

        If propertyName.Contains(" ") Then
            Throw New ApplicationException("Property name cannot contain spaces.")
        End If
    End Sub
End Class
