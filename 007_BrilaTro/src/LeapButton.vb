' Defines a WinForms button whose look is chosen by assigning its type property. Ok gives a dark
' filled flat style with white text. Any other value gives a white flat style with a dark gray
' one-pixel border. The constructor fixes the font at 10-point Segoe UI.
Imports System.ComponentModel

Public Class LeapButton
    Inherits Button


    Public Enum ButtonType
        Ok = 0
        Cancel = 1
    End Enum

    ''' <summary>
    ''' Starts as Ok (0), but colours are applied only in the setter, so a button keeps the default
    ''' look until the property is assigned.
    ''' </summary>
    Private _leapButtonType As ButtonType

    <Category("Custom Properties")>
    <DescriptionAttribute("Button Type. Each type has its own style.")>
    Public Property LeapButtonType As ButtonType
        Get
            Return _leapButtonType
        End Get
        Set(value As ButtonType)
            _leapButtonType = value

            ' Cancel falls into Case Else, together with any other value.
            Select Case _leapButtonType

                ' This branch leaves FlatAppearance untouched, so a border set by an earlier
                ' non-Ok assignment stays when switching back to Ok.
                Case ButtonType.Ok

                    Me.BackColor = System.Drawing.ColorTranslator.FromHtml("#1e365e")
                    Me.ForeColor = System.Drawing.Color.White
                    Me.FlatStyle = FlatStyle.Flat

                Case Else

                    Me.FlatStyle = FlatStyle.Flat
                    Me.BackColor = System.Drawing.ColorTranslator.FromHtml("#ffffff")
                    Me.ForeColor = System.Drawing.ColorTranslator.FromHtml("#004876")
                    Me.FlatAppearance.BorderColor = System.Drawing.Color.DarkGray
                    Me.FlatAppearance.BorderSize = 1

            End Select

        End Set
    End Property

    Public Sub New()
        Me.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular)

    End Sub

    Private Sub LeapButton_ControlAdded(sender As Object, e As ControlEventArgs) Handles Me.ControlAdded


    End Sub
End Class
