' Draws list view cells in a shared semibold 9-point font. It also adds a 2-pixel light gray rule
' along each cell's bottom edge, on top of the background the base renderer paints first.
Imports BrightIdeasSoftware
Imports System.Drawing.Drawing2D

Public Class LeapMatterDefaultColumnRenderer
    Inherits BaseRenderer

    Private Shared ReadOnly cellFont As New Font("Segoe UI Semibold", 9)

    Public Overrides Sub ConfigureSubItem(ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs, ByVal cellBounds As Rectangle, ByVal model As Object)
        ' The font is assigned before the base call so that the base configuration of this
        ' sub-item picks it up.
        e.SubItem.Font = cellFont
        MyBase.ConfigureSubItem(e, cellBounds, model)
    End Sub

#Region "Drawing"

    ''' <summary>
    ''' The name says it all!
    ''' </summary>
    Protected Overrides Sub DrawBackground(ByVal g As Graphics, ByVal r As Rectangle)
        MyBase.DrawBackground(g, r)

        Using linePen As New Pen(Color.FromArgb(221, 221, 221), 2)
            g.DrawLine(linePen, New Point(r.Left, r.Bottom), New Point(r.Right, r.Bottom))
        End Using
    End Sub

#End Region

End Class
