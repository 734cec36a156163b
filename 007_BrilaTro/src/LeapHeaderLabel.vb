''' <summary>
''' A WinForms label preset to 11-point Segoe UI in a fixed foreground colour.
''' </summary>
Public Class LeapHeaderLabel
    Inherits Label

    Public Sub New()
        MyBase.New()
        Me.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular)
        Me.ForeColor = System.Drawing.ColorTranslator.FromHtml("#0463ac")

    End Sub


End Class
