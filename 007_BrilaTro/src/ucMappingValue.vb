' A user control that shows one mapping value. It shows a label with the value's display name or a
' fixed placeholder, an icon picked from an image list by the mapping type, and an optional edit
' button. Assigning Value or CanEdit redraws the control through Display, and Value also raises
' ValueChanged. The control never changes the value itself: the button only raises EditMapping for
' the host to handle.
Imports System.ComponentModel
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Content.Models

Public Class ucMappingValue
    Private Const NO_MAPPING As String = "No Data Source"

    ''' <summary>
    ''' Starts as an empty None mapping rather than Nothing, so the first Display shows the
    ''' placeholder and the first icon.
    ''' </summary>
    Private _value As New LeapValue() With {.MappingType = MappingType.None}
    Private _CanEdit As Boolean = True

    <Description("Set whether mapping value can be change"), Category("Behavior")>
    Public WriteOnly Property CanEdit As Boolean
        Set(value As Boolean)
            ' An unchanged flag returns early, so no redraw happens.
            If value = _CanEdit Then Return
            _CanEdit = value
            Display()
        End Set
    End Property

    Public Property Value As LeapValue
        Get
            Return _value
        End Get
        Set(value As LeapValue)
            ' Nothing is replaced by an empty None mapping, so _value is never Nothing and the
            ' Equals call below always has a target.
            If value Is Nothing Then
                value = New LeapValue() With {.MappingType = MappingType.None}
            End If

            ' A value that Equals the current one returns before the redraw, so ValueChanged is
            ' not raised again.
            If _value.Equals(value) Then Return
            _value = value
            Display()
            RaiseEvent ValueChanged(Me, New EventArgs())
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
        ThemeColor.SetSecondaryButtonColor(btnEdit)
        Display()
    End Sub

    Public Sub Display()
        Dim index As Integer = 0
        If _value IsNot Nothing AndAlso _value.MappingType <> MappingType.None Then
            ' The icon index is the type's position among the enum's values in the order GetValues
            ' returns them, for example 2 for the third value. None keeps index 0, so the image
            ' list needs one image per enum value in that order.
            index = Array.IndexOf([Enum].GetValues(_value.MappingType.GetType()), _value.MappingType)
            lblName.Text = _value.DisplayName
        Else
            lblName.Text = NO_MAPPING
        End If

        btnEdit.Visible = _CanEdit
        picType.Image = imgMappingTypes.Images(index)
    End Sub

    Public Event EditMapping(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        RaiseEvent EditMapping(Me, e)
    End Sub
End Class
