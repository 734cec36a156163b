Imports Newtonsoft.Json.Linq
Imports ElriZa.Services
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Logging
Imports ElriZa.Services.DI
Imports ElriZa.Content.Interop
Imports ElriZa.Content.Models
Imports ElriZa.Content.Repository
Imports ElriZa.Content.Contracts.Models
Imports BrilaTro.OfficeApplications.Word
Imports ElriZa.Content.SelriTixter
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Word = Microsoft.Office.Interop.Word

Namespace WordContentControls
''' <summary>
''' Word content-control helpers. Public entry points catch their own errors, log them and report
''' failure through LEAPFunctionResult or an empty value.
''' </summary>
Public Module WordContentControls
	''' <summary>
	''' Signature fields are red when shown and white when hidden. Text in the hidden colour is also
	''' given hidden formatting.
	''' </summary>
	Private m_SignatureColorVisible As Word.WdColor = Word.WdColor.wdColorRed
	Private m_SignatureColorHidden As Word.WdColor = Word.WdColor.wdColorWhite
    Private Const PLACEHOLDERTEXT As String = "          "
    Private Const UNBOUNDFIELDTAG As String = "formtextbox"
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordContentControls")

    ''' <summary>
    ''' Checks to see if the word version supports content controls, and whether
    ''' the TalveRex is in compatibility mode
    ''' </summary>
    ''' <param name="oTalveRex">LEAP Document Object</param>
    ''' <returns>documents compatibility mode, if CanUpgrade TalveRex can be upgraded to the latest version</returns>
    Public Function CheckContentControlsCompatibility(ByVal oTalveRex As TalveRexument) As Boolean
        Dim oDocumentCompatibilityService As IDocumentCompatibilityService = ServiceLocator.Resolve(Of IDocumentCompatibilityService)
        ' Returns False only when the user declines the upgrade. It throws when no upgrade is
        ' possible, and returns True when content controls are already supported or after a
        ' successful upgrade.
        If oDocumentCompatibilityService.SupportsContentControls(oTalveRex.WordDocument) = False Then
            If oDocumentCompatibilityService.CanUpgrade(oTalveRex.WordDocument) Then
                If MsgBox("Do you want to upgrade to the latest version to enable content controls and other new features of Word?" + vbCrLf + vbCrLf + _
                          "While you'll get to use all new features in Word, this may cause minor layout changes. " + _
                          "If you prefer not to upgrade, press cancel.", vbOKCancel + vbCritical + vbQuestion, My.AutomationSettings.ApplicationName) = vbOK Then
                    'Bring doc to latest version
                    oDocumentCompatibilityService.UpgradeToLatest(oTalveRex.WordDocument)
                Else
                    Return False
                End If
            Else
                ' Document cannot be upgraded, and does not support content controls
                ' This should only happen when using a pre-2003 version of word.
                Throw New ApplicationException("Your version of Word does not support content controls.")
            End If
        End If

        Return True
    End Function

    Public Function ReturnContentControlValue(ByVal oContentControl As Object, ByVal sValue As String) As String
        Dim sOldvalue As String = sValue
        ' Only the CR+LF pair and the vertical tab are rejected. This runs before the empty check,
        ' so the value must not be Nothing.
        If sOldvalue.Contains(vbCrLf) OrElse sOldvalue.Contains(vbVerticalTab) Then
            Throw New Exception("ElriZa does not support vertical tabs or line feeds. Please contact LEAP Content.")
        End If

        'Insert a space if value is not present.
        If String.IsNullOrEmpty(sValue) Then
            ' Late-bound on Object. With no control, or with an XML-mapped control, a single space
            ' fills the empty value. An unmapped control gets five spaces so it stays visible and
            ' clickable.
            If IsNothing(oContentControl) OrElse Not String.IsNullOrEmpty(oContentControl.XMLMapping.Xpath) Then
                sOldvalue = " "
            Else
                sOldvalue = "     "
            End If
        End If

        Return sOldvalue
    End Function


    ''' <summary>
    ''' Check if LEAP Field Content Control Exists
    ''' </summary>
    ''' <param name="tag"></param>
    ''' <param name="selectPlaceholder"></param>
    ''' <returns></returns>
    Public Function IsPlaceholderFieldExists(tag As String, selectPlaceholder As Boolean) As Boolean
        'check if there is a content control
        Dim oDoc As TalveRexument = Nothing
        Try
            ' Get the active Word document as a LEAP document
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oDoc, True) = LEAPFunctionResult.Failure Then
                Return False
            End If
            Dim contentControlToFill As Word.ContentControl = ContentControlUtils.GetContentControlByTag(oDoc.WordDocument, tag)

            If contentControlToFill Is Nothing Then
                Return False
            End If

            ' When requested, selecting the control moves the user's cursor as a side effect of the check.
            If selectPlaceholder Then
                contentControlToFill.Range.Select()
            End If

            Return True
        Catch ex As Exception
            ' The error is shown to the user, and the method then falls through to return False.
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Insert LEAP Field Content Control
    ''' </summary>
    ''' <param name="title"></param>
    ''' <param name="placeholdertext"></param>
    ''' <param name="tag"></param>
    ''' <returns></returns>
    Public Function InsertPlaceholderContentControl(title As String, placeholdertext As String, tag As String) As LEAPFunctionResult
        Dim Result As LEAPFunctionResult = LEAPFunctionResult.Failure
        'insert field on the cursor
        Dim oDoc As TalveRexument = Nothing
        Try
            ' Get the active Word document as a LEAP document
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oDoc, True) = LEAPFunctionResult.Failure Then
                Return Result
            End If
            Dim ccService As IContentControlService = New ContentControlService()
            ccService.AddUnboundContentControl(oDoc.WordDocument, title, placeholdertext, tag)
            Result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Insert unbound LEAP Field Content Control
    ''' </summary>
    ''' <param name="title"></param>
    ''' <returns></returns>
    Public Function InsertUnboundContentControl(ByVal title As String) As LEAPFunctionResult
        Dim Result As LEAPFunctionResult = LEAPFunctionResult.Failure
        'insert field on the cursor
        Dim oDoc As TalveRexument = Nothing
        Try
            ' Get the active Word document as a LEAP document
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oDoc, True) = LEAPFunctionResult.Failure Then
                Return Result
            End If

            ' A blank title falls back to "Field1". It is then made unique against the titles of
            ' existing unbound controls, so repeated inserts never share a title.
            If (String.IsNullOrWhiteSpace(title)) Then
                title = "Field1"
            End If

            title = GetNextTitle(oDoc.WordDocument, title)
            Dim ccService As IContentControlService = New ContentControlService()
            ccService.AddUnboundContentControl(oDoc.WordDocument, title, PLACEHOLDERTEXT, UNBOUNDFIELDTAG)
            Result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return Result
    End Function
    Private Function GetNextTitle(ByVal document As Word.Document, ByVal title As String) As String
        Dim allControls = ContentControlUtils.GetAllUnboundContentControls(document)
        Dim existingNames = allControls.Select(Function(cc) cc.Title).ToList()
        Return ParameterNaming.MakeNameUnique(title, existingNames)
    End Function
	
	Private Function GetFieldType(ByVal objTag As JObject) As String
		Dim tagReader As New JObjectReader
		Dim FieldType As String = tagReader.ReadJObjectProperty(objTag, "type")

		' An explicit "type" wins. Otherwise the kind is inferred from a case-sensitive match on
		' xPath, and an empty string means neither marker was found.
		If String.IsNullOrWhiteSpace(FieldType) Then
			Dim xPath As String = tagReader.ReadJObjectProperty(objTag, "xPath")
			If xPath.Contains("AlbeRel") Then
				Return "AlbeRel"
			ElseIf xPath.Contains("LEAPTableField") Then
				Return "LEAPTableField"
			Else
				Return String.Empty
			End If
		Else
			Return FieldType
		End If
	End Function

	Public Function GetPreviewValueForSelectedField(ByVal oAlbeRel As AlbeRel) As String

		Dim sPreviewValue As String = String.Empty
		Dim oTalveRex As TalveRexument = Nothing
		Try
			'Load matching field
			If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex, True) = LEAPFunctionResult.Failure Then
				Return sPreviewValue
			End If

			' Any failure, including no active document, yields an empty preview value.
			sPreviewValue = oAlbeRel(oTalveRex.GetTalveRexumentInfo)

		Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
		Return sPreviewValue
	End Function

    Public Sub InsertContentControl(fieldName As String, fieldId As String, tableName As String, tableId As String, fileOrder As String, jspath As String)
        Dim oTalveRex As TalveRexument = Nothing
        If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex, True) = LEAPFunctionResult.Failure Then
            Return
        End If
        Dim ccService As IContentControlService = New ContentControlService()
        ccService.GetContentControlTitle(tableName, fieldName, fileOrder, jspath, Nothing)
    End Sub

    Public Function InsertContentControl(ByVal oLEAPTable As LEAPTable, ByVal oAlbeRel As AlbeRel, ByVal MatterGuid As Guid, ByVal AuthToken As String, Optional IsSignatureField As Boolean = False, Optional isCheckbox As Boolean = False, Optional isRichText As Boolean = False) As LEAPFunctionResult
        Dim Result As LEAPFunctionResult = LEAPFunctionResult.Failure

        'insert field on the cursor
        Dim oTalveRex As TalveRexument = Nothing

        Dim sFieldID As String = Guid.NewGuid.ToString
        Try
            ' Get the active Word document as a LEAP document
            If OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex, True) = LEAPFunctionResult.Failure Then
                Return Result
            End If

            'Create LEAP Field
            Dim newField As ElriZa.Content.Models.AlbeRel = CreateAlbeRel(oLEAPTable, oAlbeRel, MatterGuid, isCheckbox, isRichText)

            'insert as content control
            Dim ccService As IContentControlService = New ContentControlService()
            Dim strTitle As String = ccService.GetContentControlTitle(oLEAPTable.docName,
                oAlbeRel.docName,
                oLEAPTable.fileOrder,
                oAlbeRel.jsPath,
                oAlbeRel.Op)
            Dim documentInfo As ITalveRexumentInfo = oTalveRex.GetTalveRexumentInfo()
            Dim sSourceValue As String = oAlbeRel(documentInfo)

            ' The unformatted value is kept as RawValue. Value below holds the formatted form.
            newField.RawValue = sSourceValue

            'Apply xli format presets
            Dim formatService As New ElriZa.Content.SelriTixter.SelriTixService(My.AutomationSettings.LEAPServerLocation.ToString, My.AutomationSettings.CurrencyCode)
            Dim fieldFormatter As New ElriZa.Content.SelriTixter.SelriTixter(formatService.GetCultureString())
            ' Formatting uses newField.Format, so checkboxes get "*lower" and other fields an
            ' empty format.
            Dim sFormattedValue As String = fieldFormatter.GetFormattedValue(sSourceValue, newField.Format, "")
            ' Rich text is converted to OOXML only after formatting, so the formatter always works
            ' on the plain value.
            If newField.IsRichText Then
                newField.Value = ElriZa.Content.Models.AlbeRel.TransformToRichTextOOXml(sFormattedValue)
            Else
                newField.Value = sFormattedValue
            End If

            Dim contentControl As Word.ContentControl = ccService.AddContentControl(oTalveRex.WordDocument,
                newField,
                oLEAPTable.fileOrder,
                strTitle,
                Nothing, isCheckbox, newField.IsRichText, "")

            If IsSignatureField Then
                ' For E Signature Fields LEAP adds the ContentControl as well as a LeapSigature object inside the CustomXml parts
                Dim signature As ElriZa.Content.Models.LeapSignature = New ElriZa.Content.Models.LeapSignature() _
                With {
                    .Id = newField.Id,
                    .FieldName = oAlbeRel.docName,
                    .Path = oAlbeRel.jsPath
                    }

                Dim cxmlPartService As ICustomXmlPartService = New CustomXmlPartService()
                ' The signature entry shares newField.Id with the control's tag.
                ' ChangeContentControlSignatureColors relies on this to find signature controls.
                cxmlPartService.AddSignatureCustomXml(oTalveRex.WordDocument, signature)

                Dim signatureXmlFieldtextRange = contentControl.Range.Duplicate()
                ' Adds a space just after the control so the range below has a character to cover
                ' past its end.
                signatureXmlFieldtextRange.Start = contentControl.Range.End + 1
                signatureXmlFieldtextRange.End = contentControl.Range.End + 1
                signatureXmlFieldtextRange.Text = " "

                Dim signatureFieldRange = contentControl.Range.Duplicate()
                ' Covers one character on each side of the control so the colour and visibility
                ' reach its boundaries.
                signatureFieldRange.Start = contentControl.Range.Start - 1
                signatureFieldRange.End = contentControl.Range.End + 1

                ' Make sure the ESignature Fields Test is visible if we are inserting a ESignature Field
                If oTalveRex.IsESignatureFieldsVisible = False Then oTalveRex.ShowESignatureFields()

                ' Make the text visible
                signatureFieldRange.Font.Color = m_SignatureColorVisible
                ' Clears any hidden formatting the surrounding text may have passed on to the new
                ' field.
                signatureFieldRange.Font.Hidden = 0
            End If
            WordInsertFieldCommon.UpdateIfFieldUpdateList(documentInfo, contentControl)
            Result = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return Result


    End Function


    ''' <summary>
    ''' Create a AlbeRel for insert as Content Control
    ''' </summary>
    ''' <param name="oLEAPTable"></param>
    ''' <param name="oAlbeRel"></param>
    ''' <returns></returns>
	Private Function CreateAlbeRel(ByVal oLEAPTable As LEAPTable, ByVal oAlbeRel As AlbeRel, ByVal MatterGuid As Guid, ByVal IsCheckBox As Boolean, ByVal IsRichText As Boolean) As ElriZa.Content.Models.AlbeRel
        Dim albeRelGuid As String = Guid.NewGuid.ToString
        Dim newfield As New ElriZa.Content.Models.AlbeRel() _
                With {
            .Mapping = oAlbeRel.jsPath,
                 .MappingType = ElriZa.Content.Contracts.Models.MappingType.PropertyJsPath,
                .Id = albeRelGuid,
                .TableId = oLEAPTable.id,
                .FieldId = oAlbeRel.id,
                .Type = oAlbeRel.dataType,
                .FileOrder = oLEAPTable.fileOrder,
                .Op = oAlbeRel.Op
            }

        If IsCheckBox Then
            ' The lowercase format is applied when the value is formatted in InsertContentControl.
            newfield.Format = "*lower"
        Else
            newfield.Format = String.Empty
        End If

        newfield.IsRichText = IsRichText
        Return newfield
    End Function


    Private Sub ChangeContentControlColor(ByVal cc As Word.ContentControl, ByVal color As Word.WdColor)
        Dim newRange = cc.Range.Duplicate()
        newRange.Start = newRange.Start + (cc.Range.End + 1)
        newRange.End = cc.Range.End + 1
        newRange.Text = " "

        Dim fontRange = cc.Range.Duplicate()
        ' Colour and visibility change only when the colour differs. Hidden is set only for the
        ' hidden colour, so recolouring to white also hides the text.
        If fontRange.Font.Color <> color Then
            fontRange.Font.Color = color
            fontRange.Font.Hidden = IIf(color = m_SignatureColorHidden, 1, 0)
        End If
    End Sub

    ''' <summary>
    ''' Ask user to replace reference in Insert pane during replace if crossreference found in Questions,Functions, of Conditional Fields. 
    ''' </summary>
    ''' <param name="result">Result from ReplaceService to pass if cross reference found.</param>
    ''' <returns>Users choice of replacing crossreference or not,in insert pane along with original cross reference.</returns>
    Private Function AskUserReplaceReferenceInRobin(ByVal result As GetFieldsToReplaceResult) As DialogResult
        Dim prompt = "References found in:" + vbCrLf + vbCrLf

        If result.ReplaceRefLeapAsk Then
            prompt += "Questions" & vbCrLf
        End If
        If result.ReplaceRefFunctions Then
            prompt += "Calculations" & vbCrLf
        End If

        If result.ReplaceRefConditionalFields Then
            prompt += "Conditional Fields" & vbCrLf
        End If

        prompt += vbCrLf & "Do you want to replace those references too?"
        ' MsgBoxResult and DialogResult share the values for Yes (6), No (7) and Cancel (2), so
        ' the cast keeps the user's choice.
        Return CType(MsgBox(prompt, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, My.AutomationSettings.ApplicationName), DialogResult)
    End Function

    Public Function ReturnJSPath(ByVal oTable As LEAPTable, ByRef oAlbeRel As AlbeRel, ByVal fileOrder As String, ByVal AuthToken As String, Optional ByVal forceUpdate As Boolean = False, Optional ByVal useRenraRiaServices As Boolean = False) As String
        If forceUpdate = False AndAlso oAlbeRel.jsPath <> String.Empty Then
            Return oAlbeRel.jsPath
        ElseIf oAlbeRel.IsApiTableField() Then
			' AlbeRel returned by Robin is in fact a LeapTableField, which contains a valid js path
            Return oAlbeRel.jsPath
        Else
            Dim jsPath As String = ""
            Dim json As New JObject
            Dim oSW As New Stopwatch
            Dim oLeapNodeResult As New JObject
            Dim Result As LEAPFunctionResult = LEAPFunctionResult.Failure
            Try
                oSW.Start()
                ' Chooses the design or the services backend for the path lookup.
                Dim calcService As ICalcApiService = ServiceLocator.Resolve(Of LocalCalcServiceFactory).Resolve(If(useRenraRiaServices, CommunicationServiceType.RenraRia, CommunicationServiceType.LeapServices))

                Dim definition As New ValbeLio.Api.Model.FieldDefinition() With
                {
                    .TableId = oTable.id,
                    .FieldId = oAlbeRel.id,
                    .FileOrder = oTable.fileOrder
                }
                ' Blocks on the task. On any failure the error is logged, an empty string is
                ' returned and oAlbeRel.jsPath keeps its old value.
                jsPath = calcService.GetJsPath(AuthToken, definition).Result
                ' oAlbeRel is ByRef, so the fetched path is cached on the caller's field and
                ' reused by later calls without forceUpdate.
                oAlbeRel.jsPath = jsPath
                Result = LEAPFunctionResult.Success
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
            oSW.Stop()
            _logger.Debug(String.Format("ReturnJSPath: {0} ({1})", Result.ToString, oSW.Elapsed.ToString))
            Return jsPath
        End If
    End Function

    Private Function GetIdFromTag(ByVal tag As String) As String
        'read the Id tag from LEAP Content Control JsonTag
        Dim fieldId As String = String.Empty
        Try
            Dim jsonTag = TryGetJsonTag(tag)
            If jsonTag Is Nothing Then
                Return fieldId
            End If
            ' SelectToken matches "Id" case-sensitively, so a tag with "id" yields no field id.
            Dim token = jsonTag.SelectToken("Id")
            If token IsNot Nothing Then
                fieldId = token.ToString()
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return fieldId
    End Function

    Public Sub ChangeContentControlSignatureColors(ByVal doc As Word.Document, ByVal color As Word.WdColor)
		Dim service As New CustomXmlPartService()
		Dim signaturesFromCustomXml As IEnumerable(Of ElriZa.Content.Models.LeapSignature) = service.GetSignaturesFromCustomXml(doc)
        Dim fieldIds = signaturesFromCustomXml.Select(Function(s) s.Id).ToList()
        Dim processedFields As Integer = 0

        For Each cc As Word.ContentControl In doc.ContentControls
            ' A tag that is not JSON, or JSON without an "Id" token, gives an empty id, which only
            ' matches a signature whose Id is also empty.
            Dim fieldId As String = GetIdFromTag(cc.Tag)
            If fieldIds.Contains(fieldId) Then
                ChangeContentControlColor(cc, color)
                processedFields += 1
            End If

            'If all e-signes are hanlded, then exit.
            If processedFields >= fieldIds.Count Then Return
        Next
    End Sub

    ''' <summary>
    ''' Try to parse the contentControls tag as a JSON string
    ''' </summary>
    ''' <param name="tag"></param>
    ''' <returns>jsonTag if tag is JSON; nothing otherwise</returns>
    Private Function TryGetJsonTag(ByVal tag As String) As JObject
        Dim jsonTag As JObject = Nothing
        Try
            jsonTag = JObject.Parse(tag)
        Catch ex As Exception
            ' Not json tag, return nothing rather than error
            _logger.ForContext("Tag", tag, False).Debug(ex, Nothing)
        End Try
        Return jsonTag
    End Function

    ''' <summary>
    ''' Carries out the "Replace Reference" operation necessary after a deletion / move / existing field is removed
    ''' </summary>
    ''' <param name="oTalveRex"></param>
    ''' <param name="oReplaceReferencesXML"></param>
    ''' <returns>True unless you click cancel at some stage</returns>
    Public Async Function ReplaceReferencesAsync(ByVal oTalveRex As TalveRexument, ByVal oReplaceReferencesXML As XElement) As Task(Of Boolean)
        Try
            ' A missing element yields Nothing, not an exception.
            Dim Current_File_Code As String = oReplaceReferencesXML.<Current_File_Code>?.Value
            Dim Current_File_Order As String = oReplaceReferencesXML.<Current_File_Order>?.Value
            Dim New_File_Code As String = oReplaceReferencesXML.<New_File_Code>?.Value
            Dim New_File_Order As String = oReplaceReferencesXML.<New_File_Order>?.Value
            ' The deletion branch is chosen by comparing the current file code with this value.
            Dim IsDeleted As String = "-3"
            Dim customXmlService As New CustomXmlPartService()
            Dim ccService As IContentControlService = New ContentControlService()

            Dim sNew_Doc_Table_Name As String = oReplaceReferencesXML.<New_Doc_Table_Name>?.Value
            Dim datastore As IDataStore = New WordDocumentDataStore(oTalveRex.WordDocument)

            If Current_File_Code = IsDeleted Then
                ' If a field from the default table is deleted then remove the default field
                'Robin uses the customerXmlPart to store the DefaultTableId
                'But the DefaultTableInfo CustomerXmlPart is used within the controls collection to indicate the defaultTableID
                'So we need to bring applicable data from Robin into the control info so the merge code uses it instead
                oTalveRex.DefaultTableId = New_File_Code
                oTalveRex.DefaultTableOrder = New_File_Order

                'NOTE:  When removing the default table we need to change the default table of the document back to default
                Dim defaultTableXmlService As ICustomXmlService = ServiceLocator.Resolve(Of ICustomXmlService)
                ' A blank table id clears the stored default. Otherwise it is written as
                ' "id;order", e.g. "42;1".
                defaultTableXmlService.UpdateDefaultTable(oTalveRex.WordDocument,
                    If(String.IsNullOrWhiteSpace(oTalveRex.DefaultTableId) AndAlso
                        String.IsNullOrWhiteSpace(oTalveRex.DefaultTableId),
                    String.Empty,
                    $"{oTalveRex.DefaultTableId};{oTalveRex.DefaultTableOrder}"))
                Dim documentData As TalveRexumentData = defaultTableXmlService.UpdateTalveRexumentData(oTalveRex.GetTalveRexumentInfo(), datastore, False, False)
                ' Document data is saved only when the service returns it, so the defaults set
                ' above can be lost if it returns Nothing.
                If documentData IsNot Nothing Then
                    documentData.DefaultTableId = oTalveRex.DefaultTableId
                    documentData.DefaultTableOrder = oTalveRex.DefaultTableOrder
                    defaultTableXmlService.SaveTalveRexumentData(documentData, datastore)
                End If
            Else
                ' True means stop here: neither the stored nor the open-document content controls
                ' are changed, and the merge below is skipped.
                If Await ReplaceReferencesRobinAsync(datastore, oTalveRex.InternalGUID.ToString(), oTalveRex.LEAPAuthToken, Current_File_Code, Current_File_Order,
                    New_File_Code, New_File_Order) Then
                    Return True
                End If

                'refresh cc list, return if user selects as such at replace reference
                Dim xListMissingFields As IList(Of String) = customXmlService.GetFieldsToReplace(datastore, Current_File_Code, Current_File_Order)
                ' On failure this is an empty or partial dictionary, and fields without an entry
                ' get no new path.
                Dim newJsPaths As IDictionary(Of String, String) = Await GetJSPathsAsync(New_File_Code, New_File_Order, xListMissingFields, oTalveRex.LEAPAuthToken)

                'update customXml parts in content store for Content Control documents
                customXmlService.ReplaceReferences(datastore, Current_File_Code, Current_File_Order, New_File_Code, New_File_Order, newJsPaths, Nothing)


                'update customXml parts in open docs. At this point they are updated in store.
                ccService.ReplaceReferences(oTalveRex.WordDocument,
                    Current_File_Code, Current_File_Order, New_File_Code, sNew_Doc_Table_Name, New_File_Order, newJsPaths)

            End If

            'Merge any unbound content controls with ones in the merged content
            Await Task.Run(Function() OfficeApplications.Word.Word.MergeDocumentContentControls(oTalveRex, Nothing))

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        ' This is reached on success too, so False means "carried on". True is returned only when
        ' the Robin step stops the operation, through Cancel or an insert pane that could not be
        ' closed.
        Return False
    End Function

    Public Async Function ReplaceReferencesRobinAsync(datastore As IDataStore, sDocumentGuid As String, token As String, ByVal oldTableId As String, ByVal oldFileOrder As String, ByVal newTableId As String, ByVal newFileOrder As String) As Task(Of Boolean)
        Dim oReplaceReferenceService As IReplaceReferenceService = ServiceLocator.Resolve(Of IReplaceReferenceService)
        Dim result = oReplaceReferenceService.GetFieldsToReplace(datastore, oldTableId, oldFileOrder)

        'Check if replace references found in Questions, Functions or Conditional Fields.
        If result.fieldIds.Count > 0 Then
            Dim replaceReferenceInRobin As DialogResult = AskUserReplaceReferenceInRobin(result)

            If replaceReferenceInRobin = DialogResult.Yes Then
                'Close Robin's pane as datastore changes after ReplaceReferences
                If Not CustomTaskPaneService.TryCloseRobinInsertPane(sDocumentGuid) Then
                    MsgBox("There are unsaved data in the insert pane. Please save and try again.", MsgBoxStyle.Exclamation,
                           My.AutomationSettings.ApplicationName)
                    Return True
                End If

                'replace references of questions, calculations or fields in Robin
                Await oReplaceReferenceService.ReplaceReferences(datastore, token, result, oldTableId, oldFileOrder, newTableId, newFileOrder)
            ElseIf replaceReferenceInRobin = DialogResult.Cancel Then
                'user selected CANCEL on replace references answer so don't do anything
                Return True
            End If
        End If

        ' Go on with replacing reference for Content Controls.
        Return False
    End Function
    'Function to get Jspath of fields replaced.
    Public Async Function GetJSPathsAsync(tableId As String, fileOrder As String, listFieldIds As IList(Of String), AuthToken As String) As Task(Of IDictionary(Of String, String))
        Dim json As New JArray
        Dim oSW As New Stopwatch
        Dim oLeapNodeResult As New Dictionary(Of String, String)
        Dim Result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            oSW.Start()

            For Each fieldId In listFieldIds
                Dim element As New JObject
                element.Add("tableId", tableId)
                element.Add("fieldId", fieldId)
                ' A non-numeric file order throws here, and the caller gets an empty dictionary.
                element.Add("fileOrder", CInt(fileOrder))
                json.Add(element)
            Next

            Dim service = ServiceLocator.Resolve(Of IContentService)
            Dim jsPaths = Await service.GetJsPathsOfMergeFields(AuthToken, json)

            Dim index As Integer = 0
            ' Paths are paired with field ids by position, so the service must return them in
            ' request order. Extra paths or duplicate field ids throw, and the dictionary is
            ' returned with the entries added so far.
            For Each jsPath In jsPaths
                oLeapNodeResult.Add(listFieldIds(index), jsPath)
                index += 1
            Next

            Result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        oSW.Stop()
        _logger.Debug(String.Format("GetJSPaths: {0} ({1})", Result.ToString, oSW.Elapsed.ToString))
        Return oLeapNodeResult
    End Function

End Module
End Namespace
