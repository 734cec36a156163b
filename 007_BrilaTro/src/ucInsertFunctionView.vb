' Provides a Word task pane that lists the active document's calculations (LeapFunction objects)
' in a tree and lets the user create, edit, duplicate, copy and paste, reorder, delete and insert
' them as content-control fields. Load binds a LeapFunctionService to a repository over the active
' Word document and fills _LeapFunctionList, which is mirrored index for index by the tree's
' top-level nodes, each holding its function in Tag. Selecting a node loads that function into the
' edit panel. Edits set IsModified, and Save writes back through the service, refreshes the
' calculation session and, when needed, merges content controls. New, Duplicate, Paste, Cancel and
' selection changes go through CanChangeCurrentItem, so unsaved edits are saved or discarded
' before the panel changes.
Imports System.CodeDom.Compiler
Imports System.ComponentModel.DataAnnotations
Imports DataType = ElriZa.Content.Contracts.Models.DataType
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports ElriZa.Content
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Content.Evaluator
Imports ElriZa.Content.Interop
Imports ElriZa.Content.Models
Imports ElriZa.Content.Repository
Imports BrilaTro.OfficeApplications.Word
Imports ElriZa.Services
Imports ElriZa.Services.Communication
Imports ElriZa.Services.ContentControls
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Utilities.Extensions
Imports MediatR
Imports Newtonsoft.Json
Imports BrilaTro.Tools.WindowsAPI

Public Class ucInsertFunctionView : Inherits UserControl

    Private Const TITLE As String = "Insert Function"
    Private ReadOnly _logger As ILogger
    ''' <summary>
    ''' Built in Load from the document info and the function service. Save,
    ''' DuplicateOrPasteFunction and DeleteFunction call it so the per-calculation session entry
    ''' follows each add, rename and removal.
    ''' </summary>
    Private _documentCalculationSessionService As IDocumentCalculationSessionService

    ''' <summary>
    ''' Active document wrapper obtained in Load. Its WordDocument backs both the function and ask
    ''' repositories, and Save, the drag-drop reorder and DeleteFunction raise its
    ''' RobinHavePendingChanges flag.
    ''' </summary>
    Private _TalveRex As TalveRexument = Nothing
    Private _LeapFunctionService As ILeapFunctionService
    Private _customXmlService As ICustomXmlService
    Private _ContentControlService As IContentControlService
    ''' <summary>
    ''' In-memory list whose order matches the tree's top-level nodes. Inserts, removals and moves
    ''' update both together, and after a drop this order is what gets persisted through
    ''' Save(_LeapFunctionList).
    ''' </summary>
    Private _LeapFunctionList As List(Of LeapFunction)
    ''' <summary>
    ''' Set to Edit by SetToEditMode and to View by SetToViewMode.
    ''' </summary>
    Private _Mode As InputMode
    ''' <summary>
    ''' Top-level node currently drawn in bold. HighlightCurrentNode and SetToViewMode reset its
    ''' font before moving the highlight or clearing it.
    ''' </summary>
    Private _currentNode As TreeNode = Nothing
    ''' <summary>
    ''' Working copies of the loaded function's parameters and code. Only the code editor response
    ''' replaces them, and ExtractFunctionFromInputs writes them back onto the function.
    ''' </summary>
    Private _currentFunctionParameters As List(Of LeapFunctionParameter)
    Private _currentFunctionCode As String
    Private _IsModified As Boolean = False
    ''' <summary>
    ''' Id of the function shown in the panel. It is empty or Nothing for a new function that has
    ''' not been saved yet. Save assigns the new Guid here, and SetToViewMode clears it.
    ''' </summary>
    Private _CurrentItemId As String
    Private _headerText As String
    Public Property InsertPaneData As InsertPaneSettings
    ''' <summary>
    ''' Keyed by parameter name, with the display name of the missing question as the value.
    ''' HasMissingDependencies fills it and ShowDependencyErrors reads and then clears it.
    ''' Dictionary.Add throws if two parameters share a name.
    ''' </summary>
    Private _MissingQuestions As New Dictionary(Of String, String)
    ''' <summary>
    ''' Same shape as _MissingQuestions, but for parameters whose mapped calculation Id is not in
    ''' _LeapFunctionList.
    ''' </summary>
    Private _MissingFunctions As New Dictionary(Of String, String)

    ''' <summary>
    ''' Name as last loaded or saved. Save compares it with the current name to decide whether
    ''' content-control titles need renaming, and passes it to UpdateCalculation so the session
    ''' entry can be found under the old name.
    ''' </summary>
    Private _originalName As String
    Private tobeDeleted As LeapFunctionParameter
    ''' <summary>
    ''' Set on every MouseDown to whether it was a left double click. BeforeExpand reads it so that
    ''' a double click, which inserts a field, does not also expand the node.
    ''' </summary>
    Private dblClick As Boolean
    ''' <summary>
    ''' Index of the last drop indicator drawn. DragOver repaints only when the computed position
    ''' changes, which avoids flicker on every mouse move.
    ''' </summary>
    Private _prevDropDestinationLinePosition As Integer
    Private _previousItemPosition As Integer
    ''' <summary>
    ''' IsModified can be set to true by changes that should not result in
    ''' doc recalculation on save.  This variable lets you tell the view that
    ''' saving should automatically update all calculations on the doc.  
    ''' </summary>
    ''' <remarks></remarks>
    Private _ChangesRequireRecalculation As Boolean = False
    Private Enum InputMode
        View
        Edit
    End Enum

    ''' <summary>
    ''' Raised around programmatic selection and tree rebuilds so that BeforeSelect and AfterSelect
    ''' neither prompt to save nor reload the panel. Every writer resets it in a Finally block.
    ''' </summary>
    Private _DisableSelectEvent As Boolean = False

    ''' <summary>
    ''' The setter also adds or removes the asterisk on the selected function node. DeleteFunction
    ''' writes _IsModified directly, which bypasses the node text update.
    ''' </summary>
    Private Property IsModified() As Boolean
        Get
            Return _IsModified
        End Get
        Set(ByVal Value As Boolean)
            _IsModified = Value
            SetTreeNodeText(_IsModified)
        End Set
    End Property

    ''' <summary>
    ''' Returns "Function/&lt;name&gt;" for the function in the panel while it has unsaved edits.
    ''' Otherwise, or when the function cannot be found in the list, it returns an empty string.
    ''' </summary>
    Public Function GetUnsavedItem() As String
        If IsModified Then

            Dim func = GetCurrentFunction()
            If func IsNot Nothing Then
                Return $"Function/{func.Name}"
            End If
        End If
        Return String.Empty
    End Function

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _logger = LoggerFactory.Create(Of ucInsertFunctionView)()

    End Sub

    ''' <summary>
    ''' Marks the selected function's top-level node with a trailing "*" while it is modified.
    ''' Clearing the mark restores DisplayText from the node's Tag instead of trimming the
    ''' character, so a rename that was just saved also shows. For example, "Total" becomes "Total*"
    ''' and then returns to whatever DisplayText now yields.
    ''' </summary>
    Private Sub SetTreeNodeText(ByVal isModified As Boolean)

        If tvFunctions.SelectedNode IsNot Nothing Then

            Dim funcNode As TreeNode = GetSelectedLeapFunctionNode()
            If isModified Then
                If Not funcNode.Text.EndsWith("*") Then
                    funcNode.Text += "*"
                End If
            Else
                If funcNode.Text.EndsWith("*") Then
                    Dim func As LeapFunction = funcNode.Tag
                    funcNode.Text = func.DisplayText
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the bold highlight from the previous function node to the selected one. A selected
    ''' parameter node (level 1) is mapped to its parent first, so only top-level nodes are ever
    ''' bolded.
    ''' </summary>
    Private Sub HighlightCurrentNode()

        If _currentNode IsNot Nothing Then
            'Clear last highlighted node
            _currentNode = IIf(_currentNode.Level = 1, _currentNode.Parent, _currentNode)
            _currentNode.NodeFont = New System.Drawing.Font(tvFunctions.Font, FontStyle.Regular)
        End If

        If tvFunctions.SelectedNode IsNot Nothing Then
            _currentNode = tvFunctions.SelectedNode
            _currentNode = IIf(_currentNode.Level = 1, _currentNode.Parent, _currentNode)
            _currentNode.NodeFont = New System.Drawing.Font(tvFunctions.Font, FontStyle.Bold)
            ' Reassigning the same Text makes the TreeView re-measure and repaint the node with
            ' the new bold font, so the label is not clipped.
            _currentNode.Text = _currentNode.Text 'force text to be repainted on this node
            _currentNode.EnsureVisible()
        End If
    End Sub

    ''' <summary>
    ''' Every later step depends on _TalveRex, so loading stops here when no active document can be
    ''' obtained.
    ''' </summary>
    Private Sub ucInsertFunctionView_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set Theme

        ThemeColor.SetPrimaryButtonColor(btnSave)
        ThemeColor.SetSecondaryButtonColor(cmdCancel)
        ThemeColor.SetSecondaryButtonColor(btnNew)
        ThemeColor.SetSecondaryButtonColor(btnViewCode)


        ' Word.ReturnActiveDocumentAsTalveRexument fills _TalveRex through the ByRef argument.
        If Word.ReturnActiveDocumentAsTalveRexument(_TalveRex, True) = LEAPFunctionResult.Failure Then
            Exit Sub
        End If

        ' The repository reads and writes LeapFunction entries through a WordDocumentDataStore
        ' over the active document, and the function service works on top of it.
        Dim funcRepo As IRepository(Of LeapFunction) = New EntityRepository(Of LeapFunction, WordDocumentDataStore)(XmlConverterFactory.GetXmlConverter(Of LeapFunction)(), New WordDocumentDataStore(_TalveRex.WordDocument))
        _LeapFunctionService = New LeapFunctionService(funcRepo)

        _ContentControlService = New ContentControlService()
        _customXmlService = ServiceLocator.Resolve(Of ICustomXmlService)
        ' The calculation engine factory is switched to remote or local communication according to
        ' the document's UseRenraRiaServices flag before any calculation session is created.
        Dim token As LocalCalcEngineFactory = ServiceLocator.Resolve(Of LocalCalcEngineFactory)

        token.Resolve(If(_TalveRex.UseRenraRiaServices, CommunicationServiceType.Remote, CommunicationServiceType.Local))
        '-----------
        _documentCalculationSessionService = New DocumentCalculationSessionService(_TalveRex.GetTalveRexumentInfo(), _LeapFunctionService)

        '-----
        _LeapFunctionList = _LeapFunctionService.getFunctions()

        ' The tree is filled from the list first, because node order must equal list order for the
        ' index-based inserts and drops.
        PopulateList()

        ' The combo box must be bound before LoadItem assigns SelectedValue as a DataType.
        PopulateDataTypes()

        TryToFindLastJsPathTableUsed()

        SetToViewMode()

        ' Change handlers are attached last, so binding the combo box and the initial view-mode
        ' reset do not mark the panel as modified.
        AddOnChangeHandlerToInputControls(Me.SplitContainer1.Panel2)

    End Sub

    ''' <summary>
    ''' Only when no default JsPath table is stored yet, the first parameter in list order whose
    ''' default maps to a JsPath table supplies the table Id and file order. InsertPaneData must be
    ''' assigned before Load runs, because it is read here without a null check. The integer Count
    ''' values are used as Booleans, so any nonzero count counts as true.
    ''' </summary>
    Private Sub TryToFindLastJsPathTableUsed()
        If String.IsNullOrEmpty(InsertPaneData.DefaultJsPathTable) AndAlso _LeapFunctionList.Count Then
            For Each leapFunction In _LeapFunctionList
                If leapFunction.Parameters.Count Then
                    For Each p In leapFunction.Parameters
                        If p.DefaultValue.MappingType = MappingType.JsPathTable Then
                            InsertPaneData.DefaultJsPathTable = p.DefaultValue.TableId
                            InsertPaneData.DefaultJsPathTableFileOrder = p.DefaultValue.FileOrder
                            Exit Sub
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds one top-level node per function in list order and adds them in a single AddRange, so
    ''' node index i holds _LeapFunctionList(i).
    ''' </summary>
    Private Sub PopulateList()
        Dim nodes As IList(Of TreeNode) = New List(Of TreeNode)
        For Each func In _LeapFunctionList
            Dim node As TreeNode = ConvertToTreeNode(func)
            nodes.Add(node)

        Next
        tvFunctions.Nodes.AddRange(nodes.ToArray)
    End Sub

    ''' <summary>
    ''' Only the top-level node carries the function in Tag and the context menu. Parameter child
    ''' nodes carry text alone, which is why callers climb to level 0 through GetLeapFunctionNode
    ''' before reading Tag. Image index 0 marks functions and 1 marks parameters.
    ''' </summary>
    Private Function ConvertToTreeNode(ByVal func As LeapFunction) As TreeNode
        Dim node As TreeNode = New TreeNode

        node.Text = func.DisplayText
        node.Tag = func
        node.ForeColor = Color.Black
        node.ImageIndex = 0
        node.SelectedImageIndex = 0
        node.ContextMenuStrip = menu
        node.Tag = func

        If (func.Parameters.Count > 0) Then
            For Each para In func.Parameters
                Dim subNode As TreeNode = New TreeNode

                subNode.Text = para.DisplayText
                subNode.ForeColor = Color.Black
                subNode.ImageIndex = 1
                subNode.SelectedImageIndex = 1
                node.Nodes.Add(subNode)
            Next
        End If

        Return node
    End Function

    ''' <summary>
    ''' After a save, refreshes the selected function node's text and its parameter children from
    ''' the function in its Tag, and keeps the node expanded if it was. Selection events are
    ''' suppressed while the tree changes underneath the selection.
    ''' </summary>
    Private Sub UpdateFunctionNode()
        Try
            _DisableSelectEvent = True

            tvFunctions.BeginUpdate()

            Dim node As TreeNode = GetSelectedLeapFunctionNode()
            Dim func As LeapFunction = node.Tag
            Dim nodeIndex As Integer = node.Index
            Dim nodeExpanded As Boolean = node.IsExpanded
            If func.DisplayText <> node.Text Then
                node.Text = func.DisplayText
            End If

            ' The children are cleared and rebuilt, because the code editor can add, remove or
            ' rename parameters.
            node.Nodes.Clear()
            For Each para As LeapFunctionParameter In func.Parameters

                Dim subNode As TreeNode = New TreeNode

                subNode.Text = para.DisplayText
                subNode.ForeColor = Color.Black
                subNode.ImageIndex = 1
                subNode.SelectedImageIndex = 1
                node.Nodes.Add(subNode)
            Next
            If nodeExpanded Then
                tvFunctions.SelectedNode.Expand()
            End If
            tvFunctions.EndUpdate()
            tvFunctions.Refresh()
        Finally
            _DisableSelectEvent = False
        End Try
    End Sub


    Private Sub DuplicateFunction(ByVal functionToCopy As LeapFunction)
        DuplicateOrPasteFunction(functionToCopy, False)
    End Sub
    Private Sub PasteFunction(ByVal functionToCopy As LeapFunction)
        DuplicateOrPasteFunction(functionToCopy, True)
    End Sub
    ''' <summary>
    ''' Adds a copy of functionToCopy to this document. A paste whose Id already exists in the list
    ''' asks first, while a duplicate never asks. Copy is told whether the source Id is already used
    ''' here, and the copy's name is made unique against all current names. It is persisted,
    ''' registered with the calculation session, inserted after the selection and opened for
    ''' editing.
    ''' </summary>
    Private Sub DuplicateOrPasteFunction(ByVal functionToCopy As LeapFunction, ByVal promptConfirmation As Boolean)
        Dim existingFunctionWithSameId As LeapFunction = _LeapFunctionList.Where(Function(a) a.Id = functionToCopy.Id).FirstOrDefault()

        If existingFunctionWithSameId IsNot Nothing AndAlso promptConfirmation Then
            Dim result As DialogResult = MessageBox.Show($"Calculation with the same ID ({existingFunctionWithSameId.Id}) already exists. Do you want to make a copy?", "Calculation already exists", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If result = Windows.Forms.DialogResult.No Then
                Return
            End If
        End If

        Dim duplicateHasExistingId As Boolean = (existingFunctionWithSameId IsNot Nothing)
        Dim duplicate = functionToCopy.Copy(duplicateHasExistingId)

        duplicate.Name = UniqueNaming.MakeNameUnique(duplicate.Name, _LeapFunctionList.Select(Function(a) a.Name).ToList)


        ' Passes index -1 here, whereas Save passes the selected node's index.
        _LeapFunctionService.AddOrUpdate(duplicate, -1)

        '------------------------------------
        ' Begin block to create a single function calculation 
        '
        ' This will allow the calculation to be attached to an ipair
        ' So events (the *** dots) can be tracked for the calculation
        '------------------------------------
        _documentCalculationSessionService.UpdateCalculation(duplicate, duplicate.Name)
        '-----------------------------------------


        AddNewFunctionNode(duplicate)
        ' The node is inserted and selected with events suppressed, then highlighted, then loaded.
        ' LoadItem clears IsModified, so the copy opens unmodified, since it is already persisted.
        HighlightCurrentNode()
        LoadItem(duplicate)
        SetToEditMode()

        'Select Name field for editing
        txtName.SelectAll()
        txtName.Focus()

        ' The check runs against the source function's parameter mappings. For a paste these can
        ' point to questions or calculations that exist only in the source document.
        If HasMissingDependencies(functionToCopy) Then
            ShowDependencyErrors()
        End If

    End Sub
    ''' <summary>
    ''' For each parameter whose default maps to a question or a calculation, the target is looked
    ''' up by Id. Unknown targets are recorded in _MissingQuestions or _MissingFunctions, and the
    ''' ask list is loaded at most once. Example: parameter A maps to question q1, which exists, and
    ''' B maps to calculation c9, which is absent. The count becomes 1, _MissingFunctions holds {B:
    ''' its display name}, and the result is True.
    ''' </summary>
    Private Function HasMissingDependencies(ByVal func As LeapFunction) As Boolean

        Dim missingDependenciesCount As Integer = 0
        Dim askList As List(Of LeapAsk) = Nothing
        ' The dictionaries are cleared first so that entries from an earlier check are not
        ' reported again.
        _MissingQuestions.Clear()
        _MissingFunctions.Clear()

        For Each para As LeapFunctionParameter In func.Parameters
            If para.DefaultValue.MappingType = MappingType.Question Then
                If askList Is Nothing Then
                    askList = GetAskList()
                End If
                Dim ask As LeapAsk = askList.Where(Function(a) a.Id = para.DefaultValue.Mapping).FirstOrDefault()
                If ask Is Nothing Then
                    _MissingQuestions.Add(para.Name, para.DefaultValue.DisplayName)
                    missingDependenciesCount += 1
                End If
            ElseIf para.DefaultValue.MappingType = MappingType.Calculation Then
                Dim missingFunc As LeapFunction = _LeapFunctionList.Where(Function(a) a.Id = para.DefaultValue.Mapping).FirstOrDefault()

                If missingFunc Is Nothing Then
                    _MissingFunctions.Add(para.Name, para.DefaultValue.DisplayName)
                    missingDependenciesCount += 1
                End If

            End If
        Next

        Return missingDependenciesCount > 0
    End Function

    Private Sub tvFunctions_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvFunctions.AfterSelect
        ' Programmatic selection from AddNewFunctionNode, UpdateFunctionNode and
        ' DiscardNewFunction sets this flag so the panel is not reloaded mid-operation.
        If _DisableSelectEvent Then
            Return
        End If

        EditSelectedNode()
    End Sub


    ''' <summary>
    ''' Copies the function into the panel controls and working fields, and records its Id and
    ''' original name. Setting the text boxes and combo box raises their change handlers, which mark
    ''' the panel modified, so IsModified is reset last.
    ''' </summary>
    Private Sub LoadItem(ByVal func As LeapFunction)

        _CurrentItemId = func.Id
        txtName.Text = func.Name
        _originalName = func.Name
        txtDescription.Text = func.Description


        cmbDataTypes.SelectedValue = func.ReturnDataType


        _currentFunctionCode = func.Code
        ' This is the function's own List object, not a separate list.
        _currentFunctionParameters = func.Parameters

        IsModified = False
    End Sub

    ''' <summary>
    ''' Binds one entry per DataType enum value, with the value's description as display text.
    ''' ValueMember lets SelectedValue be read and set directly as a DataType.
    ''' </summary>
    Private Sub PopulateDataTypes()
        Dim dataTypes As New List(Of ListItem(Of DataType))

        For Each item As DataType In System.Enum.GetValues(GetType(DataType))
            dataTypes.Add(New ListItem(Of DataType) With {.Name = item.GetDescription(), .Value = item})
        Next
        cmbDataTypes.DataSource = dataTypes
        cmbDataTypes.DisplayMember = "Name"
        cmbDataTypes.ValueMember = "Value"
    End Sub

    ''' <summary>
    ''' Returns Nothing when no node is selected, otherwise the top-level function node that owns
    ''' the selection.
    ''' </summary>
    Private Function GetSelectedLeapFunctionNode() As TreeNode

        If tvFunctions.SelectedNode Is Nothing Then
            Return Nothing
        Else
            Return GetLeapFunctionNode(tvFunctions.SelectedNode)
        End If

    End Function

    ''' <summary>
    ''' The tree has two levels, functions and their parameters. A level-0 node is returned as it
    ''' is, and a parameter node resolves to its parent function node.
    ''' </summary>
    Private Function GetLeapFunctionNode(ByVal node As TreeNode) As TreeNode
        If node.Level = 0 Then
            Return node
        Else
            Dim nodeTmp As TreeNode = node
            Do
                nodeTmp = node.Parent
            Loop Until nodeTmp.Level <= 0
            Return nodeTmp
        End If
    End Function

    ''' <summary>
    ''' Opens the edit panel. The splitter is placed so that the lower panel gets exactly
    ''' Panel2MinSize pixels of height.
    ''' </summary>
    Private Sub SetToEditMode()
        _Mode = InputMode.Edit
        Me.SplitContainer1.SplitterDistance = Me.SplitContainer1.Height - Me.SplitContainer1.Panel2MinSize
        Me.SplitContainer1.Panel2Collapsed = False
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Leaves editing. It un-bolds the highlighted node, clears the selection, collapses the edit
    ''' panel, and resets IsModified and _CurrentItemId, so the next selection of any function
    ''' reloads it.
    ''' </summary>
    Private Sub SetToViewMode()
        _Mode = InputMode.View
        If _currentNode IsNot Nothing Then
            'Clear last highlighted node
            _currentNode = IIf(_currentNode.Level = 1, _currentNode.Parent, _currentNode)
            _currentNode.NodeFont = New Font(tvFunctions.Font, FontStyle.Regular)
        End If

        tvFunctions.SelectedNode = Nothing

        Me.SplitContainer1.Panel2Collapsed = True

        IsModified = False
        _CurrentItemId = String.Empty
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Save()
    End Sub

    ''' <summary>
    ''' Runs only when the function was renamed. It collects the Ids of AlbeRel fields whose Mapping
    ''' is this function's Id, then walks every content control in the document, parses the field Id
    ''' from its Tag, and sets the Title of each match to the new name. Errors are only logged, so a
    ''' failure here does not fail the save.
    ''' </summary>
    Private Sub UpdateContentControlsTitle(func As LeapFunction)
        Try
            If _originalName <> func.Name Then

                Dim info = _TalveRex.GetTalveRexumentInfo()
                Dim fieldIds = _customXmlService.GetFields(Of ElriZa.Content.Models.AlbeRel)(info, Function(a) a.Mapping = func.Id) _
                    .Select(Function(a) a.Id).ToList()

                If fieldIds.Count > 0 Then

                    Dim ccList = ContentControlUtils.GetAllContentControls(info.WordDocument)
                    For Each cc In ccList
                        Dim fieldId = ContentControlUtils.ParseIdOnTag(cc.Tag)
                        If fieldIds.Contains(fieldId) Then
                            cc.Title = func.Name
                        End If
                    Next
                End If


            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' True when another function, meaning one with a different Id, already uses the same name. The
    ''' function being saved is excluded by its own Id.
    ''' </summary>
    Private Function IsAlreadyExists(ByVal func As LeapFunction) As Boolean
        Return _LeapFunctionList.Any(Function(a) a.Name = func.Name And a.Id <> func.Id)
    End Function

    ''' <summary>
    ''' Writes the panel values onto the list entry returned by GetCurrentFunction and returns that
    ''' same object, so the tree Tag sees the change before anything is persisted. A function must
    ''' be loaded in the panel, otherwise func is Nothing and the first assignment throws.
    ''' </summary>
    Private Function ExtractFunctionFromInputs()

        Dim func = GetCurrentFunction()
        func.Name = txtName.Text
        func.Description = txtDescription.Text
        func.ReturnDataType = cmbDataTypes.SelectedValue
        func.Parameters = _currentFunctionParameters
        func.Code = _currentFunctionCode
        Return func
    End Function

    ''' <summary>
    ''' Inserts the new function directly after the selected function in both the tree and the list,
    ''' keeping their indices aligned. For example, with the function at index 2 selected, the new
    ''' one goes to index 3. With no selection it is appended. Selecting it happens with events
    ''' suppressed, so no save prompt or reload occurs.
    ''' </summary>
    Private Sub AddNewFunctionNode(ByVal func As LeapFunction)

        Try
            _DisableSelectEvent = True
            Dim node As TreeNode = ConvertToTreeNode(func)
            Dim currentSelectedNode As TreeNode = GetSelectedLeapFunctionNode()

            tvFunctions.BeginUpdate()
            'Add new item after currently selected node so it is visible.  If there 
            'is no other item, add it to the end of the list
            If currentSelectedNode IsNot Nothing Then
                tvFunctions.Nodes.Insert(currentSelectedNode.Index + 1, node)
                _LeapFunctionList.Insert(currentSelectedNode.Index + 1, func)
            Else
                tvFunctions.Nodes.Add(node)
                _LeapFunctionList.Add(func)
            End If
            tvFunctions.EndUpdate()

            tvFunctions.SelectedNode = node
        Finally
            _DisableSelectEvent = False
        End Try

    End Sub

    ''' <summary>
    ''' Requires a non-blank name that CodeDom accepts as a language-independent identifier. For
    ''' example, "Total2" passes, while "2Total" and "my calc" fail. The ApplicationException is not
    ''' a ValidationException, so Save reports it through the unexpected-error path.
    ''' </summary>
    Private Sub ValidateInputs()
        If String.IsNullOrWhiteSpace(txtName.Text) Then
            Throw New ApplicationException("Name is required")
        End If
        If Not CodeGenerator.IsValidLanguageIndependentIdentifier(txtName.Text) Then
            Throw New ApplicationException("Name is not a valid calculation name")
        End If


    End Sub

    ''' <summary>
    ''' Inserts the calculation into the document as a content-control field. The function must
    ''' already have an Id. Checkbox takes precedence over rich text, and plain text is the default.
    ''' After insertion the document data is ensured and the fields fed by this function are
    ''' refreshed. BrilaTroException shows an expected-error message, and anything else shows a
    ''' generic insert failure.
    ''' </summary>
    Private Sub CreateAlbeRelFromFunction(ByVal func As LeapFunction, ByVal isCheckbox As Boolean, ByVal isRichText As Boolean, ByVal op As LeapValueOps)
        Try

            If Not WordContentControls.WordContentControls.CheckContentControlsCompatibility(_TalveRex) Then
                Exit Sub
            End If

            If String.IsNullOrEmpty(func.Id) Then
                Throw New BrilaTroException("Please save this calculation before inserting it as a field into the document.")
            End If

            Dim fieldService As IAlbeRelContentControlService = ServiceLocator.Resolve(Of IAlbeRelContentControlService)()
            Dim contentType = If(isCheckbox, ContentControlType.Checkbox, If(isRichText, ContentControlType.RichText, ContentControlType.Text))
            Dim insertedField As Microsoft.Office.Interop.Word.ContentControl = fieldService.InsertField(_TalveRex.GetTalveRexumentInfo(), func, op, contentType)

            Dim info = _TalveRex.GetTalveRexumentInfo()
            _customXmlService.EnsureDocumentHasTalveRexumentData(info)

            ' The "LEAPFunction/<Id>" key format for a value source is also built in
            ' CheckDependents and Save.
            Dim valueSources = New List(Of String) From {
                                    String.Format("LEAPFunction/{0}", func.Id)
                                }
            _customXmlService.UpdateFields(info, valueSources, False)

            WordInsertFieldCommon.UpdateIfFieldUpdateList(info, insertedField)


        Catch ex As BrilaTroException
            _logger.Error(ex)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to insert this calculation as a field")
        End Try
    End Sub

    Private Sub tvFunctions_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tvFunctions.NodeMouseDoubleClick
        Try
            ' Restricting the test to the label means double clicks on the expander or icon do not
            ' insert a field. Together with the dblClick flag, a double click neither inserts
            ' twice nor expands the node.
            If tvFunctions.HitTest(e.Location).Location = TreeViewHitTestLocations.Label Then
                'Only allow label node to be clicked on
                If e.Node.Level = 0 Then
                    Dim func As LeapFunction = e.Node.Tag

                    CreateAlbeRelFromFunction(func, False, False, LeapValueOps.Equals)
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try


    End Sub

    Private Sub tvFunctions_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tvFunctions.KeyUp
        ' Only function nodes can be deleted with the key. A selected parameter node has Level 1
        ' and is ignored.
        If tvFunctions.SelectedNode IsNot Nothing AndAlso tvFunctions.SelectedNode.Level <= 0 AndAlso e.KeyCode = Keys.Delete Then
            DeleteFunction()
        End If
    End Sub

    ''' <summary>
    ''' Asks ChangeFieldsService which questions and calculations are affected by this function's
    ''' value source, excluding the function itself. A non-empty result means something still
    ''' depends on it, and DeleteFunction refuses on that basis.
    ''' </summary>
    Private Function CheckDependents(ByVal func As LeapFunction) As List(Of IValueSource)
        Dim eval As New ChangeFieldsService()

        Dim valueSources = New List(Of String) From
            {
                String.Format("LEAPFunction/{0}", func.Id)
            }

        Dim askList = GetAskList()

        Dim allValues As List(Of IValueSource) = New List(Of IValueSource)
        allValues.AddRange(askList)
        allValues.AddRange(_LeapFunctionList)

        Dim dependents As List(Of IValueSource) = eval.GetAffectedValueSourcesOnly(allValues, valueSources)

        Return dependents.Where(Function(a) a.Id <> func.Id).ToList()
    End Function

    ''' <summary>
    ''' A right click on a function node shows the full menu, with insert variants that depend on
    ''' the return type. Checkbox insertion is offered only for Checkbox, rich text only for String,
    ''' and IsEmpty/IsNotEmpty for Integer or String. A right click on empty space offers only
    ''' Paste, and only when the clipboard holds data in the LeapFunction format.
    ''' </summary>
    Private Sub tvFunctions_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles tvFunctions.MouseUp
        If e.Button = MouseButtons.Right Then

            Dim p As New Point(e.X, e.Y)

            Dim node As TreeNode = tvFunctions.GetNodeAt(p)
            If node IsNot Nothing Then
                If node.Level = 0 Then
                    menuDelete.Visible = True
                    menuDuplicate.Visible = True
                    menuInsert.Visible = True
                    menuCopy.Visible = True
                    menuPaste.Visible = Clipboard.ContainsData(XmlConverterFactory.LeapFunctionsConfig.ElementName)

                    ' Setting the selection raises BeforeSelect, which can be cancelled from the
                    ' save-changes dialog. The identity check then stops the menu from opening for
                    ' a node that did not become selected.
                    tvFunctions.SelectedNode = node
                    If tvFunctions.SelectedNode IsNot node Then
                        Return
                    End If
                    Dim func As LeapFunction = tvFunctions.SelectedNode.Tag
                    menuInsertCheckbox.Visible = (func.ReturnDataType = DataType.Checkbox)
                    menuInsertRichText.Visible = (func.ReturnDataType = DataType.String)
                    Dim isValidReturnType As Boolean = func.ReturnDataType = DataType.Integer OrElse func.ReturnDataType = DataType.String
                    menuInsertAsIsEmpty.Visible = isValidReturnType
                    menuInsertAsIsNotEmpty.Visible = isValidReturnType
                    tvFunctions.SelectedNode.ContextMenuStrip.Show(sender, p)
                End If
            Else
                If Clipboard.ContainsData(XmlConverterFactory.LeapFunctionsConfig.ElementName) Then
                    menuDelete.Visible = False
                    menuDuplicate.Visible = False
                    menuInsert.Visible = False
                    menuCopy.Visible = False
                    menuInsertCheckbox.Visible = False
                    menuInsertRichText.Visible = False
                    menuInsertAsIsEmpty.Visible = False
                    menuInsertAsIsNotEmpty.Visible = False
                    menuPaste.Visible = True
                    menu.Show(tvFunctions, p)
                End If
            End If
        End If
    End Sub


    Private Sub menuDelete_Click(ByVal sender As Object, e As EventArgs) Handles menuDelete.Click

        DeleteFunction()
    End Sub

    Private Sub menuInsert_Click(ByVal sender As Object, e As EventArgs) Handles menuInsert.Click
        Try
            ' GetSelectedLeapFunctionNode resolves a selected parameter node to its function. The
            ' same applies to the other insert menu handlers below.
            Dim func As LeapFunction = GetSelectedLeapFunctionNode().Tag
            CreateAlbeRelFromFunction(func, False, False, LeapValueOps.Equals)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    Private Sub menuInsertRichText_Click(sender As Object, e As EventArgs) Handles menuInsertRichText.Click
        Try
            Dim func As LeapFunction = GetSelectedLeapFunctionNode().Tag
            CreateAlbeRelFromFunction(func, False, True, LeapValueOps.Equals)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub tvFunctions_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvFunctions.MouseDown
        ' A double click arrives as a MouseDown with Clicks = 2, and it is recorded before the
        ' TreeView raises BeforeExpand.
        dblClick = (e.Button = Windows.Forms.MouseButtons.Left) And (e.Clicks = 2) 'True On Doubleclick , else False
    End Sub

    Private Sub tvFunctions_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvFunctions.BeforeExpand
        If e.Action = TreeViewAction.Expand Then
            ' Only user-initiated expansion (TreeViewAction.Expand) is cancelled. Calls to
            ' node.Expand() from code are unaffected.
            e.Cancel = dblClick
        End If
    End Sub
    Private Sub MenuInsertCheckbox_Click(sender As Object, e As EventArgs) Handles menuInsertCheckbox.Click
        Try
            Dim func As LeapFunction = GetSelectedLeapFunctionNode().Tag
            CreateAlbeRelFromFunction(func, True, False, LeapValueOps.Equals)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub menuInsertAsIsEmpty_Click(sender As Object, e As EventArgs) Handles menuInsertAsIsEmpty.Click
        Try
            Dim func As LeapFunction = GetSelectedLeapFunctionNode().Tag
            CreateAlbeRelFromFunction(func, False, False, LeapValueOps.IsEmpty)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub
    Private Sub menuInsertAsIsNotEmpty_Click(sender As Object, e As EventArgs) Handles menuInsertAsIsNotEmpty.Click
        Try
            Dim func As LeapFunction = GetSelectedLeapFunctionNode().Tag
            CreateAlbeRelFromFunction(func, False, False, LeapValueOps.IsNotEmpty)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub menuCopy_Click(ByVal sender As Object, e As EventArgs) Handles menuCopy.Click
        Try
            ' Copying requires a saved Id. The function is stored as JSON under a custom clipboard
            ' format named by the LeapFunction element name, which is what the paste menu and its
            ' visibility checks look for.
            Dim func As LeapFunction = tvFunctions.SelectedNode.Tag
            If func IsNot Nothing Then
                If String.IsNullOrEmpty(func.Id) Then
                    Throw New BrilaTroException("Please save this calculation before copying it.")
                End If
                Clipboard.SetData(XmlConverterFactory.LeapFunctionsConfig.ElementName, JsonConvert.SerializeObject(func))
            End If
        Catch ex As BrilaTroException
            _logger.Error(ex)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to copy this calculation")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fresh repository and service on each call, so the list reflects the asks stored in
    ''' the document at that moment.
    ''' </summary>
    Private Function GetAskList() As List(Of LeapAsk)

        Dim askRepository As IRepository(Of LeapAsk) = New EntityRepository(Of LeapAsk, WordDocumentDataStore)(XmlConverterFactory.GetXmlConverter(Of LeapAsk)(), New WordDocumentDataStore(_TalveRex.WordDocument))
        Dim askService As LeapAskService = New LeapAskService(askRepository)
        Return CType(askService.GetAsks, List(Of LeapAsk))

    End Function

    ''' <summary>
    ''' Expands the selected function so its parameters show, then shows one warning that combines
    ''' the missing calculations (listed first) with the missing questions. The dictionaries are
    ''' cleared afterwards. A node must be selected, and DuplicateOrPasteFunction guarantees this by
    ''' selecting the new copy before calling.
    ''' </summary>
    Public Sub ShowDependencyErrors()

        Dim node As TreeNode = GetLeapFunctionNode(tvFunctions.SelectedNode)
        If node IsNot Nothing Then
            node.Expand()
        End If


        'Display notification task pane for missing dependencies
        Dim funcErrorMessage As String = BuildMissingDependencyErrorMessage(_MissingFunctions, "calculation")
        Dim askErrorMessage As String = BuildMissingDependencyErrorMessage(_MissingQuestions, "question")
        Dim errorMessage As String
        If Not String.IsNullOrEmpty(funcErrorMessage) Then
            errorMessage = funcErrorMessage & vbCrLf & askErrorMessage
        Else
            errorMessage = askErrorMessage
        End If
        MessageBox.Show(errorMessage & vbCrLf,
    "Missing Dependencies",
    MessageBoxButtons.OK, MessageBoxIcon.Warning)

        _MissingFunctions.Clear()
        _MissingQuestions.Clear()
    End Sub

    ''' <summary>
    ''' Returns an empty string when nothing is missing. One entry gives a single sentence, for
    ''' example {"A": "Q1"} with type "question" gives "Cannot find question 'Q1' referenced by
    ''' 'A'". Two or more entries give a pluralised header such as "Cannot find the following
    ''' calculations", followed by one line per entry.
    ''' </summary>
    Private Function BuildMissingDependencyErrorMessage(ByVal missingDependenciesList As Dictionary(Of String, String), ByVal type As String) As String
        Dim errorMessage As String = String.Empty

        If missingDependenciesList.Count > 0 Then

            'build error message here for missing dependencies
            If missingDependenciesList.Count > 1 Then
                errorMessage = "Cannot find the following " & type & "s" & vbCrLf & vbCrLf
                For Each item As KeyValuePair(Of String, String) In missingDependenciesList
                    errorMessage = errorMessage & $"'{item.Value}' (referenced by '{item.Key}')" & vbCrLf
                Next
            Else
                errorMessage = $"Cannot find {type} '{missingDependenciesList.Values(0)}' referenced by '{missingDependenciesList.Keys(0)}'" & vbCrLf
            End If
        End If

        Return errorMessage
    End Function

#Region "Tree View Drag/Drop"
    ''' <summary>
    ''' Only function nodes can be dragged. The node is selected first, then passed as the drag
    ''' data, which DragEnter checks for by type.
    ''' </summary>
    Private Sub tvFunctions_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs) Handles tvFunctions.ItemDrag
        If DirectCast(e.Item, TreeNode).Level = 0 Then
            tvFunctions.SelectedNode = DirectCast(e.Item, TreeNode)
            DoDragDrop(e.Item, DragDropEffects.Move)
        End If
    End Sub

    Private Sub tvFunctions_DragEnter(sender As Object, e As DragEventArgs) Handles tvFunctions.DragEnter
        e.Effect = If(e.Data.GetDataPresent(GetType(TreeNode)), DragDropEffects.Move, DragDropEffects.None)
    End Sub

    Private Sub tvFunctions_DragOver(sender As Object, e As DragEventArgs) Handles tvFunctions.DragOver
        ' Retrieve the node at the drop location.
        Dim draggedNode As TreeNode = e.Data.GetData(GetType(TreeNode))

        Dim targetPoint As Point = tvFunctions.PointToClient(New Point(e.X, e.Y))
        If targetPoint.Y + 20 > tvFunctions.Height Then 'if mouse is at the 20pixels bottom region at the treeview
            WindowsAPI.SendMessage(tvFunctions.Handle, 277, 1, 0)
        ElseIf targetPoint.Y < 20 Then 'if mouse is at the 20pixels top region at the treeview
            WindowsAPI.SendMessage(tvFunctions.Handle, 277, 0, 0)
        End If

        Dim targetNode As TreeNode = tvFunctions.GetNodeAt(targetPoint)
        'move function only
        If targetNode IsNot Nothing AndAlso targetNode.Level = 0 AndAlso targetNode IsNot draggedNode Then
            ' The midpoint is computed with integer division. For example, Top 40 and Height 17
            ' give Bottom 57 and 17 \ 2 = 8, so the halfway point is 49, and any Y of 49 or more
            ' counts as the bottom half.
            Dim halfwayPoint As Integer = targetNode.Bounds.Bottom - targetNode.Bounds.Height \ 2
            Dim bottomHalf As Boolean = targetPoint.Y >= halfwayPoint

            ' For an expanded function hovered in its lower half, the line is drawn under its last
            ' parameter, so it appears below the whole group.
            If targetNode.IsExpanded And bottomHalf Then
                targetNode = targetNode.LastNode
            End If

            Dim dropDestinationLinePosition As Integer = If(bottomHalf, targetNode.Index + 1, targetNode.Index)

            If _prevDropDestinationLinePosition <> dropDestinationLinePosition Then
                _prevDropDestinationLinePosition = dropDestinationLinePosition
                'clear drop destination indicator lines before drawing the new one.
                Refresh()


                If bottomHalf Then
                    DrawDropDestinationLineOnBottom(targetNode)
                Else
                    DrawDropDestinationLineOnTop(targetNode)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the dragged function to the drop position in the tree and list together, then persists
    ''' the new order and signals a document update. Dropping below every node targets the last
    ''' node. Dropping on a parameter means "after its function".
    ''' </summary>
    Private Sub tvFunctions_DragDrop(sender As Object, e As DragEventArgs) Handles tvFunctions.DragDrop

        ' Retrieve the node at the drop location.
        Dim draggedNode As TreeNode = e.Data.GetData(GetType(TreeNode))

        Dim targetPoint As Point = tvFunctions.PointToClient(New Point(e.X, e.Y))
        Dim targetNode As TreeNode = tvFunctions.GetNodeAt(targetPoint)
        'If item is dropped far from the last node, include it to the last node
        If targetNode Is Nothing AndAlso tvFunctions.Nodes.Count > 1 Then
            targetNode = tvFunctions.Nodes(tvFunctions.Nodes.Count - 1)
        End If

        If targetNode IsNot Nothing AndAlso GetLeapFunctionNode(targetNode) IsNot draggedNode Then
            Dim halfwayPoint As Integer = targetNode.Bounds.Bottom - targetNode.Bounds.Height \ 2
            Dim bottomHalf As Boolean = targetPoint.Y >= halfwayPoint

            'Set flag to true if dropped on the parent node
            If targetNode.Level = 1 Then
                targetNode = targetNode.Parent
                bottomHalf = True
            End If

            tvFunctions.BeginUpdate()

            'Remove the node from its current 
            'location.
            draggedNode.Remove()

            Dim targetIndex = targetNode.Index

            Dim draggedFunction As LeapFunction = draggedNode.Tag

            If bottomHalf Then
                targetIndex += 1
            End If

            'Insert the node in the new location.
            tvFunctions.Nodes.Insert(targetIndex, draggedNode)
            ' The list performs the same remove-then-insert as the tree, so list index i keeps
            ' matching top-level node i.
            _LeapFunctionList.Remove(draggedFunction)
            _LeapFunctionList.Insert(targetIndex, draggedFunction)


            'save sort order in document
            _LeapFunctionService.Save(_LeapFunctionList)

            tvFunctions.EndUpdate()

            tvFunctions.SelectedNode = draggedNode
            _TalveRex.LeapEventsService.SendUpdateDocumentEvent(_TalveRex.WordDocument)
            _TalveRex.RobinHavePendingChanges = True
        Else
            ' With no valid target, a repaint erases any indicator line left by DragOver.
            Me.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Draws the drop indicator along the node's top edge. The line runs from the node icon's left
    ''' side, which is the image width plus 8 pixels left of the label bounds, to 4 pixels short of
    ''' the tree's right edge. A small five-point marker is filled at each end and a 2-pixel black
    ''' line is drawn between them.
    ''' </summary>
    Private Sub DrawDropDestinationLineOnTop(ByVal NodeOver As TreeNode)
        Using Graphix As Graphics = tvFunctions.CreateGraphics()

        Dim tvImagesWidth As Integer = tvFunctions.ImageList.Images(NodeOver.ImageIndex).Size.Width + 8
        Dim leftPos As Integer = NodeOver.Bounds.Left - tvImagesWidth
        Dim rightPos As Integer = tvFunctions.Width - 4

        Dim leftTriangle As Point() = New Point(4) {New Point(leftPos, NodeOver.Bounds.Top - 4),
                                                        New Point(leftPos, NodeOver.Bounds.Top + 4),
                                                        New Point(leftPos + 4, NodeOver.Bounds.Y),
                                                        New Point(leftPos + 4, NodeOver.Bounds.Top - 1),
                                                        New Point(leftPos, NodeOver.Bounds.Top - 5)}

        Dim rightTriangle As Point() = New Point(4) {New Point(rightPos, NodeOver.Bounds.Top - 4),
                                                        New Point(rightPos, NodeOver.Bounds.Top + 4),
                                                        New Point(rightPos - 4, NodeOver.Bounds.Y),
                                                        New Point(rightPos - 4, NodeOver.Bounds.Top - 1),
                                                        New Point(rightPos, NodeOver.Bounds.Top - 5)}

        Graphix.FillPolygon(Brushes.Black, leftTriangle)
        Graphix.FillPolygon(Brushes.Black, rightTriangle)
        Using linePen As New Pen(Color.Black, 2)
            Graphix.DrawLine(linePen, New Point(leftPos, NodeOver.Bounds.Top), New Point(rightPos, NodeOver.Bounds.Top))
        End Using
        End Using
    End Sub

    ''' <summary>
    ''' Same drawing as DrawDropDestinationLineOnTop, but along the node's bottom edge. DragOver
    ''' uses it for bottom-half positions and for an expanded function's last parameter.
    ''' </summary>
    Private Sub DrawDropDestinationLineOnBottom(ByVal NodeOver As TreeNode)
        Using Graphix As Graphics = tvFunctions.CreateGraphics()
        Dim tvImagesWidth As Integer = tvFunctions.ImageList.Images(NodeOver.ImageIndex).Size.Width + 8
        Dim leftPos As Integer = NodeOver.Bounds.Left - tvImagesWidth
        Dim rightPos As Integer = tvFunctions.Width - 4

        Dim leftTriangle As Point() = New Point(4) {New Point(leftPos, NodeOver.Bounds.Bottom - 4),
                                                        New Point(leftPos, NodeOver.Bounds.Bottom + 4),
                                                        New Point(leftPos + 4, NodeOver.Bounds.Bottom),
                                                        New Point(leftPos + 4, NodeOver.Bounds.Bottom - 1),
                                                        New Point(leftPos, NodeOver.Bounds.Bottom - 5)}

        Dim rightTriangle As Point() = New Point(4) {New Point(rightPos, NodeOver.Bounds.Bottom - 4),
                                                        New Point(rightPos, NodeOver.Bounds.Bottom + 4),
                                                        New Point(rightPos - 4, NodeOver.Bounds.Bottom),
                                                        New Point(rightPos - 4, NodeOver.Bounds.Bottom - 1),
                                                        New Point(rightPos, NodeOver.Bounds.Bottom - 5)}

        Graphix.FillPolygon(Brushes.Black, leftTriangle)
        Graphix.FillPolygon(Brushes.Black, rightTriangle)
        Using linePen As New Pen(Color.Black, 2)
            Graphix.DrawLine(linePen, New Point(leftPos, NodeOver.Bounds.Bottom), New Point(rightPos, NodeOver.Bounds.Bottom))
        End Using
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Walks the control tree recursively and hooks the change event of each recognised input type
    ''' to InputControls_OnChange. A recognised control is treated as a leaf, so its own child
    ''' controls are not scanned. Any other container is descended into.
    ''' </summary>
    Private Sub AddOnChangeHandlerToInputControls(ByVal ctrl As Control)

        For Each c As Control In ctrl.Controls
            If TypeOf c Is TextBox Then
                AddHandler c.TextChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf c Is CheckBox Then
                AddHandler DirectCast(c, CheckBox).CheckedChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf c Is RadioButton Then
                AddHandler DirectCast(c, RadioButton).CheckedChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf c Is ListBox Then
                AddHandler DirectCast(c, ListBox).SelectedIndexChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf c Is ComboBox Then
                AddHandler DirectCast(c, ComboBox).SelectedIndexChanged, AddressOf InputControls_OnChange
            ElseIf TypeOf c Is ucMappingValue Then
                AddHandler DirectCast(c, ucMappingValue).ValueChanged, AddressOf InputControls_OnChange
            Else
                If c.Controls.Count > 0 Then
                    AddOnChangeHandlerToInputControls(c)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks the panel modified. Edits to the name or description alone do not require
    ''' recalculation, but any other input does. The flag stays set until Save clears it.
    ''' </summary>
    Private Sub InputControls_OnChange(ByVal sender As Object, ByVal e As EventArgs)
        IsModified = True
        If Not _ChangesRequireRecalculation Then
            Dim ctrl As Control = sender
            If ctrl IsNot txtName AndAlso ctrl IsNot txtDescription Then
                _ChangesRequireRecalculation = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Yes saves and leaves edit mode only if the save succeeded. No discards the changes. Any
    ''' other result, such as closing the dialog, keeps the panel open with its edits.
    ''' </summary>
    Private Async Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click

        If _IsModified Then

            Dim currentFunc As LeapFunction = GetCurrentFunction()
            Dim calcName As String = If(String.IsNullOrWhiteSpace(txtName.Text), "the new calculation", txtName.Text.Trim())
            Dim saveChangesDialog As New fSaveChanges(calcName)
            Dim result As DialogResult = saveChangesDialog.ShowDialog()
            If result = DialogResult.Yes Then
                If Await Save() Then
                    SetToViewMode()
                End If
            ElseIf result = DialogResult.No Then
                DiscardChanges()
            End If
        Else
            SetToViewMode()
        End If
    End Sub

    ''' <summary>
    ''' A new, never-saved function is removed from the tree and list. For an existing function
    ''' nothing is removed: view mode hides the panel, and the next LoadItem reloads it from the
    ''' list entry.
    ''' </summary>
    Public Sub DiscardChanges()
        If IsModified Then
            If String.IsNullOrEmpty(_CurrentItemId) Then
                DiscardNewFunction()
            End If
            IsModified = False
        End If
        SetToViewMode()
    End Sub

    ''' <summary>
    ''' Removes the selected node and the first list entry without an Id, which is how an unsaved
    ''' function is stored. Removing the selected node would otherwise raise selection events that
    ''' try to prompt or load, so they are suppressed.
    ''' </summary>
    Public Sub DiscardNewFunction()
        If String.IsNullOrEmpty(_CurrentItemId) Then
            Try
                _DisableSelectEvent = True
                Dim currentSelectedNode As TreeNode = GetSelectedLeapFunctionNode()
                If currentSelectedNode IsNot Nothing Then
                    currentSelectedNode.Remove()
                End If
            Finally
                _DisableSelectEvent = False
            End Try
            Dim func As LeapFunction = _LeapFunctionList.FirstOrDefault(Function(a) String.IsNullOrEmpty(a.Id))
            If func IsNot Nothing Then
                _LeapFunctionList.Remove(func)
            End If

        End If
    End Sub

    Private Sub EditSelectedNode()
        ' The panel is reloaded only when the selection moves to a different function, so clicking
        ' a parameter of the function already loaded keeps its edits.
        Dim func = GetSelectedLeapFunctionNode().Tag
        If _CurrentItemId <> func.Id Then
            LoadItem(func)
            SetToEditMode()
            HighlightCurrentNode()

        End If

    End Sub

    ''' <summary>
    ''' Builds the starter script for a return type. For Integer it produces "var result = 0;", a
    ''' blank line, "//Your code goes here", a blank line and "return result;". Checkbox uses false,
    ''' Table uses [], and every other type starts with an empty string literal. Callers
    ''' Base64Encode the text before storing it in Code.
    ''' </summary>
    Private Function CreateDefaultCode(ByVal ReturnDataType As ElriZa.Content.Contracts.Models.DataType) As String

        Dim defaultReturn As String
        If ReturnDataType = DataType.Integer Then
            defaultReturn = "0"
        ElseIf ReturnDataType = DataType.Checkbox Then
            defaultReturn = "false"
        ElseIf ReturnDataType = DataType.Table Then
            defaultReturn = "[]"
        Else
            defaultReturn = """"""
        End If

        Dim defaultCode As New StringBuilder()
        defaultCode.AppendLine(String.Format("var result = {0};", defaultReturn))
        defaultCode.AppendLine()
        defaultCode.AppendLine("//Your code goes here")
        defaultCode.AppendLine()
        defaultCode.Append("return result;")

        Return defaultCode.ToString()

    End Function

    Private Sub txtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged
        ' The code editor needs a name, so its button is disabled while the name is blank.
        btnViewCode.Enabled = Not String.IsNullOrWhiteSpace(txtName.Text)
    End Sub

    Public Function GetCurrentFunction() As LeapFunction
        ' VB string equality treats Nothing and an empty string as equal, so a new function with
        ' no Id is still found while _CurrentItemId is empty.
        Return _LeapFunctionList.FirstOrDefault(Function(a) a.Id = _CurrentItemId)
    End Function


    ''' <summary>
    ''' Creates a function named uniquely from "NewCalculation", for example a different name when
    ''' "NewCalculation" already exists, and opens it for editing. It has no Id until Save, and
    ''' IsModified is raised after LoadItem cleared it. That way Cancel or a selection change
    ''' prompts the user and can discard the unsaved entry.
    ''' </summary>
    Private Async Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click


        Try

            If WordContentControls.WordContentControls.CheckContentControlsCompatibility(_TalveRex) Then

                Dim result As Boolean = Await CanChangeCurrentItem()

                If result Then
                    Dim names As List(Of String) = _LeapFunctionList.Select(Function(a) a.Name).ToList()
                    Dim newName = UniqueNaming.MakeNameUnique("NewCalculation", names)

                    Dim func As New LeapFunction With {.Name = newName}

                    AddNewFunctionNode(func)
                    HighlightCurrentNode()
                    LoadItem(func)
                    SetToEditMode()
                    IsModified = True
                    txtName.SelectAll()
                    txtName.Focus()

                End If
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to create new calculation")
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether the panel may move on. With no edits it returns True. Yes returns the
    ''' outcome of Save, No discards a new function and clears the flag before returning True, and
    ''' Cancel returns False. Any other dialog result falls through to True.
    ''' </summary>
    Private Async Function CanChangeCurrentItem() As Task(Of Boolean)
        'Determine if the user needs to for any changes
        If IsModified Then
            Dim currentFunc As LeapFunction = GetCurrentFunction()
            Dim calcName As String = If(String.IsNullOrWhiteSpace(txtName.Text), "the new calculation", txtName.Text.Trim())
            Dim saveChangesDialog As New fSaveChanges(calcName)
            Dim result As DialogResult = saveChangesDialog.ShowDialog()
            If result = DialogResult.Yes Then
                Dim state As Boolean = Await Save()
                Return state
            ElseIf result = DialogResult.No Then
                If String.IsNullOrEmpty(_CurrentItemId) Then
                    DiscardNewFunction()
                End If
                IsModified = False
                Return True
            ElseIf result = DialogResult.Cancel Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True without writing when nothing changed. Otherwise it validates, rejects duplicate
    ''' names, and assigns a new function a Guid Id and default code. It then refreshes the node,
    ''' persists at the selected node's index, renames content-control titles and updates the
    ''' calculation session. Content controls fed by the function are merged only when a non-text
    ''' input changed. Returns False after showing an error.
    ''' </summary>
    Public Async Function Save() As Task(Of Boolean)
        If IsModified = False Then
            Return True
        End If
        Try
            ValidateInputs()

            Dim func As LeapFunction = ExtractFunctionFromInputs()
            If IsAlreadyExists(func) Then
                Throw New ValidationException("Function with the same name already exists")
            End If


            If String.IsNullOrEmpty(func.Id) Then
                func.Id = Guid.NewGuid().ToString()
                ' For a new function, the original name is set to the current name before
                ' UpdateCalculation, so the session sees no rename. _CurrentItemId must follow the
                ' new Id, or GetCurrentFunction would stop finding it.
                _originalName = func.Name
                _CurrentItemId = func.Id
                If String.IsNullOrWhiteSpace(func.Code) Then
                    func.Code = CreateDefaultCode(func.ReturnDataType).Base64Encode()
                End If
            End If


            ' The node is refreshed before persisting, and AddOrUpdate uses the selected node's
            ' index, which matches the list position.
            UpdateFunctionNode()

            _LeapFunctionService.AddOrUpdate(func, tvFunctions.SelectedNode.Index)

            UpdateContentControlsTitle(func)

            '------------------------------------
            ' Begin block to create a single function calculation 
            '
            ' This will allow the calculation to be attached to an ipair
            ' So events (the *** dots) can be tracked for the calculation
            '------------------------------------
            Await _documentCalculationSessionService.UpdateCalculation(func, _originalName)
            '-----------------------------------------

            'If the name was changed before the save, then update the original name now
            _originalName = func.Name

            If _ChangesRequireRecalculation Then
                Dim valueSources = New List(Of String) From
                              {
                                  String.Format("LEAPFunction/{0}", func.Id)
                              }
                Word.MergeDocumentContentControls(_TalveRex, valueSources)

            End If
            ' Both flags are cleared only after every step succeeded. An exception leaves them set
            ' so that the next save retries.
            _ChangesRequireRecalculation = False
            IsModified = False
            _TalveRex.RobinHavePendingChanges = True
            Return True
        Catch ex As ValidationException
            _logger.Error(ex)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to save this calculation")
        End Try
        Return False

    End Function

    ''' <summary>
    ''' After confirmation, refuses to delete when another question or calculation depends on the
    ''' function, naming the first one found. Otherwise it removes the node, the list entry, the
    ''' stored entry and the session calculation (by name), then signals a document update. A
    ''' function node must be selected: the Delete key checks for level 0 and the menu only opens on
    ''' function nodes.
    ''' </summary>
    Private Async Sub DeleteFunction()

        Dim func As LeapFunction = tvFunctions.SelectedNode.Tag
        If func Is Nothing OrElse MessageBox.Show("Are you sure you want to delete this calculation?",
                                         "Delete Calculation",
                                         MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> Windows.Forms.DialogResult.Yes Then
            Exit Sub

        End If

        Try

            Dim dependents As List(Of IValueSource) = CheckDependents(func)
            If dependents.Count > 0 Then
                Dim valueSource As IValueSource = dependents.First()
                Throw New BrilaTroException($"Cannot delete this calculation because the {valueSource.TypeName} '{valueSource.Name}' depends on it.")
            End If

            tvFunctions.SelectedNode.Remove()
            _LeapFunctionList.Remove(func)
            _LeapFunctionService.Remove(func.Id)
            _IsModified = False

            Await _documentCalculationSessionService.RemoveCalculation(func.Name)

            _TalveRex.LeapEventsService.SendUpdateDocumentEvent(_TalveRex.WordDocument)
            _TalveRex.RobinHavePendingChanges = True

            ' The panel is closed only when no functions remain. Otherwise the selection moves to
            ' a neighbouring node and the normal selection events load it.
            If tvFunctions.Nodes.Count = 0 Then
                SetToViewMode()
            End If

        Catch ex As BrilaTroException
            _logger.Error(ex)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to delete this calculation")
        End Try

    End Sub

    ''' <summary>
    ''' Duplicating requires a saved Id. Pending edits are resolved first, and if the user chooses
    ''' to save, func is the same list object and is copied with the saved values.
    ''' </summary>
    Private Async Sub menuDuplicate_Click(ByVal sender As Object, e As EventArgs) Handles menuDuplicate.Click
        Try
            Dim func As LeapFunction = tvFunctions.SelectedNode.Tag


            If func IsNot Nothing Then
                If String.IsNullOrEmpty(func.Id) Then
                    Throw New BrilaTroException("Please save this calculation before duplicating it.")
                End If

                Dim result As Boolean = Await CanChangeCurrentItem()

                If result Then
                    DuplicateFunction(func)
                End If


            End If
        Catch ex As BrilaTroException
            _logger.Error(ex)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to duplicate this calculation")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves pending edits first, then rebuilds the function from the JSON that menuCopy placed
    ''' on the clipboard and pastes it. A matching Id in this document prompts before a copy is
    ''' made.
    ''' </summary>
    Private Async Sub menuPaste_Click(ByVal sender As Object, e As EventArgs) Handles menuPaste.Click
        Try
        Dim result As Boolean = Await CanChangeCurrentItem()
        If result Then
            Dim formatId As String = XmlConverterFactory.LeapFunctionsConfig.ElementName
            If Clipboard.ContainsData(formatId) Then
                Dim func As LeapFunction = JsonConvert.DeserializeObject(Of LeapFunction)(CStr(Clipboard.GetData(formatId)))
                PasteFunction(func)
            End If
        End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to paste this calculation")
        End Try
    End Sub

    Private Async Sub btnViewCode_Click(sender As Object, e As EventArgs) Handles btnViewCode.Click
        Try

        ' An empty string is the default when the value or key is absent, which leads to no
        ' launch.
        Dim edgeWebViewRegKeyOutResult As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}", "pv", "")
        ' Proactively check if the end-user has the Edge WebView runtime installed before attempting to launch the WebView code editor
        ' See Also: https://learn.microsoft.com/en-us/microsoft-edge/webview2/concepts/distribution with links for end-user and developer installations
        If Not String.IsNullOrEmpty(edgeWebViewRegKeyOutResult) Then

            Dim edgeWebViewVersionPieces = edgeWebViewRegKeyOutResult.Split(".")

            If edgeWebViewVersionPieces.Length > 0 Then

                ' Extract the major version (first part at the left)
                Dim edgeWebViewVersion = Convert.ToInt32(edgeWebViewVersionPieces(0))
                If edgeWebViewVersion >= 88 Then  ' supported minimum WebView2 runtime version aka Edge v88 or higher
                    ' Launch the WebView2-based code editor
                    Await launchWebView2CodeEditor()
                Else
                    ' Take no action to launch the WebView2-based code editor for an incompatible WebView2 runtime (i.e., Edge v87 and earlier)
                End If
            End If
        End If
        ' If the Edge WebView2 runtime is not installed, the editor is not launched.
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to open the code editor")
        End Try
    End Sub

    ''' <summary>
    ''' Sends the current function to the WebView2 code editor through MediatR and waits for its
    ''' reply. ExtractFunctionFromInputs first writes the panel values onto the list entry. A blank
    ''' Code gets the default script for the return type. An empty reply leaves all state unchanged.
    ''' Otherwise the returned parameters and code replace the working copies, and the modified and
    ''' recalculation flags are raised only when the response reports changes, so a later Save
    ''' persists them.
    ''' </summary>
    Private Async Function launchWebView2CodeEditor() As Task

        Dim func As LeapFunction = ExtractFunctionFromInputs()
        Dim currentWordDoc As TalveRexument = Nothing

        ' The active document is fetched again here rather than reusing _TalveRex, and an error is
        ' raised if none can be obtained.
        If Word.ReturnActiveDocumentAsTalveRexument(currentWordDoc, True) = LEAPFunctionResult.Failure Then
            Throw New ApplicationException("Cannot retrieve active document")
        End If
        If String.IsNullOrWhiteSpace(func.Code) Then
            func.Code = CreateDefaultCode(func.ReturnDataType).Base64Encode()
        End If

        Dim mediator As IMediator = ServiceLocator.Resolve(Of IMediator)()
        Dim request As New LaunchCodeEditorViewRequest() With {.LEAPFunction = func, .CurrentWordDocument = currentWordDoc.GetTalveRexumentInfo(), .ContentDevelopmentEnabled = My.AutomationSettings.ContentDevelopmentEnabled}

        Dim resultMsg As String = Await mediator.Send(request)
        If Not String.IsNullOrEmpty(resultMsg) Then
            Dim result As LaunchCodeEditorViewResponse = InternalCommunicator.ReadResponse(Of LaunchCodeEditorViewResponse)(resultMsg)
            Dim funcResult As LeapFunction = result.LEAPFunction

            _currentFunctionParameters = funcResult.Parameters
            _currentFunctionCode = funcResult.Code
            If result.IsModified Then
                IsModified = True
                If result.ChangesRequireRecalculation Then
                    _ChangesRequireRecalculation = True
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Before the selection moves to a node of a different function, offers to save or discard the
    ''' pending edits, and cancels the selection change when the user cancels. Parameter nodes are
    ''' resolved to their function, so moving within the same function never prompts.
    ''' </summary>
    Private Async Sub tvFunctions_BeforeSelect(sender As Object, e As TreeViewCancelEventArgs) Handles tvFunctions.BeforeSelect

        If _DisableSelectEvent Then
            Return
        End If

        Dim func As LeapFunction = GetLeapFunctionNode(e.Node).Tag
        If _CurrentItemId <> func.Id Then

            Dim result As Boolean = Await CanChangeCurrentItem()
            If Not result Then

                e.Cancel = True

            End If
        End If


    End Sub

End Class
