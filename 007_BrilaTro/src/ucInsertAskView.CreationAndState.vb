' Sets up the question-editing control and its starting state. The constructor gets the custom XML
' service and a logger. The Load handler styles the buttons, binds a LeapAsk repository to the
' active Word document, reads the header, hides the tab strips, fills the list and enters view
' mode. Setting IsModified keeps a trailing asterisk on the selected tree node in step with
' unsaved changes, and GetUnsavedItem reports that item as a path. HighlightCurrentNode moves the
' bold font from the last tracked node to the new selection.
Option Explicit On

Imports ElriZa
Imports ElriZa.Content
Imports ElriZa.Content.Models
Imports ElriZa.Content.Repository
Imports ElriZa.Services.Logging
Imports BrilaTro.OfficeApplications.Word


Partial Class ucInsertAskView
    Inherits System.Windows.Forms.UserControl

    Private Const DEFAULT_HEADER As String = "Questions"

    Public Sub New()
        InitializeComponent()
        _customXmlService = ElriZa.Services.DI.ServiceLocator.Resolve(Of ICustomXmlService)()
        _logger = LoggerFactory.Create("ucInsertAskView")
    End Sub

    Public Property InsertPaneData() As InsertPaneSettings
        Get
            Return _InsertPaneData
        End Get
        Set(ByVal value As InsertPaneSettings)
            _InsertPaneData = value
        End Set

    End Property

    Private _LeapAskList As New List(Of LeapAsk)
    Private _LeapAskGroupList As New List(Of LeapAskGroup)
    Private _mode As InputMode = InputMode.Edit
    Private _IsModified As Boolean = False
    Private _customXmlService As ICustomXmlService
    Private _ContentControlService As ElriZa.Content.Interop.IContentControlService
    Private _ListUIType As Content.Models.LeapAskUIType = -1
    Private _SingleUIType As Content.Models.LeapAskUIType = -1
    Private _MissingQuestions As New Dictionary(Of String, String)
    Private _MissingFunctions As New Dictionary(Of String, String)
    Private rowIndex As Integer = 0
    Private _DisableSelectEvent As Boolean = False

#Region " Properties"
    ''' <summary>
    ''' Going through this property rather than the field is what adds or removes the asterisk
    ''' marker on the selected node.
    ''' </summary>
    Private Property IsModified As Boolean
        Get
            Return _IsModified
        End Get
        Set(value As Boolean)
            _IsModified = value
            SetTreeNodeText(_IsModified)
        End Set
    End Property

    Public Function GetUnsavedItem() As String
        If IsModified Then
            Dim node = GetCurrentItem()
            If node IsNot Nothing Then
                ' Any node that is not a Question is cast to LeapAskGroup, so a question named
                ' Client gives "Question/Client" and a group named Client gives
                ' "QuestionGroup/Client".
                If node.Type = QuestionNodeTypes.Question Then
                    Dim questionData = CType(node.Item, LeapAsk)
                    Return String.Format("Question/{0}", questionData.Name)
                Else
                    Dim questionGroupData = CType(node.Item, LeapAskGroup)
                    Return String.Format("QuestionGroup/{0}", questionGroupData.Name)
                End If
            End If
        End If
        ' An empty string means no pending change: nothing is modified, or there is no current
        ' item.
        Return String.Empty
    End Function


    Private Sub SetTreeNodeText(isModified As Boolean)
        If tvAsks.SelectedNode IsNot Nothing Then
            If isModified Then
                ' This check keeps repeated modifications from stacking asterisks, so "Client*"
                ' stays "Client*".
                If Not tvAsks.SelectedNode.Text.EndsWith("*") Then
                    tvAsks.SelectedNode.Text = tvAsks.SelectedNode.Text & "*"
                End If
            Else
                If tvAsks.SelectedNode.Text.EndsWith("*") Then
                    ' TrimEnd strips every trailing asterisk, so "Client**" becomes "Client".
                    tvAsks.SelectedNode.Text = tvAsks.SelectedNode.Text.TrimEnd("*"c)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Flat buttons with a fixed item size of 0 by 1 pixels collapse the tab strip, which leaves
    ''' page changes to code.
    ''' </summary>
    Private Sub HideTabHeaders(tab As TabControl)
        tab.Appearance = TabAppearance.FlatButtons
        tab.ItemSize = New Size(0, 1)
        tab.SizeMode = TabSizeMode.Fixed
    End Sub
   
#End Region

#Region " Private"

    Private Sub HighlightCurrentNode()
        ' The previous node goes back to regular first, so that at most one node is bold.
        If (_currentNode IsNot Nothing) Then
            _currentNode.NodeFont = New Font(tvAsks.Font, FontStyle.Regular)
        End If

        If (Me.tvAsks.SelectedNode IsNot Nothing) Then
            _currentNode = tvAsks.SelectedNode
            _currentNode.NodeFont = New Font(tvAsks.Font, FontStyle.Bold)
            ' Reassigning the same text makes the tree measure the node again after its font turns
            ' bold.
            Me._currentNode.Text = Me._currentNode.Text
            Me._currentNode.EnsureVisible()
        End If
    End Sub

#End Region

    Private Sub ucInsertAskView_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ThemeColor.SetPrimaryButtonColor(Me.cmdSave)
        ThemeColor.SetSecondaryButtonColor(cmdCancel)
        ThemeColor.SetSecondaryButtonColor(sbNew)
        ThemeColor.SetSecondaryButtonColor(cmdEditHeader)
        ThemeColor.SetSecondaryButtonColor(cmdCancelEditHeader)
        ThemeColor.SetSecondaryButtonColor(cmdAddParameter)

        ' If no active document can be obtained, the handler returns before the services, header
        ' and list are set up.
        If Word.ReturnActiveDocumentAsTalveRexument(_TalveRex, True) = LEAPFunctionResult.Failure Then Exit Sub
        Dim _LeapAskRepo = New EntityRepository(Of LeapAsk, WordDocumentDataStore)(XmlConverterFactory.GetXmlConverter(Of LeapAsk)(), New WordDocumentDataStore(_TalveRex.WordDocument))
        _LeapAskService = New LeapAskService(_LeapAskRepo)
        _ContentControlService = New ElriZa.Content.Interop.ContentControlService()
        _headerText = _LeapAskService.GetHeader()

        HideTabHeaders(tabAnswerType)
        HideTabHeaders(tabDefaultText)
        HideTabHeaders(tabSourceList)
        HideTabHeaders(tabDefaultCheckboxState)


        ' A blank or whitespace-only stored header falls back to "Questions".
        If String.IsNullOrWhiteSpace(_headerText) Then Me._headerText = DEFAULT_HEADER

        txtHeader.Text = Me._headerText
        PopulateList()
        SetToViewMode()
    End Sub

End Class
