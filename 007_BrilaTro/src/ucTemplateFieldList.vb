' A user control that lists the fields of the template stored in the active document as a
' selectable tree. On Load it gets the active document and stops if that fails. Otherwise it reads
' the stored template id, region and template data, parses them into a LeapTemplate, and builds
' the nodes in LoadFields. Tables and single values sit at top level, and grouped values become
' grey parent nodes that hold their fields. All nodes are sorted by text. Group headers cannot be
' selected. SetSelectedField and GetSelectedField translate between an XPath and the selected
' field, and selection changes and double-clicks are passed to the host as events.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Content.Repository
Imports ElriZa.Templates.AppData
Imports ElriZa.Content.Models

Public Class ucTemplateFieldList
    Private ReadOnly _logger As ILogger
    ''' <summary>
    ''' Set during Load, and LoadTemplateFromCustomXml reads its WordDocument, so that method runs
    ''' only after a successful Load.
    ''' </summary>
    Private _TalveRex As TalveRexument = Nothing
    Private _templateDataCustomXml As XElement
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        _logger = LoggerFactory.Create(Of ucTemplateFieldList)()
    End Sub

    Public Function GetSelectedField() As TemplateItemBase
        ' Returns the Tag of the selected node, which CreateFieldNode sets to the field object, or
        ' Nothing when nothing is selected.
        Return If(Me.tvTemplateFields.SelectedNode Is Nothing, Nothing, Me.tvTemplateFields.SelectedNode.Tag)
    End Function

    ''' <summary>
    ''' An XPath that matches no node leaves the current selection as it is, and an empty string
    ''' selects the first single value found.
    ''' </summary>
    Public Sub SetSelectedField(ByVal fieldXpath As String)
        Dim node As TreeNode = Me.FindNode(Me.tvTemplateFields.Nodes, fieldXpath)
        If node IsNot Nothing Then
            Me.tvTemplateFields.SelectedNode = node
        End If
    End Sub

    Public Event DoubleClickedField(ByVal treeview As TreeView)

    Public Event SelectedFieldChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Depth-first search in node order. It returns the first SingleValue node whose XPath equals
    ''' fieldXpath, or the first SingleValue at all when the path is empty. It descends only into
    ''' group nodes, and nodes whose Tag is any other exact type are skipped.
    ''' </summary>
    Private Function FindNode(ByVal nodes As TreeNodeCollection, ByVal fieldXpath As String) As TreeNode
        Dim fieldConfigNode As TreeNode = Nothing
        Dim findEachNode As Boolean = String.IsNullOrEmpty(fieldXpath)
        For Each node As TreeNode In nodes
            If node.Tag Is Nothing Then
                Continue For
            End If

            ' The check compares exact types, so a subclass of SingleValue or GroupedSingleValues
            ' would not match here.
            If node.Tag.[GetType]() Is GetType(SingleValue) Then
                Dim sv As SingleValue = CType(node.Tag, SingleValue)
                If Not findEachNode AndAlso Not sv.XPath.Equals(fieldXpath) Then
                    Continue For
                End If

                fieldConfigNode = node
                Exit For
            ElseIf node.Tag.[GetType]() Is GetType(GroupedSingleValues) Then
                ' A group with no match returns Nothing, and the loop then moves on to the next
                ' sibling.
                fieldConfigNode = Me.FindNode(node.Nodes, fieldXpath)
                If fieldConfigNode IsNot Nothing Then
                    Exit For
                End If
            End If
        Next

        Return fieldConfigNode
    End Function

    Private Sub ucTemplateFieldList_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' On Failure the control returns before loading, so the tree stays empty.
        If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(_TalveRex, True) = LEAPFunctionResult.Failure Then
            Return
        End If

        LoadTemplateFromCustomXml()
        ' This runs after sorting, so the first single value in sorted order is selected and
        ' focused for keyboard use.
        SetSelectedField(String.Empty)
        tvTemplateFields.Focus()
    End Sub

    Private Sub LoadTemplateFromCustomXml()
        Dim templateId As String = String.Empty
        Dim regionKey As String = String.Empty
        Dim dataStore = New WordDocumentDataStore(_TalveRex.WordDocument)
        Dim talveRexData As TalveRexumentData = GetTalveRexumentData(dataStore)
        ' Missing document data leaves templateId empty, and the method returns below. A
        ' whitespace-only id counts as missing after Trim.
        If talveRexData IsNot Nothing Then
            templateId = talveRexData.TemplateId.Trim()
            regionKey = talveRexData.Region.Trim()
        End If
        If String.IsNullOrEmpty(templateId) Then
            Return
        End If

        ' The template XML is looked up by the namespace of the template-data converter. Without
        ' it the tree keeps its current nodes.
        Dim templateData As XElement = dataStore.Get(XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace)
        If templateData Is Nothing Then
            Return
        End If

        Dim parser = New TemplateParser()
        Dim template As LeapTemplate = parser.Parse(templateId, regionKey, templateData)
        LoadFields(template)
    End Sub

    ''' <summary>
    ''' Declared As Object, so the caller's assignment to TalveRexumentData is converted at run
    ''' time.
    ''' </summary>
    Private Function GetTalveRexumentData(datastore As WordDocumentDataStore) As Object
        Dim entityRepository = New EntityRepository(Of TalveRexumentData, WordDocumentDataStore)(XmlConverterFactory.GetXmlConverter(Of TalveRexumentData)(), datastore)
        Return entityRepository.GetSingleEntity()
    End Function

    Private Sub LoadFields(template As LeapTemplate)
        Try
            Dim nodeList = New List(Of TreeNode)()
            ' Clearing first means a second load replaces the nodes rather than appending to them.
            Me.tvTemplateFields.Nodes.Clear()

            For Each table In template.Tables
                Dim node As TreeNode = Me.CreateFieldNode(table)
                nodeList.Add(node)
            Next

            For Each field In template.SingleValues
                Dim node As TreeNode = Me.CreateFieldNode(field)
                nodeList.Add(node)
            Next

            For Each groupedValue In template.GroupedSingleValues
                ' Add all grouped single value
                Dim groupNode As New TreeNode()
                groupNode.Text = groupedValue.Name
                groupNode.Tag = groupedValue
                ' Grey marks group headers, which BeforeSelect refuses. Field nodes are black.
                groupNode.ForeColor = Color.Gray
                For Each field In groupedValue.Fields
                    Dim node As TreeNode = Me.CreateFieldNode(field)
                    groupNode.Nodes.Add(node)
                Next
                nodeList.Add(groupNode)

            Next

            Me.tvTemplateFields.BeginUpdate()
            ' Nodes are added in one batch after they are all built, so an exception while
            ' building leaves the tree empty, not partly filled.
            Me.tvTemplateFields.Nodes.AddRange(nodeList.ToArray())
            ' Sort orders every level with NodeSorter, so fields inside groups are alphabetised
            ' too.
            Me.tvTemplateFields.TreeViewNodeSorter = New NodeSorter()
            Me.tvTemplateFields.Sort()
        Catch ex As Exception
            ' Errors are logged and shown to the user rather than rethrown, so Load still
            ' completes.
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            Me.tvTemplateFields.EndUpdate()
        End Try
    End Sub

    Private Function CreateFieldNode(ByVal field As TemplateItemBase) As TreeNode
        Return New TreeNode With {.Text = field.Name, .Tag = field, .ForeColor = Color.Black}
    End Function

    Private Sub tvTemplateFields_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tvTemplateFields.NodeMouseDoubleClick
        RaiseEvent DoubleClickedField(CType(sender, TreeView))
    End Sub

    ''' <summary>
    ''' Cancels selection of untagged nodes and group headers, so the selection only ever lands on a
    ''' field node.
    ''' </summary>
    Private Sub tvTemplateFields_BeforeSelect(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles tvTemplateFields.BeforeSelect
        Dim tag = e.Node.Tag
        If tag Is Nothing Then
            e.Cancel = True
        End If

        If tag.[GetType]() Is GetType(GroupedSingleValues) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub tvTemplateFields_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvTemplateFields.AfterSelect
        ' Raised with the control as sender, for both user clicks and SetSelectedField.
        RaiseEvent SelectedFieldChanged(Me, e)
    End Sub
End Class

Public Class NodeSorter
    Implements System.Collections.IComparer

    ''' <summary>
    ''' Compares node text with String.Compare's default culture-sensitive rules. For example
    ''' "Address" sorts before "Name" whatever the node's type.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim tx As TreeNode = DirectCast(x, TreeNode)
        Dim ty As TreeNode = DirectCast(y, TreeNode)
        Return [String].Compare(tx.Text, ty.Text)
    End Function
End Class
