' A button that opens its attached context menu when the click lands on the down-arrow image at
' its right edge, and raises the normal Click event otherwise. The constructor places that image
' top-right after the text.
Imports System.Windows.Forms.Design

Public Class SplitButton
    Inherits Button


    Private _SplitMenuStrip As ContextMenuStrip
    Public Property SplitMenuStrip() As ContextMenuStrip
        Get
            Return _SplitMenuStrip
        End Get
        Set(ByVal value As ContextMenuStrip)
            _SplitMenuStrip = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        Me.ImageAlign = ContentAlignment.TopRight
        Me.Image = My.Resources.SplitButton_DownArrow
        Me.TextImageRelation = TextImageRelation.TextBeforeImage
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        Dim pre As Point = Me.PointToClient(New Point(MousePosition.X, MousePosition.Y))
        ' The cursor is converted to client coordinates. For example, with a 100-pixel-wide button
        ' and a 16-pixel image, X of 84 or more opens the menu.
        If pre.X >= Size.Width - Me.Image.Width Then ShowMenuUnderControl() Else MyBase.OnClick(e)
    End Sub
    Private Sub ShowMenuUnderControl()

        ' The menu opens at the button's bottom-left corner and extends down and right.
        SplitMenuStrip.Show(Me, New Point(0, Me.Height), ToolStripDropDownDirection.BelowRight)
    End Sub

End Class
