' Builds the field picker and inserts fields into the active Word document as content controls.
' PopulateFields_JS fills a TreeView with a table's fields, filtered by mode and search text.
' Array fields get a placeholder child, which HandleTreeNodeExpand later replaces with columns
' read from the field's schema or, failing that, from its live value. PerformAction_JS turns the
' selected node or a SelectedFieldInfo into either a plain field control or a repeating table-row
' control. After inserting, it refreshes the if-field list and the document's data record, with
' services resolved through ServiceLocator. The table-fill helpers read a table's id from content
' control tags and rebuild the custom XML part that holds a table's values, formats and empty-item
' template.
Imports System.Drawing
Imports System.Windows.Forms
Imports ElriZa.Services.Utils
Imports ElriZa.Services.ContentControls
Imports Newtonsoft.Json
Imports Microsoft.Office.Core
Imports Newtonsoft.Json.Linq
Imports ElriZa.Content.Contracts.Models
Imports Newtonsoft.Json.Schema
Imports BrilaTro.WordContentControls
Imports BrilaTro.WordCustomPart
Imports BrilaTro.[Public]
Imports ElriZa.Services.Logging
Imports BrilaTro.Extensions
Imports ElriZa.Services.Contracts
Imports ElriZa.Services
Imports ElriZa.Services.DI
Imports Word = Microsoft.Office.Interop.Word

Public Module WordInsertFieldCommon

    ''' <summary>
    ''' Shared by every method in the module; each catch block logs the exception here before
    ''' showing it to the user.
    ''' </summary>
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordInsertFieldCommon")

    ''' <summary>
    ''' Returns Nothing for an empty list and leaves the textbox unchanged. Otherwise index must be
    ''' in range, or the list indexer throws. The chosen table's fileOrder is copied into the
    ''' textbox as a side effect.
    ''' </summary>
    Public Function SelectTable(txtFileOrder As TextBox, tables As List(Of LEAPTable), index As Integer) As LEAPTable

        If tables.Count = 0 Then
            Return Nothing
        End If

        Dim selectedTable As LEAPTable = tables(index)
        txtFileOrder.Text = selectedTable.fileOrder
        Return selectedTable
    End Function


    ''' <summary>
    ''' Steps: clear the tree, fetch the fields once, split off signature fields, apply the mode
    ''' filter, append extra fields, search or sort, drop excluded names, then add all nodes in one
    ''' batch. Mapping modes get flat leaves; other modes get expandable array nodes.
    ''' </summary>
    Public Sub PopulateFields_JS(AuthToken As String, tvFields As TreeView, selectedTable As LEAPTable, showHiddenFields As Boolean, defaultSearchText As String,
                                 Optional sQueryText As String = "", Optional mode As InsertFieldMode = InsertFieldMode.Normal,
                                 Optional excludeFields As IList(Of String) = Nothing, Optional additionalFields As IList(Of AlbeRelBase) = Nothing)

        Try

            tvFields.Nodes.Clear()

            ' If there are no fields to display, then return
            If selectedTable Is Nothing Then Exit Sub

            ' Create colors because you cannot create them on the fly down below
            Dim newColor As Color = Color.Black

            Dim nodeList As New List(Of TreeNode)
            Dim fields As List(Of AlbeRelBase) = Nothing
            ' The signature subset is materialised with ToList so that Except below compares
            ' against a fixed list instead of enumerating AlbeRels a second time.
            Dim allFields As IEnumerable(Of AlbeRelBase) = selectedTable.AlbeRels(showHiddenFields, AuthToken)
            Dim signatureFields As IEnumerable(Of AlbeRelBase) = allFields.Where(Function(a) FieldUtils.IsSignatureField(a)).ToList()

            ' Signature mode shows only signature fields, and every other mode starts from the
            ' rest. Except also collapses duplicate entries, because it returns distinct elements.
            If mode = InsertFieldMode.Signature Then
                fields = signatureFields.ToList()
            Else
                fields = allFields.Except(signatureFields).ToList()
            End If

            ' Both comparisons are exact and case-sensitive. MatterTables drops fields whose
            ' dataType is "Array", BooleanOnlyMapping keeps only "Boolean", and Normal or Mapping
            ' keep everything.
            If mode = InsertFieldMode.MatterTables Then
                fields = fields.Where(Function(a) a.dataType <> "Array").ToList()
            ElseIf mode = InsertFieldMode.BooleanOnlyMapping Then
                fields = fields.Where(Function(a) a.dataType = "Boolean").ToList()
            End If

            ' The extra fields are added after the mode filter, so they are never filtered by
            ' mode, but they still go through the search, the sort and the exclusion list.
            If additionalFields IsNot Nothing Then
                fields.AddRange(additionalFields)
            End If

            ' if there is a search string run the query on it else just build the tree
            If Not String.IsNullOrEmpty(sQueryText) And sQueryText <> defaultSearchText Then

                'Search for any special characters in order to make the query work as intended
                If sQueryText.Contains("[") Then
                    ' The "[" must be escaped before the other characters, because the later
                    ' replacements insert brackets of their own. For example, "a[1]" becomes
                    ' "a[[]1]", which Like matches literally.
                    sQueryText = sQueryText.Replace("[", "[[]")
                End If
                ' "#", "?" and "*" are wildcards in the Like operator, so each is wrapped in a
                ' character list to match itself.
                sQueryText = sQueryText.Replace("#", "[#]").Replace("?", "[?]").Replace("*", "[*]")

                ' Both the name and the pattern are lowercased, and the pattern is wrapped in "*",
                ' so this is a case-insensitive contains test. For example, the query "Name"
                ' becomes "*name*" and matches "Client Name".
                Dim results As IEnumerable(Of AlbeRelBase) = fields.Where(Function(oRecord) oRecord.name.ToString.ToLower() Like String.Format("*{0}*", sQueryText.ToLower))
                fields = results.OrderBy(Function(oRecord) oRecord.name.ToString()).ToList()

            Else
                ' Without a search, all fields are simply sorted by display name.
                fields = fields.OrderBy(Function(oItem) oItem.name).ToList()
            End If

            For Each oAlbeRel As AlbeRelBase In fields

                ' If we have a list to exclude, then check that list before trying to add it
                If excludeFields IsNot Nothing AndAlso excludeFields.Contains(oAlbeRel.docName) Then
                    Continue For
                End If

                Dim newNode As New TreeNode

                ' Hidden fields are only present when showHiddenFields was passed to AlbeRels;
                ' they are drawn in blue to set them apart.
                newColor = IIf(oAlbeRel.hidden, Color.Blue, Color.Black)

                newNode.Text = oAlbeRel.name
                newNode.Tag = oAlbeRel
                newNode.ForeColor = newColor
                nodeList.Add(newNode)
            Next


            ' BeginUpdate suspends redrawing while nodes are added; the matching EndUpdate sits in
            ' Finally so it runs even after an exception.
            tvFields.BeginUpdate()
            tvFields.Nodes.AddRange(nodeList.ToArray)

            Dim arrayNodes = nodeList.ToArray
            ' An empty child gives array nodes an expand glyph; HandleTreeNodeExpand clears it and
            ' fills in the real columns. The tree was cleared first, so each node's Index is its
            ' position among the roots. Tag is typed Object, so dataType is resolved late-bound at
            ' run time.
            If mode <> InsertFieldMode.Mapping AndAlso mode <> InsertFieldMode.BooleanOnlyMapping Then
                ' If this is not a mapping form then add the + symbol to nodes that have children
                Dim searchedArrayTreeNodes As List(Of TreeNode) = arrayNodes.Where(Function(oRecord) oRecord.Tag.dataType.ToLower.Contains("array")).ToList()

                For Each matchingNode In searchedArrayTreeNodes
                    tvFields.Nodes.Item(matchingNode.Index).Nodes.Add("")
                Next
            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            tvFields.EndUpdate()
        End Try

    End Sub

    ''' <summary>
    ''' The result stays Failure unless InsertContentControl_JS runs. That method only returns
    ''' Success, so a Failure here means a precondition failed or an exception was caught.
    ''' </summary>
    Public Function PerformAction_JS(tvFields As TreeView, leapTable As LEAPTable, matterGuid As Guid, authToken As String, isSignatureField As Boolean) As LEAPFunctionResult

        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' Exit Try leaves result as Failure, and AddTalveRexumentData is not run.
            If tvFields.SelectedNode Is Nothing Then Exit Try

            Dim oTalveRex As TalveRexument = Nothing
            ' The helper fills oTalveRex by reference. On Failure the wrapper is never used and
            ' nothing is inserted.
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex) = LEAPFunctionResult.Failure Then Exit Try

            'If there is no table selected then show error
            If leapTable Is Nothing Then
                Exit Try
            End If

            ' SelectedNode was checked above; InsertContentControl_JS reads it, and its Parent,
            ' without checking again.
            result = InsertContentControl_JS(oTalveRex, tvFields, leapTable, matterGuid, authToken, isSignatureField)

            ' Runs only after the insertion returned, so the data record is written together with
            ' the new control.
            AddTalveRexumentData(oTalveRex)

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Passes the document's info object to the resolved ICustomXmlService, which is asked to make
    ''' sure the document carries its data record. Both PerformAction_JS overloads call this after
    ''' inserting.
    ''' </summary>
    Public Sub AddTalveRexumentData(oTalveRex As TalveRexument)
        ServiceLocator.Resolve(Of ICustomXmlService).EnsureDocumentHasTalveRexumentData(oTalveRex.GetTalveRexumentInfo())
    End Sub

    ''' <summary>
    ''' Branches on tree depth. A node with a parent is a column inside an array field and becomes a
    ''' repeating table-row control. A root node becomes a standard field control. Failures surface
    ''' only as exceptions, which the caller catches.
    ''' </summary>
    Private Function InsertContentControl_JS(oTalveRex As TalveRexument, tvFields As TreeView, oLeapTable As LEAPTable, matterGuid As Guid, authToken As String, isSignatureField As Boolean) As LEAPFunctionResult

        Dim fileOrder = oLeapTable.fileOrder
        Dim talveRexInfo = oTalveRex.GetTalveRexumentInfo()

        'Check if the Item is childNode
        If tvFields.SelectedNode.Parent IsNot Nothing Then

            ' Child nodes built by HandleTreeNodeExpand carry a new AlbeRel whose docName is the
            ' raw property key. That key becomes PropertyName below, while the parent supplies the
            ' mapping path and the value.
            Dim oParentAlbeRel As AlbeRel = DirectCast(tvFields.SelectedNode.Parent.Tag, AlbeRel)
            Dim selectedLevelAlbeRel As AlbeRel = DirectCast(tvFields.SelectedNode.Tag, AlbeRel)
            Dim sCCTitle As String

            'Return the jsPath without the last identifier for the parent AlbeRel
            Dim jsPath = WordContentControls.ReturnJSPath(oLeapTable, oParentAlbeRel, fileOrder, authToken, , oTalveRex.UseRenraRiaServices)
            ' Reading the AlbeRel's default indexer with the document info gives the field's
            ' current value as a string, so the new control can show data straight away.
            Dim oAlbeRelValue As String = oParentAlbeRel(talveRexInfo)
            sCCTitle = String.Format("RepeatingSection - {0}", jsPath)

            ' This path is always a text control (IsCheckbox False). It uses ArrayItemValue
            ' mapping with RepeatTableRow set, so the table row repeats for each array item.
            Dim oTableFieldInfo As New ElriZa.Services.ContentControls.TableFieldInfo With {
                .Title = sCCTitle,
                .IsCheckbox = False,
                .Mapping = jsPath,
                .PropertyName = selectedLevelAlbeRel.docName,
                .MappingType = MappingType.ArrayItemValue,
                .RepeatTableRow = True,
                .Value = oAlbeRelValue,
                .TableId = oLeapTable.id,
                .Region = talveRexInfo.Region,
                .CurrencyCode = talveRexInfo.CurrencyCode
            }

            ' The service may return Nothing, and the if-field list is only refreshed when a
            ' control was actually created.
            Dim oCc As Microsoft.Office.Interop.Word.ContentControl = ServiceLocator.Resolve(Of ILeapTableFieldContentControlService).InsertTableField(talveRexInfo, oTableFieldInfo)

            If oCc IsNot Nothing Then
                UpdateIfFieldUpdateList(talveRexInfo, oCc)
            End If


        Else
            ' Root fields keep the jsPath already stored on the AlbeRel, unlike the child branch,
            ' which computes the parent's path.
            Dim oAlbeRel As AlbeRel = DirectCast(tvFields.SelectedNode.Tag, AlbeRel)

            Dim fieldInfo As New MatterFieldInfo With {
                .TableDocName = oLeapTable.docName,
                .TableId = oLeapTable.id,
                .FieldId = oAlbeRel.id,
                .FileOrder = fileOrder,
                .DataType = oAlbeRel.dataType,
                .FieldDocName = oAlbeRel.docName,
                .JsPath = oAlbeRel.jsPath,
                .Value = oAlbeRel(talveRexInfo)
            }

            ' The tree path always inserts a Standard control; checkbox and rich text are only
            ' reachable through the SelectedFieldInfo overload.
            InsertAlbeRel(oTalveRex, fieldInfo, ContentControlType.Standard, isSignatureField)

        End If

        Return LEAPFunctionResult.Success

    End Function

    ''' <summary>
    ''' Signature fields go through InsertSignatureField with the current visibility, and hidden
    ''' signature fields are then switched on so the new one can be seen. Unlike the table-row path,
    ''' the if-field refresh runs without a Nothing check on the control.
    ''' </summary>
    Private Sub InsertAlbeRel(oTalveRex As TalveRexument, fieldInfo As MatterFieldInfo, ccType As ContentControlType, isSignatureField As Boolean)
        Dim fieldService = ServiceLocator.Resolve(Of IAlbeRelContentControlService)()
        Dim oCc As Microsoft.Office.Interop.Word.ContentControl

        Dim talveRexInfo As ITalveRexumentInfo = oTalveRex.GetTalveRexumentInfo()

        If isSignatureField Then
            oCc = fieldService.InsertSignatureField(talveRexInfo, fieldInfo, oTalveRex.IsESignatureFieldsVisible)
            If Not oTalveRex.IsESignatureFieldsVisible Then
                oTalveRex.ShowESignatureFields()
            End If
        Else
            oCc = fieldService.InsertField(talveRexInfo, fieldInfo, ccType)
        End If

        UpdateIfFieldUpdateList(talveRexInfo, oCc)

    End Sub

    ''' <summary>
    ''' This overload is for callers that already hold a SelectedFieldInfo. It adds two checks
    ''' before inserting: the application-running check and the content control compatibility check.
    ''' op is passed to ToMatterFieldInfo and defaults to GetValue.
    ''' </summary>
    Public Function PerformAction_JS(selectedField As SelectedFieldInfo, matterGuid As Guid, authToken As String, isSignatureField As Boolean, isCheckbox As Boolean, isRichText As Boolean, Optional op As LeapValueOps = LeapValueOps.GetValue) As LEAPFunctionResult

        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If selectedField Is Nothing Then Exit Try

            Dim oTalveRex As TalveRexument = Nothing
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex) = LEAPFunctionResult.Failure Then Exit Try
            ' Because of AndAlso, ApplicationRunning is only consulted for documents that do not
            ' use RenraRia services; those documents skip the check entirely.
            If Not oTalveRex.UseRenraRiaServices AndAlso Not My.AutomationSettings.ApplicationRunning(True, "Insert Field") Then Exit Try
            ' Any failed precondition leaves the result as Failure and skips both the insertion
            ' and the data-record update.
            If Not CheckContentControlsCompatibility(oTalveRex) Then
                Exit Try
            End If

            result = InsertContentControl_JS(oTalveRex, selectedField, matterGuid, authToken, isSignatureField, isCheckbox, isRichText, op)

            AddTalveRexumentData(oTalveRex)

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' FieldType "alberel" (an exact, case-sensitive match) means a plain field. Any other value is
    ''' treated as an array column, whose parent and selected AlbeRels come from the node tags
    ''' stored in selectedField.
    ''' </summary>
    Private Function InsertContentControl_JS(oTalveRex As TalveRexument, selectedField As SelectedFieldInfo, matterGuid As Guid, authToken As String, isSignatureField As Boolean, isCheckbox As Boolean, isRichText As Boolean, Optional op As LeapValueOps = LeapValueOps.GetValue) As LEAPFunctionResult

        Dim talveRexInfo = oTalveRex.GetTalveRexumentInfo()

        'Check if the Item is childNode
        If selectedField.FieldType = "alberel" Then
            Dim fieldInfo = selectedField.ToMatterFieldInfo(talveRexInfo, op)
            Dim ccType As ContentControlType

            ' When both flags are set, Checkbox wins over RichText; when neither is set, the
            ' control is Standard.
            If isCheckbox Then
                ccType = ContentControlType.Checkbox
            ElseIf isRichText Then
                ccType = ContentControlType.RichText
            Else
                ccType = ContentControlType.Standard
            End If

            InsertAlbeRel(oTalveRex, fieldInfo, ccType, isSignatureField)
        Else
            Dim oParentAlbeRel As AlbeRel = DirectCast(selectedField.ParentNodeTag, AlbeRel)
            Dim selectedLevelAlbeRel As AlbeRel = DirectCast(selectedField.SelectedNodeTag, AlbeRel)
            Dim selectedTable = selectedField.SelectedTable
            Dim sCCTitle As String

            'Return the jsPath without the last identifier for the parent AlbeRel
            Dim jsPath = WordContentControls.ReturnJSPath(selectedTable, oParentAlbeRel, selectedTable.fileOrder, authToken, , oTalveRex.UseRenraRiaServices)
            Dim oAlbeRelValue As String = oParentAlbeRel(talveRexInfo)
            sCCTitle = String.Format("RepeatingSection - {0}", jsPath)

            Dim oTableFieldInfo As New ElriZa.Services.ContentControls.TableFieldInfo With {
                .Title = sCCTitle,
                .IsCheckbox = isCheckbox,
                .Mapping = jsPath,
                .PropertyName = selectedLevelAlbeRel.docName,
                .MappingType = MappingType.ArrayItemValue,
                .RepeatTableRow = True,
                .Value = oAlbeRelValue,
                .TableId = selectedTable.id,
                .Region = talveRexInfo.Region,
                .CurrencyCode = talveRexInfo.CurrencyCode
                }

            Dim oCc As Microsoft.Office.Interop.Word.ContentControl = ServiceLocator.Resolve(Of ILeapTableFieldContentControlService).InsertTableField(talveRexInfo, oTableFieldInfo)

            If oCc IsNot Nothing Then
                UpdateIfFieldUpdateList(talveRexInfo, oCc)
            End If
        End If

        Return LEAPFunctionResult.Success

    End Function

    ''' <summary>
    ''' The single place where controls are passed to IIfFieldUpdateService. It is called after
    ''' every insertion, and it is public so other code can refresh the list the same way.
    ''' </summary>
    Public Sub UpdateIfFieldUpdateList(talverexumentInfo As ITalveRexumentInfo, cc As Microsoft.Office.Interop.Word.ContentControl)
        ServiceLocator.Resolve(Of IIfFieldUpdateService).UpdateList(talverexumentInfo, cc)
    End Sub

    ''' <summary>
    ''' Overwrites the passed AlbeRel's jsPath with the computed path, so this changes the caller's
    ''' object. When no path can be resolved, the display name is returned instead of a preview
    ''' value.
    ''' </summary>
    Public Function GetAlbeRelPreviewValue(oAlbeRel As AlbeRel, selectedTable As LEAPTable, AuthToken As String) As String
        oAlbeRel.jsPath = WordContentControls.ReturnJSPath(selectedTable, oAlbeRel, selectedTable.fileOrder, AuthToken, False)
        If String.IsNullOrEmpty(oAlbeRel.jsPath) Then
            Return oAlbeRel.name
        End If
        Return GetPreviewValueForSelectedField(oAlbeRel)
    End Function

    ''' <summary>
    ''' Getting the Table field ID from word table or math and it uses for fetching table from .dot file
    ''' </summary>
    ''' <returns>String</returns>
    Public Function GetIdOfTableField() As String
        ' Returns String.Empty when there is no active document or when an error was shown. An
        ' existing table keeps the id found in its tag; otherwise a fresh Guid string is returned,
        ' such as a 36-character "xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx".
        Dim lotalveRexument As TalveRexument = Nothing
        Dim idOfTable As String = String.Empty
        Try
            ' Getting the document
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(lotalveRexument) = LEAPFunctionResult.Failure Then
                Exit Try
            End If

            ' Getting the current table range
            Dim currentTableRange As Word.Range = WordTableFill.GetCurrentTableRangeIfFound(lotalveRexument.WordDocument)

            If currentTableRange Is Nothing Then
                ' The throw happens inside the Try, so the message reaches the user through
                ' ShowUnexpectedError and the method returns String.Empty.
                Throw New ApplicationException("This field can only be added within a table column")
            End If

            ' getting the table field id fromm current table range
            idOfTable = ReadTableFieldIdFromTag(currentTableRange)

            If String.IsNullOrEmpty(idOfTable) Then
                idOfTable = Guid.NewGuid().ToString()
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return idOfTable
    End Function

    ''' <summary>
    ''' Inserts or updates a single attribute, so calling it again with the same name overwrites the
    ''' value instead of adding a second attribute.
    ''' </summary>
    Private Sub UpdateTableFieldProperties(tableFieldElement As XElement, attributeName As String, value As String)
        If tableFieldElement.Attribute(attributeName) IsNot Nothing Then
            tableFieldElement.Attribute(attributeName).Value = value
        Else
            tableFieldElement.Add(New XAttribute(attributeName, value))
        End If
    End Sub

    ''' <summary>
    ''' Returns the structure according to selection Template type and get the unique id for table field
    ''' </summary>
    ''' <param name="currentTableRange"></param>
    ''' <returns>String</returns>
    Public Function ReadTableFieldIdFromTag(currentTableRange As Word.Range) As String
        ' Looks only at the first table in the range and at its first content control that is not
        ' a repeating section. That control's Tag must be a JSON object with a "type" property; an
        ' Id is read only when type equals "LEAPTableField". A Tag that is not JSON makes
        ' JObject.Parse throw to the caller.
        Dim idOfTable As String = String.Empty

        ' The controls are cast to Object, so the Type check in the lambda below is resolved
        ' late-bound.
        Dim repeatingContentControls = currentTableRange.Tables(1).Range.ContentControls.Cast(Of Object)
        ' Get the first content control of the table
        Dim selectedContentControl As Microsoft.Office.Interop.Word.ContentControl = repeatingContentControls.Where(Function(contentControl)
                                                                                                                        ' The content control should not be the repeating section
                                                                                                                        Return contentControl.Type <> Word.WdContentControlType.wdContentControlRepeatingSection
                                                                                                                    End Function).FirstOrDefault()

        If selectedContentControl IsNot Nothing Then
            Dim jsonObj As JObject = JObject.Parse(selectedContentControl.Tag)
            If CStr(jsonObj.Properties().SingleOrDefault(Function(p) p.Name = "type").Value) = "LEAPTableField" Then
                'Extracting the table field id from the content control tag
                idOfTable = CStr(jsonObj.Properties().SingleOrDefault(Function(p) p.Name = "Id").Value)
            End If
        End If
        Return idOfTable
    End Function

    ''' <summary>
    ''' Inserts a text control for one column in the row at the cursor, then turns that row into a
    ''' repeating section if it is not one already. With no templateData, the column maps a parent
    ''' field under TableColumn. With templateData, the path and name come from the template, under
    ''' TableCustomColumn, with empty field ids.
    ''' </summary>
    Private Sub AddRepeatingContentControl(oParentAlbeRel As AlbeRel, fieldName As String,
                                          oLEAPTableId As String, templateData As ElriZa.Content.TemplateData, uniqueId As String)

        Dim lotalveRexument As TalveRexument = Nothing
        Dim _contentControlService As ElriZa.Content.Interop.IContentControlService = New ElriZa.Content.Interop.ContentControlService()

        Try
            ' Getting the document
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(lotalveRexument) = LEAPFunctionResult.Failure Then
                Throw New BrilaTroException(String.Format("Unable to locate the {0} Document", PublicInformation.ApplicationName))
            End If

            ' Getting the custom XML part associated to word document
            Dim customPart As CustomXMLPart = LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(lotalveRexument.WordDocument, "http://LEAPWordTableFields.com")

            ' Getting the current table range
            Dim currentTableRange As Word.Range = WordTableFill.GetCurrentTableRangeIfFound(lotalveRexument.WordDocument)

            If currentTableRange Is Nothing Then
                Throw New ApplicationException("This field can only be added within a table column")
            End If

            Dim jsPath As String
            Dim oLEAPTableFieldId As String = ""
            Dim oAlbeRelId As String = ""
            Dim tableName As String = ""
            Dim arrayName As String
            Dim fieldMappingType As MappingType

            'Check if we are trying to Add a ContentControl for LEAP or Custom field
            If templateData Is Nothing Then
                jsPath = oParentAlbeRel.jsPath
                oLEAPTableFieldId = oLEAPTableId
                oAlbeRelId = oParentAlbeRel.id
                tableName = oParentAlbeRel.jsPath
                fieldMappingType = MappingType.TableColumn
            Else
                jsPath = templateData.Path
                tableName = templateData.Name
                fieldMappingType = MappingType.TableCustomColumn
            End If

            ' Note: Use Proper case for Field Name bcoz we are using it as a JSON key
            Dim oAlbeRelName As String = StrConv(fieldName, VbStrConv.ProperCase)

            ' For fieldName "firstname" this gives "/Value[1]/Item[1]/Firstname[1]", which maps
            ' the control to that element of the first item. The control's title becomes, for
            ' example, "parties.firstname".
            arrayName = $"/Value[1]/Item[1]/{oAlbeRelName}[1]"

            ' Inserting the Column based content control
            Dim oColContentControl As Microsoft.Office.Interop.Word.ContentControl = _contentControlService.AddContentControlTableFill(lotalveRexument.WordDocument, customPart, Word.WdContentControlType.wdContentControlText,
                                                                                                        uniqueId,
                                                                                                        jsPath, oLEAPTableFieldId, oAlbeRelId, currentTableRange, arrayName,
                                                                                                        tableName & "." & fieldName, oAlbeRelName, "",
                                                                                                        fieldMappingType
                                                                                                        )

            ' wdEndOfRangeRowNumber gives the 1-based row where the new control ends; that row is
            ' indexed out of the table and selected.
            Dim lastRange As Word.Range = currentTableRange.Tables(1).Rows.Item(oColContentControl.Range.Information(Word.WdInformation.wdEndOfRangeRowNumber)).Range
            lastRange.Select()

            ' A repeating section left by an earlier column means the row already repeats. In that
            ' case only the column control is added.
            Dim containText As Boolean = lastRange.ContentControls.Cast(Of Object).Select(Function(oRecord) DirectCast(oRecord, Microsoft.Office.Interop.Word.ContentControl)).
                                        Where(Function(oRecord) oRecord.Type = Word.WdContentControlType.wdContentControlRepeatingSection).
                                        Any()

            If Not containText Then
                'Add a Repeating Content Control for the Parent Properties
                'Get the Last cell from the new row
                Dim repeatingSectionRange As Word.Range = currentTableRange.Tables(1).Rows.Item(oColContentControl.Range.Information(Word.WdInformation.wdEndOfRangeRowNumber)).Range
                repeatingSectionRange.Select()

                'Add Content Control With Value As a repeating section from Column 1
                _contentControlService.AddContentControlTableFill(lotalveRexument.WordDocument, customPart, Word.WdContentControlType.wdContentControlRepeatingSection,
                                uniqueId, jsPath, oLEAPTableFieldId, oAlbeRelId, repeatingSectionRange, "/Value[1]/Item", tableName, "", "", fieldMappingType)

                'Refresh the field as it will append a 0 in the value for the contentControls. This will update the actual contents
                UpdateIfFieldUpdateList(lotalveRexument.GetTalveRexumentInfo(), oColContentControl)
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' Update custom xml part for table fill.
    ''' </summary>
    ''' <param name="templateData">table custom data</param>
    ''' <param name="uniqueId">unique id for XML part</param>
    ''' <param name="numRows">number of rows to be inserted on a click</param>
    ''' <param name="startIndex">starting index of empty item xml</param>
    Public Sub UpdateWordTableFillCustomXmlPart(templateData As ElriZa.Content.TemplateData, uniqueId As String, Optional numRows As Integer = 0, Optional startIndex As Integer = 0)
        Dim lotalveRexument As TalveRexument = Nothing
        Dim xmlCC As XElement = Nothing
        Dim itemElements As New List(Of XElement)

        Try
            ' Getting the document
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(lotalveRexument) = LEAPFunctionResult.Failure Then
                Exit Try
            End If

            _logger.Debug($"Updating the WordTable CustomXmlPart. PartName: {LEAPWordCustomPartTools.LeapCustomPartNamespaceTable}")

            ' Getting the custom XML part associated to word document
            Dim customPart As CustomXMLPart = LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(lotalveRexument.WordDocument, "http://LEAPWordTableFields.com")

            ' Create LeapWordTable customXmlPart if it's not exist
            If customPart Is Nothing Then
                ' The new part's root element uses the LeapCustomPartNamespaceTable namespace, so
                ' later lookups by namespace find it.
                customPart = lotalveRexument.WordDocument.CustomXMLParts.Add($"<?xml version=""1.0"" encoding=""utf-8"" ?><LEAPWordTableFields xmlns=""{LEAPWordCustomPartTools.LeapCustomPartNamespaceTable}""></LEAPWordTableFields>")
            End If

            ' Load Custom XML part content
            xmlCC = XElement.Parse(customPart.XML)


            'Adding this condition to restrict the duplicate items in word table custom part
            If Not xmlCC.ToString().Contains(uniqueId) Then

                ' Create a new service instance
                Dim templateDataService As ElriZa.Content.ITemplateDataService = New ElriZa.Content.TemplateDataService(Microsoft.Extensions.Logging.Abstractions.NullLogger(Of ElriZa.Content.TemplateDataService).Instance)

                ' Get item elements
                itemElements = templateDataService.GetItemElements(templateData.Value)

                Dim formatElement As XElement = GetFormatXmlUsingData(itemElements)
                Dim emptyFields As XElement = GetEmptyItemXmlUsingData(itemElements)

                ' Create tbl content control main element
                Dim wordTableCCElement As New XElement($"{ElriZa.Content.CustomXmlPartOpenXmlService.LeapTableElementName(uniqueId)}",
                                                       New XAttribute("FieldId", ""),
                                                       New XAttribute("TableId", ""),
                                                       New XAttribute("Id", uniqueId),
                                                       New XAttribute("Mapping", templateData.Path)
                                                       )

                ' Create tbl cc element
                ' Inside which add format and emptyValue elements
                wordTableCCElement.Add(<Value>
                                           <%= itemElements %>
                                       </Value>,
                                       <RawValue>
                                           <%= itemElements %>
                                       </RawValue>,
                                       formatElement,
                                       emptyFields)

                ' Add main cc element to root
                xmlCC.Add(wordTableCCElement)

                ' Remove the existing part
                customPart.Delete()

                ' Insert the new part
                lotalveRexument.WordDocument.CustomXMLParts.Add(xmlCC.ToString(SaveOptions.DisableFormatting Or SaveOptions.OmitDuplicateNamespaces))
            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    ''' When the field carries a schema, the schema takes precedence over sample data.
    ''' </summary>
    Private Function GetFormatXml(oAlbeRel As AlbeRel, itemElements As List(Of XElement)) As XElement
        If oAlbeRel.HasSchema() Then
            Return GetFormatXmlUsingSchema(oAlbeRel)
        Else
            Return GetFormatXmlUsingData(itemElements)
        End If
    End Function

    ''' <summary>
    ''' Adds one element per property of the first item schema, named in ProperCase and carrying
    ''' Format="null" as a literal string. Without schema items, an empty Formats element is
    ''' returned.
    ''' </summary>
    Private Function GetFormatXmlUsingSchema(oAlbeRel As AlbeRel) As XElement
        Dim formatEle As XElement = <Formats></Formats>
        Dim oFormatElements As XElement = New XElement(formatEle)

        If oAlbeRel.HasSchema() AndAlso oAlbeRel.fieldSchema.Items IsNot Nothing AndAlso oAlbeRel.fieldSchema.Items.Count > 0 Then
            For Each propertySchema In oAlbeRel.fieldSchema.Items(0).Properties
                If Not oFormatElements.Elements(propertySchema.Key).Any() Then
                    oFormatElements.Add(<<%= StrConv(propertySchema.Key, VbStrConv.ProperCase) %> Format=<%= "null" %>></>)
                End If
            Next
        End If

        Return oFormatElements
    End Function

    ''' <summary>
    ''' Takes the union of the child element names across all items, in first-seen order. For
    ''' example, items with Name, Age and with Name, City give Formats holding Name, Age and City,
    ''' each with Format="null".
    ''' </summary>
    Private Function GetFormatXmlUsingData(itemElements As List(Of XElement)) As XElement
        Dim formatEle As XElement = <Formats></Formats>
        Dim oFormatElements As XElement = New XElement(formatEle)

        'Generate child elements using itemElements
        For Each itemElement In itemElements
            If itemElement.HasElements Then
                For Each childElement In itemElement.Elements()
                    If Not oFormatElements.Elements(childElement.Name.LocalName).Any() Then
                        oFormatElements.Add(<<%= childElement.Name %> Format=<%= "null" %>></>)
                    End If
                Next
            End If
        Next

        Return oFormatElements
    End Function

    ''' <summary>
    ''' Chooses between the schema and data versions the same way GetFormatXml does.
    ''' </summary>
    Private Function GetEmptyItemXml(oAlbeRel As AlbeRel, itemElements As List(Of XElement)) As XElement
        If oAlbeRel.HasSchema() Then
            Return GetEmptyItemXmlUsingSchema(oAlbeRel)
        Else
            Return GetEmptyItemXmlUsingData(itemElements)
        End If
    End Function

    ''' <summary>
    ''' Produces EmptyValue containing one Item with an empty child element per schema property,
    ''' named in ProperCase to match the column XPath.
    ''' </summary>
    Private Function GetEmptyItemXmlUsingSchema(oAlbeRel As AlbeRel) As XElement
        Dim emptyValueEle As XElement = <EmptyValue></EmptyValue>
        Dim oEmptyValueEle As XElement = New XElement(emptyValueEle)

        Dim itemEle As XElement = <Item></Item>
        Dim oItemEle As XElement = New XElement(itemEle)

        If oAlbeRel.HasSchema() AndAlso oAlbeRel.fieldSchema.Items IsNot Nothing AndAlso oAlbeRel.fieldSchema.Items.Count > 0 Then
            For Each propertySchema In oAlbeRel.fieldSchema.Items(0).Properties
                If Not oItemEle.Elements(propertySchema.Key).Any() Then
                    Dim elementName = StrConv(propertySchema.Key, VbStrConv.ProperCase)
                    oItemEle.Add(<<%= elementName %>></>)
                End If
            Next
        End If

        oEmptyValueEle.Add(oItemEle)
        Return oEmptyValueEle

    End Function

    ''' <summary>
    ''' Only the first item's shape is used, so a property that appears only in later items is
    ''' missing here, unlike the Formats union. The XElement constructor makes a deep copy, so the
    ''' source item is left untouched.
    ''' </summary>
    Private Function GetEmptyItemXmlUsingData(itemElements As List(Of XElement)) As XElement
        Dim emptyValueEle As XElement = <EmptyValue></EmptyValue>
        Dim oEmptyValueEle As XElement = New XElement(emptyValueEle)

        If itemElements.Count > 0 Then
            Dim firstItem As XElement = itemElements(0)
            Dim emptyItem As XElement = New XElement(firstItem)
            ' Setting Value replaces each direct child's content with empty text, which also
            ' removes any nested elements while keeping attributes. An empty list yields a bare
            ' Item instead.
            For Each element In emptyItem.Elements()
                element.Value = String.Empty
            Next
            oEmptyValueEle.Add(emptyItem)
        Else
            oEmptyValueEle.Add(<Item></Item>)
        End If

        Return oEmptyValueEle
    End Function

    ''' <summary>
    ''' The table is matched by exact tableName, taking the first match. The path is resolved only
    ''' to confirm that the field can be reached; the insert call receives the table and the field.
    ''' A BrilaTroException is shown as an expected error, and anything else as an unexpected one.
    ''' </summary>
    Public Sub InsertCheckboxContentControl(oAlbeRel As AlbeRel, tables As List(Of LEAPTable), selectedTableName As String, fileOrder As String, authToken As String, matterGuid As Guid)
        Try
            ' Get selected table
            Dim selectedTable As LEAPTable = tables.Where(Function(oRecord) oRecord.tableName = selectedTableName).FirstOrDefault()

            'If there is no field or table selected then exit.
            If selectedTable Is Nothing OrElse oAlbeRel Is Nothing Then
                Exit Sub
            End If

            Dim oTalveRex As TalveRexument = Nothing
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex) = LEAPFunctionResult.Failure Then
                Exit Sub
            End If

            'Get the JS path for the selected field
            'We are taking the path because for Multi level JSON cases we are not able to pass data in the next level if we do.
            Dim jsPath As String = WordContentControls.ReturnJSPath(selectedTable, oAlbeRel, fileOrder, authToken, False, oTalveRex.UseRenraRiaServices)
            If String.IsNullOrEmpty(jsPath) Then
                MsgBox("Could not retrieve the JS Path for the selected LEAP Field.", vbInformation, My.AutomationSettings.ApplicationName)
                Exit Sub
            End If

            ' The type check ignores case. A non-boolean field raises BrilaTroException, which is
            ' shown as an expected error below.
            If oAlbeRel.dataType.ToLower.Equals("boolean") Then
                'Insert content control
                WordContentControls.WordContentControls.InsertContentControl(selectedTable, oAlbeRel, matterGuid, authToken, False, True, False)
            Else
                Throw New BrilaTroException("This feature is only available for fields with boolean values")
            End If
        Catch loex As BrilaTroException
            _logger.Error(loex)
            ErrorHandlerUtils.ShowExpectedError(loex, My.AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' The schema version is tried first. It returns False only when the node's tag has no AlbeRel
    ''' or no schema, and only then are children built from live data.
    ''' </summary>
    Public Sub HandleTreeNodeExpand(tvFields As TreeView, node As TreeNode, leapTable As LEAPTable, fileOrder As String, authToken As String, matterGuid As Guid)
        If HandleTreeNodeExpandUsingSchema(tvFields, node, leapTable, fileOrder, authToken, matterGuid) Then Return
        HandleTreeNodeExpandUsingData(tvFields, node, leapTable, fileOrder, authToken, matterGuid)
    End Sub

    ''' <summary>
    ''' Resolves the table by exact name. When no table matches, nothing happens and the node keeps
    ''' its placeholder child.
    ''' </summary>
    Public Sub HandleTreeNodeExpand(tvFields As TreeView, node As TreeNode, tables As List(Of LEAPTable), selectedTableName As String, fileOrder As String, authToken As String, matterGuid As Guid)
        Dim selectedTable As LEAPTable = tables.Where(Function(oRecord) oRecord.tableName = selectedTableName).FirstOrDefault()

        'If there is no field or table selected then exit.
        If selectedTable Is Nothing Then
            Exit Sub
        End If

        If HandleTreeNodeExpandUsingSchema(tvFields, node, selectedTable, fileOrder, authToken, matterGuid) Then Return
        HandleTreeNodeExpandUsingData(tvFields, node, selectedTable, fileOrder, authToken, matterGuid)
    End Sub

    ''' <summary>
    ''' Fetches the array field's live value, parses it as a JSON array and adds one child node per
    ''' property of the first element. The node shows "Loading..." in edit mode while the value is
    ''' fetched.
    ''' </summary>
    Private Sub HandleTreeNodeExpandUsingData(tvFields As TreeView, node As TreeNode, oLeapTable As LEAPTable, fileOrder As String, authToken As String, matterGuid As Guid)
        ' The Object tag is converted to AlbeRel at run time; a node without a tag returns at
        ' once.
        Dim selectedAlbeRel As AlbeRel = node.Tag
        If selectedAlbeRel Is Nothing Then Return

        Dim oTalveRex As TalveRexument = Nothing
        ' This exception is not caught here, so it propagates to the caller of
        ' HandleTreeNodeExpand.
        If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex) = LEAPFunctionResult.Failure Then
            Throw New BrilaTroException($"Unable to locate the {PublicInformation.ApplicationName} Document")
        End If

        Dim jsPath = WordContentControls.ReturnJSPath(oLeapTable, selectedAlbeRel, fileOrder, authToken, , oTalveRex.UseRenraRiaServices)
        Dim oParentNodeText = node.Text

        Dim values As String = Nothing ' Get Values based on child nodes
        If String.IsNullOrWhiteSpace(values) Then
            node.Nodes.Clear()
            tvFields.LabelEdit = True
            node.Text = "Loading..."
            node.BeginEdit()

            values = selectedAlbeRel(oTalveRex.GetTalveRexumentInfo())
            _logger.Debug($"Fetching the field value from the js Engine. Field path: {jsPath} | Result value: {values}")

            ' An empty array or a blank value only shows a warning and returns; no child nodes are
            ' added.
            If values = "[]" Or String.IsNullOrWhiteSpace(values) Then
                values = String.Empty
                MessageBox.Show("No data found for this element.", PublicInformation.ApplicationName,
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.Warning)
                Return
            End If

            ' The value must parse to a JSON array, or DirectCast throws. For example,
            ' '[{"firstName":"A","age":3}]' yields the children "Firstname" and "Age", tagged with
            ' docNames "firstName" and "age".
            Dim jsonData As JArray = DirectCast(JsonConvert.DeserializeObject(values), JArray)

            If jsonData.Any Then
                ' Only the first element is read, so keys that appear only in later elements never
                ' become columns.
                Dim singleData = jsonData.FirstOrDefault() ' to use single value from array 
                For Each prop As JProperty In singleData.Children()
                    ' The node text is proper-cased, while the Tag's field keeps the raw property name.
                    node.Nodes.Add(StrConv(prop.Name, VbStrConv.ProperCase)).Tag = New AlbeRel() With {
                        .name = StrConv(prop.Name, VbStrConv.ProperCase),
                        .docName = prop.Name
                    }
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True whenever a schema exists, even for a non-array schema. That case clears the
    ''' node, adds no children and still skips the data fallback.
    ''' </summary>
    Private Function HandleTreeNodeExpandUsingSchema(tvFields As TreeView, node As TreeNode, oLeapTable As LEAPTable, fileOrder As String, authToken As String, matterGuid As Guid) As Boolean
        Dim selectedAlbeRel As AlbeRel = node.Tag
        If selectedAlbeRel Is Nothing OrElse selectedAlbeRel.fieldSchema Is Nothing Then
            Return False
        End If

        node.Nodes.Clear()
        tvFields.LabelEdit = True
        node.Text = "Loading..."
        node.BeginEdit()

        If selectedAlbeRel.fieldSchema.Type = JSchemaType.Array AndAlso selectedAlbeRel.fieldSchema.Items.Count > 0 Then
            For Each oProperty In selectedAlbeRel.fieldSchema.Items(0).Properties
                ' Hidden schema properties are skipped. The display name is the property's
                ' Description, or else the key made human-readable, while docName keeps the raw
                ' key for mapping. A missing Format becomes an empty string.
                If Not oProperty.Value.IsHidden() Then
                    Dim child As New AlbeRel()
                    If oProperty.Value.Format IsNot Nothing Then
                        child.format = oProperty.Value.Format
                    Else
                        child.format = String.Empty
                    End If
                    If oProperty.Value.Description Is Nothing Then
                        child.name = oProperty.Key.ConvertToHumanReadable()
                    Else
                        child.name = oProperty.Value.Description
                    End If
                    child.docName = oProperty.Key
                    node.Nodes.Add(child.name).Tag = child
                End If
            Next
        End If

        Return True
    End Function

End Module
