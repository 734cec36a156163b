' A WinForms user control that shows one function parameter's data type and name next to a
' test-value box, and passes user actions to its host as events. Setting Value refreshes the
' labels and raises ValueChanged. The edit button, delete button, test-value typing and a click on
' the name each raise their own event with the control as sender, so the container does all the
' handling.
Imports ElriZa.Content.Models

Public Class ucFunctionParameter
    Inherits System.Windows.Forms.UserControl

    Public Event EditParameter(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event ValueChanged(sender As Object, e As EventArgs)
    Public Event DeleteParameter(sender As Object, e As EventArgs)
    Public Event ParameterDoubleClick(sender As Object, e As EventArgs)
    Public Event TestValueChanged(sender As Object, e As EventArgs)

    Private _Value As ElriZa.Content.Models.LeapFunctionParameter
    Public Property Value() As ElriZa.Content.Models.LeapFunctionParameter
        Get
            Return _Value
        End Get
        Set(value As ElriZa.Content.Models.LeapFunctionParameter)
            ' Nothing is ignored, so _Value keeps its previous parameter. An equal value also
            ' skips the redraw and the event.
            If Not value Is Nothing Then
                If _Value Is Nothing OrElse Not _Value.Equals(value) Then
                    _Value = value
                    Display()
                    RaiseEvent ValueChanged(Me, New EventArgs)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Display reads _Value directly, so calling it before Value is assigned throws a null
    ''' reference.
    ''' </summary>
    Public Sub Display()
        lblDataType.Text = _Value.DataType.GetDescription
        lblParameterName.Text = _Value.Name
        parameterTooltip.SetToolTip(lblParameterName, "Click to insert into the code")
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        RaiseEvent EditParameter(Me, e)
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        RaiseEvent DeleteParameter(Me, e)
    End Sub

    Private Sub ucFunctionParameter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        parameterTooltip.SetToolTip(txtTestValue, "Test value to use when running the code.")
        parameterTooltip.SetToolTip(lblTestValue, "Test value to use when running the code.")
    End Sub

    Private Sub txtTestValue_TextChanged(sender As Object, e As EventArgs) Handles txtTestValue.TextChanged
        RaiseEvent TestValueChanged(Me, e)
    End Sub

    ''' <summary>
    ''' A single mouse click on the name label raises this event, as the tooltip says.
    ''' </summary>
    Private Sub pnlParameter_Click(sender As Object, e As EventArgs) Handles lblParameterName.MouseClick
        RaiseEvent ParameterDoubleClick(Me, e)
    End Sub

    Public Sub New()

        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The buttons exist only after InitializeComponent, so theming must come after it.
        ThemeColor.SetSecondaryButtonColor(btnEdit)
        ThemeColor.SetSecondaryButtonColor(btnDelete)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
