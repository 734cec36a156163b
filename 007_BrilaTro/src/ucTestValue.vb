' Shows one test value either as a True/False radio pair or as text, with DataType choosing which
' of two header-less tab pages is visible. The pencil button or a double-click starts editing and
' records the current value. The checkmark then saves and raises ValueChanged only if the value
' differs, and Cancel restores the recorded value. Assigning Value from code raises no event.
Imports ElriZa.Content.Contracts.Models
Imports System.ComponentModel

Public Class ucTestValue
    Private _EditMode As Boolean = False
    Private _value As String = String.Empty
    Private _oldValue As String = String.Empty
    Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' In Boolean mode the getter returns only the lower-case text "true" or "false", taken from
    ''' rbTrue.
    ''' </summary>
    Public Property Value() As String
        Get
            If _dataType = DataType.Boolean Then
                Value = rbTrue.Checked.ToString.ToLower
            Else
                Value = txtTextValue.Text
            End If
        End Get
        Set(ByVal value As String)
            If Me.Value = value Then
                Exit Property
            Else
                SetValue(value)
            End If

        End Set
    End Property


    Private _dataType As DataType = DataType.String
    <CategoryAttribute("Behavior"), _
    DescriptionAttribute("Set data type of test value")> _
    Public Property DataType() As DataType
        Get
            Return _dataType
        End Get
        Set(value As DataType)
            If _dataType = value Then
                Exit Property
            End If
            _dataType = value
            ' Only the visible page changes; the existing text and radio values stay as they were
            ' and are not converted.
            If value = ElriZa.Content.Contracts.Models.DataType.Boolean Then
                Me.tcDataType.SelectedTab = Me.tpBoolean
            Else
                Me.tcDataType.SelectedTab = Me.tpTextOrNumber
            End If
        End Set
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        'Code to hide the tab headers
        HideTabHeaders(tcDataType)

    End Sub

    Private Sub HideTabHeaders(ByVal tab As TabControl)
        tab.Appearance = TabAppearance.FlatButtons
        ' A one-pixel fixed item size with flat buttons collapses the tab strip, so the pages act
        ' as stacked panels switched only in code.
        tab.ItemSize = New Size(0, 1)
        tab.SizeMode = TabSizeMode.Fixed
    End Sub

    Private Sub cmdEditHeader_Click(sender As Object, e As EventArgs) Handles cmdEditOrSave.Click
        If _EditMode = True Then
            If _oldValue <> Me.Value Then
                RaiseEvent ValueChanged(Me, e)
            End If
            DisableEdit()
        Else
            EnableEdit()
        End If
    End Sub

    Private Sub cmdCancelEdit_Click(sender As Object, e As EventArgs) Handles cmdCancelEdit.Click
        SetValue(_oldValue)
        DisableEdit()
    End Sub


    Private Sub EnableEdit()
        txtTextValue.ReadOnly = False
        rbTrue.Enabled = True
        rbFalse.Enabled = True
        cmdEditOrSave.Image = My.Resources.checkmark
        ' The button moves left by its own width to make room for Cancel, and DisableEdit moves it
        ' back by the same amount. The two calls must therefore alternate, or the button drifts;
        ' the _EditMode checks keep them paired.
        cmdEditOrSave.Location = New Point(cmdEditOrSave.Location.X - cmdEditOrSave.Width, cmdEditOrSave.Location.Y)
        cmdCancelEdit.Visible = True
        If _dataType <> DataType.Boolean Then
            txtTextValue.Focus()
        End If

        _oldValue = Value
        _EditMode = True
    End Sub

    Private Sub DisableEdit()
        cmdCancelEdit.Visible = False
        cmdEditOrSave.Image = My.Resources.pencil
        cmdEditOrSave.Location = New Point(cmdEditOrSave.Location.X + cmdEditOrSave.Width, cmdEditOrSave.Location.Y)
        txtTextValue.ReadOnly = True
        rbTrue.Enabled = False
        rbFalse.Enabled = False
        _EditMode = False

    End Sub

    Private Sub SetValue(ByVal testValue As String)
        If _dataType = DataType.Boolean Then
            ' Only the exact lower-case "true" checks rbTrue; any other text, such as "True" or an
            ' empty string, selects False.
            If testValue = "true" Then
                rbTrue.Checked = True
            Else
                rbFalse.Checked = True
            End If
        Else
            txtTextValue.Text = testValue
        End If
    End Sub

    Private Sub ucTestValue_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles MyClass.MouseDoubleClick
        If _EditMode = False Then EnableEdit()
    End Sub

    Private Sub txtTextValue_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles txtTextValue.MouseDoubleClick
        If _EditMode = False Then EnableEdit()
    End Sub
End Class
