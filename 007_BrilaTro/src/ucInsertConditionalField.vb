Imports ElriZa.Content
Imports ElriZa.Content.Models
Imports ElriZa.Content.Repository
Imports ElriZa.Content.Interop
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

''' <summary>
''' The Conditional page of the insert pane: lists the document's conditional fields and edits one
''' (name, description, the matter field its condition reads, the tests and the content each shows,
''' taken from the selection). Save writes it to the document's LEAPConditionalFields part, Insert
''' also puts its content control at the selection.
''' </summary>
Public Class ucInsertConditionalField
    Inherits UserControl

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(ucInsertConditionalField))
    Private ReadOnly lstFields As New ListBox With {.Dock = DockStyle.Top, .Height = 150, .DisplayMember = "Name"}
    Private ReadOnly txtName As New TextBox
    Private ReadOnly txtDescription As New TextBox
    Private ReadOnly txtCondition As New TextBox
    Private ReadOnly dgvValues As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly cmdNew As New Button With {.Text = "New"}
    Private ReadOnly cmdAddValue As New Button With {.Text = "Add value from selection"}
    Private ReadOnly cmdSave As New Button With {.Text = "Save"}
    Private ReadOnly cmdInsert As New Button With {.Text = "Insert"}
    Private _current As LeapConditionalField
    Private _values As New List(Of ConditionalValue)
    Private _IsModified As Boolean
    Private _TalveRex As TalveRexument

    Public Property InsertPaneData As InsertPaneSettings

    Public Sub New()
        Dim pnlEdit As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Dim iTop As Integer = 8
        For Each oRow In {Tuple.Create("Name", CType(txtName, Control)), Tuple.Create("Description", CType(txtDescription, Control)), Tuple.Create("Condition field", CType(txtCondition, Control))}
            pnlEdit.Controls.Add(New Label With {.Text = oRow.Item1, .Location = New Point(8, iTop + 3), .AutoSize = True})
            oRow.Item2.SetBounds(120, iTop, 300, 24)
            pnlEdit.Controls.Add(oRow.Item2)
            AddHandler oRow.Item2.TextChanged, Sub(s, e) _IsModified = _current IsNot Nothing
            iTop += 32
        Next
        dgvValues.Columns.Add("Test", "Test")
        dgvValues.Columns.Add("Inverse", "Not")
        dgvValues.Columns.Add("Content", "Content")
        dgvValues.Columns("Content").ReadOnly = True
        dgvValues.SetBounds(8, iTop, 412, 140)
        AddHandler dgvValues.CellValueChanged, Sub(s, e) _IsModified = _current IsNot Nothing
        pnlEdit.Controls.Add(dgvValues)
        iTop += 148
        Dim iLeft As Integer = 8
        For Each oButton In {cmdNew, cmdAddValue, cmdSave, cmdInsert}
            oButton.SetBounds(iLeft, iTop, If(oButton Is cmdAddValue, 160, 70), 28)
            pnlEdit.Controls.Add(oButton)
            iLeft += oButton.Width + 8
        Next
        Controls.Add(pnlEdit)
        Controls.Add(lstFields)
        AddHandler lstFields.SelectedIndexChanged, Sub(s, e) If lstFields.SelectedItem IsNot Nothing AndAlso lstFields.SelectedItem IsNot _current Then ShowField(CType(lstFields.SelectedItem, LeapConditionalField))
        AddHandler cmdNew.Click, Sub(s, e) ShowField(New LeapConditionalField With {.Id = Guid.NewGuid().ToString(), .Name = "Conditional field"})
        AddHandler cmdAddValue.Click, Sub(s, e) AddValueFromSelection()
        AddHandler cmdSave.Click, Sub(s, e) Save()
        AddHandler cmdInsert.Click, Sub(s, e) If Save() Then InsertField()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(_TalveRex, True) = LEAPFunctionResult.Failure Then Return
        LoadFields()
    End Sub

    Private Function Service() As LeapConditionalFieldService
        Return New LeapConditionalFieldService(New EntityRepository(Of LeapConditionalField, WordDocumentDataStore)(XmlConverterFactory.GetXmlConverter(Of LeapConditionalField)(), New WordDocumentDataStore(_TalveRex.WordDocument)))
    End Function

    Private Sub LoadFields()
        lstFields.Items.Clear()
        For Each oField In Service().getConditionalFields()
            lstFields.Items.Add(oField)
        Next
    End Sub

    Private Sub ShowField(oField As LeapConditionalField)
        _current = oField
        _values = oField.ConditionalValues.ToList()
        txtName.Text = oField.Name
        txtDescription.Text = oField.Description
        txtCondition.Text = oField.Condition?.Mapping
        dgvValues.Rows.Clear()
        For Each oValue In _values
            dgvValues.Rows.Add(oValue.Test, oValue.Inverse, If(String.IsNullOrEmpty(oValue.Value), "", "(content)"))
        Next
        _IsModified = String.IsNullOrEmpty(oField.Name) OrElse Not lstFields.Items.Contains(oField)
    End Sub

    ''' <summary>Adds a test whose content is the selected part of the document (as WordOpenXML).</summary>
    Private Sub AddValueFromSelection()
        If _current Is Nothing OrElse _TalveRex Is Nothing Then Return
        Dim sOpenXml As String = _TalveRex.WordDocument.Application.Selection.Range.WordOpenXML
        _values.Add(New ConditionalValue With {.Test = LeapConditionalField.TEST_NOTEMPTY, .Value = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(sOpenXml))})
        dgvValues.Rows.Add(LeapConditionalField.TEST_NOTEMPTY, False, "(content)")
        _IsModified = True
    End Sub

    Public Function GetUnsavedItem() As String
        If _IsModified AndAlso _current IsNot Nothing Then Return $"Conditional field/{txtName.Text}"
        Return String.Empty
    End Function

    Public Sub DiscardChanges()
        _IsModified = False
        If _current IsNot Nothing AndAlso lstFields.Items.Contains(_current) Then ShowField(_current) Else _current = Nothing
        _IsModified = False
    End Sub

    ''' <summary>True when nothing is to be saved or the field was written; a blank name is refused.</summary>
    Public Function Save() As Boolean
        If Not _IsModified OrElse _current Is Nothing Then Return True
        Try
            If String.IsNullOrWhiteSpace(txtName.Text) Then
                MsgBox("A conditional field needs a name.", MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                Return False
            End If
            _current.Name = txtName.Text.Trim()
            _current.Description = txtDescription.Text
            _current.Condition = If(String.IsNullOrWhiteSpace(txtCondition.Text), Nothing, New LeapValue With {.MappingType = ElriZa.Content.Contracts.Models.MappingType.LEAPJsPath, .Mapping = txtCondition.Text.Trim()})
            For i As Integer = 0 To Math.Min(_values.Count, dgvValues.Rows.Count) - 1
                _values(i).Test = CStr(dgvValues.Rows(i).Cells("Test").Value)
                _values(i).Inverse = CBool(If(dgvValues.Rows(i).Cells("Inverse").Value, False))
            Next
            _current.ConditionalValues = _values
            Service().AddOrUpdate(_current)
            _IsModified = False
            LoadFields()
            lstFields.SelectedItem = lstFields.Items.Cast(Of LeapConditionalField)().FirstOrDefault(Function(f) f.Id = _current.Id)
            Return True
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Return False
        End Try
    End Function

    Private Sub InsertField()
        Try
            Dim oDocument = _TalveRex.WordDocument
            Dim oService As New ConditionalFieldContentControlService()
            oService.AddConditionalFieldControl(oDocument, _current, oDocument.Application.Selection.Range)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

End Class
