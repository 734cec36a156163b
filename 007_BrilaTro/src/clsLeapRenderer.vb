' Three ObjectListView cell renderers follow one pattern. ConfigureSubItem sets a semibold font on
' the sub-item before the base configuration runs, and DrawBackground lets the base paint the
' cell, then adds a 2-pixel light gray rule along its bottom edge. The number column only makes
' its text bold. The staff column paints a dark gray disc centred in the cell and draws its text
' in white. The status column paints a pill shape, outlined and white for three exact status
' strings and light gray otherwise, and makes those same three strings blue so text colour and
' pill style agree.
Imports BrightIdeasSoftware

Public Class LeapMatterNumColumnRenderer
    Inherits BaseRenderer

    Public Overrides Sub ConfigureSubItem(ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs, ByVal cellBounds As Rectangle, ByVal model As Object)
        ' Bold on top of the semibold face sets number cells apart from the other columns.
        e.SubItem.Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)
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

Public Class LeapMatterStaffColumnRenderer
    Inherits BaseRenderer

    Public Overrides Sub ConfigureSubItem(ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs, ByVal cellBounds As Rectangle, ByVal model As Object)
        e.SubItem.Font = New Font("Segoe UI Semibold", 9)
        MyBase.ConfigureSubItem(e, cellBounds, model)
    End Sub

    ''' <summary>
    ''' White text stays readable over the dark gray disc that DrawCircle paints behind it.
    ''' </summary>
    Public Overrides Function GetForegroundColor() As System.Drawing.Color
        Return Color.White
    End Function

#Region "Drawing"

    ''' <summary>
    ''' The name says it all!
    ''' </summary>
    Protected Overrides Sub DrawBackground(ByVal g As Graphics, ByVal r As Rectangle)
        MyBase.DrawBackground(g, r)

        Using linePen As New Pen(Color.FromArgb(221, 221, 221), 2)
            g.DrawLine(linePen, New Point(r.Left, r.Bottom), New Point(r.Right, r.Bottom))
        End Using

        ' Insets the disc 6 pixels from each cell edge, so its diameter is the cell height minus
        ' 12.
        Dim padding As Integer = 6
        DrawCircle(g, r, padding)

    End Sub

    ''' <summary>
    ''' Does exactly what it says!
    ''' </summary>
    Private Function DrawLine(ByVal g As Graphics, ByVal r As Rectangle)

        Dim myPen As New Pen(Color.LightGray)
        Dim p1 As New Point(r.X, r.Y + r.Height)
        Dim p2 As New Point(r.X + r.Width, r.Y + r.Height)

        g.DrawLine(myPen, p1, p2)

    End Function

    Private Function DrawCircle(ByVal g As Graphics, ByVal r As Rectangle, ByVal padding As Integer)

        ' Shrinks the rectangle by padding on each side; for example, a 100x30 cell at (0,0) with
        ' padding 6 becomes (6,6,88,18).
        r = New Rectangle(r.X + padding, r.Y + padding, r.Width - padding * 2, r.Height - padding * 2)
        Dim myPen As New Pen(Color.Black)
        Dim myBrush As New SolidBrush(Color.DarkGray)

        Dim diameter As Integer = r.Height
        ' Centres the disc horizontally. In the 88x18 example, xstart = 44 + 6 - 9 = 41, and the
        ' box lands at (40,5) after the one-pixel shift up and left on the next line.
        Dim xstart As Integer = r.Width / 2 + r.X - diameter / 2

        Dim topCorner As New Point(xstart - 1, r.Y - 1)
        Dim box As New Rectangle() With {.Height = diameter, .Width = diameter, .Location = topCorner}

        g.FillEllipse(myBrush, box)
        myPen.Dispose()
        myBrush.Dispose()

    End Function

#End Region

End Class

Public Class LeapMatterStatusColumnRenderer
    Inherits BaseRenderer

    Public Overrides Sub ConfigureSubItem(ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs, ByVal cellBounds As Rectangle, ByVal model As Object)
        e.SubItem.Font = New Font("Segoe UI Semibold", 9)
        MyBase.ConfigureSubItem(e, cellBounds, model)
    End Sub

    Public Overrides Function GetForegroundColor() As System.Drawing.Color
        Dim textColor As Color

        ' Only these three exact strings, including the leading circle glyph, get blue text.
        ' DrawMyBackground repeats the same test to choose the outlined pill, so both tests must
        ' change together.
        If Me.GetText = "◯ (APPLICATION FILED)" Or Me.GetText = "◯ (COMPLETE)" Or Me.GetText = "◯ (CONDITIONAL)" Then
            textColor = Color.FromArgb(99, 159, 203)
        Else
            textColor = Color.Black

        End If

        Return textColor

    End Function

#Region "Drawing"

    ''' <summary>
    ''' The name says it all!
    ''' </summary>
    Protected Overrides Sub DrawBackground(ByVal g As Graphics, ByVal r As Rectangle)
        MyBase.DrawBackground(g, r)

        Using linePen As New Pen(Color.FromArgb(221, 221, 221), 2)
            g.DrawLine(linePen, New Point(r.Left, r.Bottom), New Point(r.Right, r.Bottom))
        End Using

        Dim padding As Integer = 6
        Me.DrawMyBackground(g, r, padding)

    End Sub

    ''' <summary>
    ''' Does exactly what it says!
    ''' </summary>
    Private Function DrawMyBackground(ByVal g As Graphics, ByVal r As Rectangle, ByVal padding As Integer)

        r = New Rectangle(r.X + padding, r.Y + padding, r.Width - padding * 2, r.Height - padding * 2)

        ' The pill is two circles of diameter r.Height, centred at the quarter and three-quarter
        ' points and joined by box3. For a 100x30 cell with padding 6, the circles start at x 19
        ' and 63 and box3 spans 28 to 72, so its ends meet the circle centres.
        Dim topCorner1 As New Point((r.Width * 0.25) - (r.Height / 2) + r.X, r.Y)
        Dim topCorner2 As New Point((r.Width * 0.75) - (r.Height / 2) + r.X, r.Y)

        Dim topCorner3 As New Point((r.Width * 0.25) + r.X, r.Y)

        Dim box1 As New Rectangle() With {.Height = r.Height, .Width = r.Height, .Location = topCorner1}
        Dim box2 As New Rectangle() With {.Height = r.Height, .Width = r.Height, .Location = topCorner2}
        Dim box3 As New Rectangle() With {.Height = r.Height, .Width = r.Width * 0.5, .Location = topCorner3}

        Dim myBrush As New SolidBrush(Color.FromArgb(232, 232, 232))


        If Me.GetText = "◯ (APPLICATION FILED)" Or Me.GetText = "◯ (COMPLETE)" Or Me.GetText = "◯ (CONDITIONAL)" Then
            Dim myPen As New Pen(Color.FromArgb(232, 232, 232), 3)

            ' The outlines are stroked before the white fills. The fills then cover their inner
            ' halves and the circle arcs inside box3, leaving one continuous outline around the
            ' pill.
            g.DrawEllipse(myPen, box1)
            g.DrawEllipse(myPen, box2)

            myBrush.Color = Color.White
            g.FillEllipse(myBrush, box1)
            g.FillEllipse(myBrush, box2)

            ' Only the top and bottom edges are stroked, because box3's left and right sides lie
            ' inside the circles.
            g.DrawLine(myPen, box3.Left, box3.Top, box3.Right, box3.Top)
            g.DrawLine(myPen, box3.Left, box3.Bottom, box3.Right, box3.Bottom)
            g.FillRectangle(myBrush, box3)
            myPen.Dispose()
        Else
            ' Every other status gets the same shape as a flat light gray fill with no outline.
            g.FillEllipse(myBrush, box1)
            g.FillEllipse(myBrush, box2)

            g.FillRectangle(myBrush, box3)
        End If
        myBrush.Dispose()


    End Function

#End Region

End Class
