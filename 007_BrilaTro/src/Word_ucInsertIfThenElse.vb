Imports Microsoft.Office.Interop.Word
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

''' <summary>
''' The If..Then..Else page of the insert pane: compares a matter field or a fill-in answer with a
''' value and inserts an IF field that shows the Then text when the test holds and the Else text
''' otherwise, for example { IF { MERGEFIELD Client_Name } = "Smith" "Dear Sir" "Dear Madam" }.
''' </summary>
Friend Class Word_ucInsertIfThenElse
    Inherits UserControl

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(Word_ucInsertIfThenElse))
    Private ReadOnly rbField As New RadioButton With {.Text = "Field", .Checked = True, .AutoSize = True}
    Private ReadOnly rbFillin As New RadioButton With {.Text = "Fill-in", .AutoSize = True}
    Private ReadOnly ucField As New Word_ucInsertIf_Field
    Private ReadOnly ucFillin As New Word_ucInsertIf_Fillin With {.Visible = False}
    Private ReadOnly cboOperator As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCompare As New TextBox
    Private ReadOnly txtThen As New TextBox With {.Multiline = True}
    Private ReadOnly txtElse As New TextBox With {.Multiline = True}
    Private ReadOnly cmdInsert As New Button With {.Text = "Insert"}

    Public Property MatterGUID As Guid

    Private ReadOnly Property ParentInsertField As ucInsert
        Get
            Return My.UserControls.UserControls.GetUserControlInsert(Parent)
        End Get
    End Property

    Public Sub New()
        Dim iTop As Integer = 8
        Dim AddRow = Sub(sLabel As String, oControl As Control, iHeight As Integer)
                         Controls.Add(New Label With {.Text = sLabel, .Location = New Point(8, iTop + 3), .AutoSize = True})
                         oControl.SetBounds(110, iTop, 300, iHeight)
                         Controls.Add(oControl)
                         iTop += iHeight + 8
                     End Sub
        rbField.Location = New Point(110, iTop) : rbFillin.Location = New Point(200, iTop)
        Controls.Add(New Label With {.Text = "If", .Location = New Point(8, iTop + 3), .AutoSize = True})
        Controls.AddRange({rbField, rbFillin})
        iTop += 28
        ' Each keeps its designed height (its labels and Select button are placed for it).
        ucField.SetBounds(8, iTop, 402, ucField.Height) : ucFillin.SetBounds(8, iTop, 402, ucFillin.Height)
        Controls.AddRange({ucField, ucFillin})
        iTop += Math.Max(ucField.Height, ucFillin.Height) + 8
        cboOperator.Items.AddRange({"=", "<>", "<", ">", "<=", ">="})
        cboOperator.SelectedIndex = 0
        AddRow("Is", cboOperator, 24)
        AddRow("Value", txtCompare, 24)
        AddRow("Then", txtThen, 60)
        AddRow("Else", txtElse, 60)
        cmdInsert.SetBounds(330, iTop, 80, 28)
        Controls.Add(cmdInsert)
        AddHandler rbField.CheckedChanged, Sub(s, e)
                                               ucField.Visible = rbField.Checked
                                               ucFillin.Visible = Not rbField.Checked
                                           End Sub
        AddHandler cmdInsert.Click, Sub(s, e) PerformAction()
    End Sub

    ''' <summary>Called each time the page is shown: Insert is offered only with a document open.</summary>
    Public Sub RefreshData()
        cmdInsert.Enabled = ParentInsertField IsNot Nothing AndAlso ParentInsertField.WordDocument IsNot Nothing
    End Sub

    ''' <summary>The IF field's code; its first operand is left out, as it goes in as a field of its own.</summary>
    Friend Function BuildFieldCode() As String
        Return $"IF  {cboOperator.Text} {Extension.EncloseInQuotes(txtCompare.Text)} {Extension.EncloseInQuotes(txtThen.Text)} {Extension.EncloseInQuotes(txtElse.Text)}"
    End Function

    Friend Function PerformAction() As LEAPFunctionResult
        PerformAction = LEAPFunctionResult.Failure
        Try
            Dim sInnerType As WdFieldType
            Dim sInnerCode As String
            If rbField.Checked Then
                If ucField.oFieldXML Is Nothing Then
                    MsgBox("Choose the field to test first.", MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                    Exit Try
                End If
                sInnerType = WdFieldType.wdFieldMergeField
                sInnerCode = ucField.oFieldXML.<DocName>.Value
            Else
                If Trim(ucFillin.txtPrompt.Text) = "" Then
                    CallMessages(21)
                    Exit Try
                End If
                sInnerType = WdFieldType.wdFieldFillIn
                sInnerCode = Extension.EncloseInQuotes(ucFillin.txtPrompt.Text) & " \d " & Extension.EncloseInQuotes(Trim(ucFillin.txtAnswer.Text))
            End If

            Dim oDocument As Object = ParentInsertField.WordDocument
            Dim oRange As Object = oDocument.Range(oDocument.Application.Selection.Start, oDocument.Application.Selection.End)
            Dim oField As Object = oDocument.Fields.Add(oRange, WdFieldType.wdFieldIf, BuildFieldCode(), False)
            ' The tested value goes in as a field of its own inside the IF code, after "IF ".
            Dim oCode As Object = oField.Code
            Dim oInner As Object = oDocument.Range(oCode.Start + 4, oCode.Start + 4)
            oDocument.Fields.Add(oInner, sInnerType, sInnerCode, False)
            oField.Update()
            PerformAction = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Function

End Class
