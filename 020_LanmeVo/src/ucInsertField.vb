' Lists fields taken from the Wordbill's data XML, plus fixed table entries, and inserts the
' selected ones into the Word document at the current selection. LoadData stores the parent
' Wordbill and loads a region-specific translation XML, which AddItemIntoList uses to map element
' names to display names; it then fills and sorts the list. InsertField, run by the Insert button
' or a double-click, either bookmarks the selection for table entries or calls
' InsertDocumentVariable, which sets a variable through SetVariableData and adds a DOCVARIABLE
' field that reads it. LoadData must run before InsertField, which relies on the stored Wordbill.
Imports System.IO
Imports System.Xml.Linq
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Imports Word = Microsoft.Office.Interop.Word


Public Class ucInsertField

    ''' <summary>
    ''' Pseudo-field shown among the data fields; inserting it opens a dialog that supplies the real
    ''' field name.
    ''' </summary>
    Const SECTION_INFORMATION As String = "Section Information"

    Private ReadOnly _logger As ILogger

    Public Sub New()
        InitializeComponent()
        _logger = LoggerFactory.Create(Of ucInsertField)()
    End Sub

    ''' <summary>
    ''' Chosen by SetFieldTranslationXml from the desktop server location; a location matching none
    ''' of its three cases leaves the previous value in place.
    ''' </summary>
    Private Property FieldTranslationXML As XElement

    Private m_oParentWordbill As Wordbill = Nothing

    Public Sub LoadData(ByRef oParentWordbill As Wordbill)
        Try
            ' A Nothing Wordbill leaves the list unchanged, though EndUpdate after the Try still
            ' runs.
            If IsNothing(oParentWordbill) Then Exit Try

            m_oParentWordbill = oParentWordbill
            SetFieldTranslationXml()
            Dim oLevelRecords As IEnumerable(Of XElement) = Nothing
            ' Every other top-level element becomes one field entry whose tag is the element name.
            oLevelRecords = m_oParentWordbill.DataXML.Elements.Where(Function(oRecord) oRecord.Name <> "Invoice_DisplayItems" And _
                                                                     oRecord.Name <> "Invoice_FeeSummary" And _
                                                                     oRecord.Name <> "Section_Summary")
            lvFields.BeginUpdate()
            For Each oRecord As XElement In oLevelRecords
                AddItemIntoList(oRecord.Name.ToString, lvFields.Groups("lvgFields"))
            Next

            ' Fixed table entries; InsertField matches these exact tags to insert a bookmark
            ' instead of a document variable.
            AddItemIntoList("LEAPWordbillData", lvFields.Groups("lvgTables"))
            AddItemIntoList("LEAPWordbillFeeSummary", lvFields.Groups("lvgTables"))
            AddItemIntoList("LEAPWordbillSectionSummary", lvFields.Groups("lvgTables"))
            AddItemIntoList(SECTION_INFORMATION, lvFields.Groups("lvgFields"))

            ' Ascending sort by item text, so translated display names set the order.
            With lvFields
                .Sorting = Windows.Forms.SortOrder.Ascending
                .Sort()
            End With
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        lvFields.EndUpdate()
    End Sub

    Private Sub SetFieldTranslationXml()
        Dim serverLocation As WordbillServerLocation
        serverLocation = mCommon.ServerLocationFromDesktop

        Select Case serverLocation
            Case WordbillServerLocation.AU
                Me.FieldTranslationXML = XElement.Parse(My.Resources.AUFieldTranslation)
            Case WordbillServerLocation.UK
                Me.FieldTranslationXML = XElement.Parse(My.Resources.UKFieldTranslation)
            Case WordbillServerLocation.US
                Me.FieldTranslationXML = XElement.Parse(My.Resources.USFieldTranslation)
        End Select
    End Sub

    Private Sub cmdInsert_Click(sender As Object, e As EventArgs) Handles cmdInsert.Click
        InsertField()
    End Sub

    Private Sub lvFields_DoubleClick(sender As Object, e As EventArgs) Handles lvFields.DoubleClick
        InsertField()
    End Sub

    Private Sub InsertDocumentVariable(sFieldName As String, ByRef oSelection As Word.Selection, sDisplayName As String)
        Dim oFieldType As Object
        Dim sVariableName As String = String.Empty
        Dim oFieldText As Object
        Dim oField As Word.Field
        Try
            ' For Section Information, Cancel returns with nothing inserted; otherwise the
            ' dialog's field name replaces the pseudo-name.
            If sFieldName = SECTION_INFORMATION Then

                Using iSec = New fInsertSectionInfo()
                    If iSec.ShowDialog() = DialogResult.Cancel Then
                        Return
                    End If

                    sFieldName = iSec.FieldToBeInserted

                End Using
            End If

            'No proms for other inserts. just insert

            sVariableName = "LOWBF_" & sFieldName

            ' The variable is set before the field is added, so the field's Update has a value to
            ' show.
            SetVariableData(sVariableName, sDisplayName)

            oFieldType = Word.WdFieldType.wdFieldDocVariable
            oFieldText = sVariableName
            With oSelection.Fields
                oField = .Add(oSelection.Range, oFieldType, oFieldText)
                sVariableName = oFieldText
                oField.Update()
            End With

        Catch ex As Exception
            ' Errors are wrapped and rethrown to InsertField, whose handler logs and shows them.
            Throw New DalteBexbillException(ex.Message, ex)
        Finally
        End Try
    End Sub


    Private Sub InsertField()
        Dim oSelectedAsItem As System.Windows.Forms.ListViewItem
        Dim oSel As Word.Selection = Nothing
        Try
            If lvFields.SelectedItems.Count = 0 Then
                MsgBox("Please select a field to insert", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.Application.Info.Title)
                Exit Try
            End If

            ' Screen updating stays off during the inserts and is restored after the Try, so a
            ' caught error still restores it; the debug flag keeps updates visible.
            m_oParentWordbill.WordApplication.ScreenUpdating = False
            If My.Debug.Debug.ShowScreenUpdating Then
                With m_oParentWordbill.WordApplication
                    .ScreenUpdating = True
                    .ScreenRefresh()
                End With
            End If

            oSel = m_oParentWordbill.WordApplication.Selection

            For Each oSelectedAsItem In lvFields.SelectedItems

                ' Table tags become a bookmark named after the tag at the selection, which
                ' UpdateData then fills; any other tag becomes a document-variable field.
                If oSelectedAsItem.Tag = "LEAPWordbillFeeSummary" Or _
                oSelectedAsItem.Tag = "LEAPWordbillData" Or _
                oSelectedAsItem.Tag = "LEAPWordbillSectionSummary" Then
                    m_oParentWordbill.WordDocument.Bookmarks.Add(oSelectedAsItem.Tag, oSel.Range)
                    m_oParentWordbill.UpdateData(oSelectedAsItem.Tag, False)
                Else
                    InsertDocumentVariable(oSelectedAsItem.Tag, oSel, oSelectedAsItem.Text)
                End If

            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        m_oParentWordbill.WordApplication.ScreenUpdating = True
        m_oParentWordbill.WordApplication.ScreenRefresh()
        oSel = Nothing
    End Sub

    Private Sub SetVariableData(sVariableName As String, sVariableValue As String)
        Dim sExistingValue As String
        Try

            ' When modifying a precedent the value is prefixed and always written: display "Client
            ' Name" is stored as "Sample Client Name". Otherwise an existing non-empty value is
            ' kept, and the display name is written only when the variable is unset or empty.
            If m_oParentWordbill.ModifyingPrecedent Then
                sVariableValue = String.Format("Sample {0}", sVariableValue)
            Else
                sExistingValue = DocumentVariableGet(m_oParentWordbill.WordDocument, sVariableName, "")
                If sExistingValue <> "" Then Exit Sub
            End If

            DocumentVariableSet(m_oParentWordbill.WordDocument, sVariableName, sVariableValue)
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        End Try

    End Sub

    Private Sub AddItemIntoList(sOrigianlName As String, oGroup As ListViewGroup)
        Dim sFieldName As String = sOrigianlName
        Dim oNewItem As New Windows.Forms.ListViewItem
        Try
            ' Takes the first translation element whose ElementName attribute equals the original
            ' name; with no match the original name is displayed unchanged.
            Dim oXFieldTrans = FieldTranslationXML.Elements().Where(Function(oRecord) oRecord.@ElementName = sOrigianlName).FirstOrDefault
            If Not IsNothing(oXFieldTrans) Then
                sFieldName = oXFieldTrans.@DisplayName
            End If

            oNewItem.Group = oGroup
            oNewItem.Text = sFieldName
            ' The tag keeps the untranslated name, because InsertField builds variable and
            ' bookmark names from it.
            oNewItem.Tag = sOrigianlName
            lvFields.Items.Add(oNewItem)
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        Finally
            oNewItem = Nothing
        End Try
    End Sub
End Class
