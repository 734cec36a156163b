''' <summary>
''' A panel with a one-pixel border in BorderColor, used to frame the lists of the dialogs.
''' </summary>
Public Class LeapPanel
    Inherits Panel

    Private _BorderColor As Color = Color.Silver

    Public Property BorderColor As Color
        Get
            Return _BorderColor
        End Get
        Set(value As Color)
            _BorderColor = value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        Padding = New Padding(1)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using oPen As New Pen(_BorderColor)
            e.Graphics.DrawRectangle(oPen, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub

End Class
