' Edits a clone of a function parameter in a modal WinForms dialog: its name, its data type and a
' default value picked through an embedded mapping control. On load the mapping control receives
' the pane settings and the excluded mapping, the data type list is filled, and then the
' parameter's current values are shown. Events from the mapping control keep the name (while
' auto-generation is checked) and the data type in step with the chosen mapping. OK validates the
' input and writes it back into Value before closing. Any error is logged and shown, and the
' dialog stays open.
Imports System.ComponentModel.DataAnnotations
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Content.Models
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Imports ElriZa.Content.Interop.Models

Public Class fParameter
    Private ReadOnly _logger As ILogger
    Private _initializationData As InsertPaneSettings

    Public Sub New(initData As InsertPaneSettings, param As LeapFunctionParameter)

        ' This call is required by the designer.
        InitializeComponent()
        _logger = LoggerFactory.Create(Of fParameter)()
        ' Add any initialization after the InitializeComponent() call.
        _initializationData = initData
        ' Value is a clone, so property changes made here never touch the param object itself, and
        ' Cancel leaves it as it was. Callers read the result from Value after OK.
        Me.Value = DirectCast(param.Clone(), LeapFunctionParameter)
    End Sub

    Property Value As LeapFunctionParameter

    ''' <summary>
    ''' This is read only in the Load handler, so it must be set before the form is shown.
    ''' </summary>
    Property ExcludedMapping As LeapValue = Nothing

    Private Sub fDefaultMapping_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ThemeColor.SetPrimaryButtonColor(btnOK)
        ThemeColor.SetSecondaryButtonColor(btnCancel)

        UcMapping1.DefaultJsPathTable = _initializationData.DefaultJsPathTable
        UcMapping1.DefaultJsPathTableFileOrder = _initializationData.DefaultJsPathTableFileOrder

        UcMapping1.ExcludedMapping = Me.ExcludedMapping

        UcMapping1.InitializeUserControl(_initializationData, Not ucMapping.ALLMAPPING)

        ' The list must be filled before LoadFunctionParameter runs, because that method selects
        ' the data type by matching cmbDataTypes.Text against these descriptions.
        PopulateDataTypes()

        LoadFunctionParameter()

        txtName.Select()
    End Sub

    Private Sub PopulateDataTypes()

        Dim lst As New List(Of ListItem(Of ElriZa.Content.Contracts.Models.DataType))

        ' Each enum member becomes one item: its description is displayed and the enum value is
        ' bound through ValueMember.
        For Each c As ElriZa.Content.Contracts.Models.DataType In [Enum].GetValues(GetType(ElriZa.Content.Contracts.Models.DataType))
            lst.Add(New ListItem(Of ElriZa.Content.Contracts.Models.DataType)() With {
                .Name = ElriZa.Content.Models.EnumExtension.GetDescription(c),
                .Value = c
            })
        Next c

        cmbDataTypes.DataSource = lst
        cmbDataTypes.DisplayMember = "Name"
        cmbDataTypes.ValueMember = "Value"
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Try
            Dim mapping As LeapValue = UcMapping1.GetMapping()

            ' ValidateInputs throws on bad input, so Value is changed only after every check
            ' passes. A failed OK leaves both Value and DialogResult untouched.
            ValidateInputs(txtName.Text, mapping)


            Value.DataType = CType(cmbDataTypes.SelectedValue, ElriZa.Content.Contracts.Models.DataType)
            Value.Name = txtName.Text
            Value.DefaultValue = mapping
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Catch ex As ValidationException
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try


    End Sub

    Private Sub ValidateInputs(text As String, value As LeapValue)
        Dim errors As List(Of Exception) = New List(Of Exception)()

        If String.IsNullOrWhiteSpace(text) Then
            errors.Add(New ValidationException("Name is required"))
        End If

        ' The checks do not stop at the first failure. A blank name fails both of them, so the two
        ' messages are joined into one exception. A name like "1abc" fails only this check, and
        ' its exception is thrown as it is.
        If System.CodeDom.Compiler.CodeGenerator.IsValidLanguageIndependentIdentifier(text) = False Then
            errors.Add(New ValidationException(String.Format("'{0}' is not a valid parameter name", text)))
        End If

        If value Is Nothing Then errors.Add(New ValidationException("Please select a mapping"))

        ' A single error is rethrown as itself. Several errors are combined into one
        ' ValidationException whose message lists each of them.
        If errors.Count > 1 Then
            Throw New ValidationException(String.Join(Environment.NewLine, errors.Select(Function(x) x.Message)))
        ElseIf errors.Count = 1 Then
            Throw errors.First()
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel


    End Sub

    Private Sub UcMapping1_SelectedMappingChanged(sender As Object, e As SelectedMappingEventArgs) Handles UcMapping1.SelectedMappingChanged

        If (chkAutoGenerateParameterName.Checked) Then

            ' The new name always replaces the old one here, so any text typed earlier is lost
            ' while the box is checked.
            txtName.Text = UcMapping1.GenerateParameterName(e.Mapping.DisplayName)

        End If

        SetDefaultDataType(e.Mapping)

    End Sub

    Private Sub SetDefaultDataType(mapping As LeapValue)

        If (Not String.IsNullOrEmpty(mapping.DataType)) Then
            ' The match ignores case. "date" is treated as Text, and a data type not listed here
            ' leaves the current selection unchanged.
            Select Case mapping.DataType.ToLower()

                Case "number"
                    cmbDataTypes.SelectedValue = ElriZa.Content.Contracts.Models.DataType.Number

                Case "string", "shorttext", "longtext", "date"
                    cmbDataTypes.SelectedValue = ElriZa.Content.Contracts.Models.DataType.Text

                Case "boolean"
                    cmbDataTypes.SelectedValue = ElriZa.Content.Contracts.Models.DataType.Boolean
            End Select
        End If


    End Sub

    Private Sub UcMapping1_SelectedMappingTypeChanged(sender As Object, e As EventArgs) Handles UcMapping1.SelectedMappingTypeChanged
        'a new mapping type was selected; reset the text input so it will be set when the mapping is selected
        If (chkAutoGenerateParameterName.Checked) Then

            txtName.Text = String.Empty

        End If
    End Sub

    ''' <summary>
    ''' This handler can override the type chosen by SetDefaultDataType, depending on which event
    ''' comes last.
    ''' </summary>
    Private Sub UcMapping1_SelectedFormatChanged(sender As Object, e As SelectedFormatChangedArgs) Handles UcMapping1.SelectedFormatChanged

        If Not String.IsNullOrEmpty(e.FormatString) Then
            'if a non-empty format string is selected; the target type should be text
            cmbDataTypes.SelectedValue = ElriZa.Content.Contracts.Models.DataType.Text
        End If

    End Sub

    Private Sub chkAutoGenerateParameterName_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoGenerateParameterName.CheckedChanged

        ' Checking the box locks the name and regenerates it at once when a mapping exists.
        ' Unchecking only unlocks it and keeps the current text.
        If chkAutoGenerateParameterName.Checked Then

            txtName.Enabled = False
            'set input parameter name based on mapping
            Dim m As LeapValue = UcMapping1.GetMapping()
            If (m IsNot Nothing) Then
                txtName.Text = UcMapping1.GenerateParameterName(m.DisplayName)
            End If

        Else

            txtName.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' As an Async Sub it is not awaited by the Load handler. The steps after the Await therefore
    ''' run after Load has already returned.
    ''' </summary>
    Private Async Sub LoadFunctionParameter()

        txtName.Text = Value.Name
        cmbDataTypes.Text = ElriZa.Content.Models.EnumExtension.GetDescription(Value.DataType)
        Await UcMapping1.SetMappings(Value.DefaultValue)


        If Value.DefaultValue.DisplayName IsNot Nothing Then

            ' The box starts checked only if the stored name equals the generated one, so a
            ' hand-typed name stays editable. Setting Checked raises CheckedChanged, which
            ' disables txtName and may regenerate the name.
            chkAutoGenerateParameterName.Checked = Value.Name = UcMapping1.GenerateParameterName(Value.DefaultValue.DisplayName)
        Else
            chkAutoGenerateParameterName.Checked = True
        End If
    End Sub
End Class
