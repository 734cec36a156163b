' Declares a Windows Forms user control's child controls, held WithEvents so handlers can bind to
' them, and its per-instance state: a logger, pane settings, a service reference, the current tree
' node and item details, and drag-and-drop tracking values. Dispose releases the designer's
' components container and then hands off to the base control.
Imports Newtonsoft.Json
Imports ElriZa.Content
Imports ElriZa.Content.Models
Imports ElriZa.Services.Logging
Imports ElriZa

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class ucInsertAskView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes MyBase.Dispose run even if disposing the container throws, so the
        ' control's own resources are still released.
        Try
            ' Managed components are released only on an explicit Dispose, not on the finalizer
            ' path where disposing is False; the Nothing check covers a control whose container
            ' was never created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents attaches methods declared with Handles on these fields each time a field is
    ''' assigned, and detaches them from the instance it replaces.
    ''' </summary>
    Friend WithEvents rbHidden As RadioButton
    Friend WithEvents rbDisabled As RadioButton
    Friend WithEvents cboUIControlType As ComboBox
    Friend WithEvents Label8 As Label
    Friend WithEvents rbList As RadioButton
    Friend WithEvents rbSingle As RadioButton
    Friend WithEvents tpCheckbox As TabPage
    Friend WithEvents rbDeafultTextFromField As RadioButton
    Friend WithEvents rbStaticDefaultText As RadioButton
    Friend WithEvents tabSourceList As TabControl
    Friend WithEvents tpListFromField As TabPage
    Friend WithEvents tpStaticList As TabPage
    Friend WithEvents Label9 As Label
    Friend WithEvents mapOptionsMapping As ucMappingValue
    Friend WithEvents Label10 As Label
    Friend WithEvents rbListFromField As RadioButton
    Friend WithEvents rbStaticList As RadioButton
    Friend WithEvents Label12 As Label
    Friend WithEvents pnlAnswerType As Panel
    Friend WithEvents pnlDefaultText As Panel
    Friend WithEvents pnlSourceListType As Panel
    Friend WithEvents menuInsertAsCheckbox As ToolStripMenuItem
    Friend WithEvents menuChoices As ContextMenuStrip
    Friend WithEvents tsDeleteOption As ToolStripMenuItem
    Friend WithEvents tsMoveChoiceUp As ToolStripMenuItem
    Friend WithEvents tsMoveChoiceDown As ToolStripMenuItem
    Friend WithEvents chkConditionValueNotEmpty As CheckBox
    Friend WithEvents menuInsertAsIsEmpty As ToolStripMenuItem
    Friend WithEvents menuInsertAsIsNotEmpty As ToolStripMenuItem
    Friend WithEvents sbNew As SplitButton
    Friend WithEvents menuNew As ContextMenuStrip
    Friend WithEvents tsNewQuestion As ToolStripMenuItem
    Friend WithEvents tsNewGroup As ToolStripMenuItem
    Friend WithEvents tabDefaultCheckboxState As TabControl
    Friend WithEvents tpStaticDefaultState As TabPage
    Friend WithEvents tpFromFieldDefaultState As TabPage
    Friend WithEvents Panel1 As Panel
    Friend WithEvents rbStaticDefaultState As RadioButton
    Friend WithEvents rbFromFieldDefaultState As RadioButton
    Friend WithEvents mapDefaultStateMapping As ucMappingValue
    Friend WithEvents Label13 As Label
    Friend WithEvents rbChecked As RadioButton
    Friend WithEvents rbUnchecked As RadioButton

    Private Const TITLE As String = "Insert Question"

    ''' <summary>
    ''' Being ReadOnly, it can be set only in its declaration or a constructor, and it then stays
    ''' fixed for the control's lifetime.
    ''' </summary>
    Private ReadOnly _logger As ILogger
    Private _InsertPaneData As InsertPaneSettings

    Private _LeapAskService As ILeapAskService
    Private _TalveRex As TalveRexument

    ''' <summary>
    ''' Until assigned, the node and string fields hold Nothing and the Integer holds 0, so code
    ''' reading them must allow for those values.
    ''' </summary>
    Private _currentNode As TreeNode
    Private _previousItemPosition As Integer
    Private _CurrentItemId As String
    Private _CurrentItemType As String
    Private _headerText As String

    Private _originalName As String

    ''' <summary>
    ''' Holds 0.0 until a value is stored.
    ''' </summary>
    Private _prevDropDestinationLinePosition As Double
    Private _DragDropMoveLocationMode As DragDropLocationMode

End Class
