Imports System.IO
Imports ElriZa.Content.Models
Imports ElriZa.Services.Logging
Imports Microsoft.Office.Interop.Word
Imports Word = Microsoft.Office.Interop.Word

Public Class AlbeRelCustomXmlFixer
#Region " Private Members "

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of AlbeRelCustomXmlFixer)()

#End Region

#Region " Methods "

    ''' <summary>
    ''' Adds the missing custom xml of unmapped leap fields and removes the custom xml that no content control uses.
    ''' </summary>
    ''' <param name="wordDocument">The word document.</param>
    Public Sub FixAlbeRelBinding(ByVal wordDocument As Word.Document)
        ' One try covers the whole pass. An invalid JSON tag or an unknown mappingType stops the
        ' loop and skips cleanup, and the error is logged and shown.
        Try
            Dim jsonReader = New JObjectReader()

            Dim contentControlList = OfficeApplications.Word.WordMiscellaneous.GetContentControls(wordDocument)

            Dim csService = New ElriZa.Content.Interop.ContentControlService()
            For Each cc In contentControlList
                If String.IsNullOrEmpty(cc.Tag) Then
                    Continue For
                End If

                Dim tag = Newtonsoft.Json.Linq.JObject.Parse(cc.Tag)
                Dim xPath = jsonReader.ReadJObjectProperty(tag, "xPath")
                ' New custom XML is added only for controls whose tag xPath points at a AlbeRel
                ' and that are currently unmapped. Mapped controls are left untouched.
                If xPath.StartsWith("//AlbeRel") AndAlso
                   cc.XMLMapping.IsMapped = False Then
                    Dim isRichText = cc.Type = WdContentControlType.wdContentControlRichText
                    Dim newAlbeRel = TryCast(ConvertTagToAlbeRel(jsonReader, tag, isRichText), ElriZa.Content.Models.AlbeRel)
                    If newAlbeRel IsNot Nothing Then
                        csService.AddAlbeRelCustomXml(wordDocument, newAlbeRel)
                    End If
                End If
            Next

            ' Cleanup runs after the additions and reads the content controls again.
            CleanupUnusedCustomXml(wordDocument)

        Catch ex As Exception
            _logger.Error(ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' Finds AlbeRel, LeapTableField and LeapConditionalField entries that no mapped content
    ''' control refers to. All ids are gathered before anything is removed, and each kind is removed
    ''' in one call.
    ''' </summary>
    Private Sub CleanupUnusedCustomXml(wordDocument As Word.Document)

        ' Get the list of all content controls. 
        Dim contentControlList = OfficeApplications.Word.WordMiscellaneous.GetContentControls(wordDocument)

        Dim wordDocumentDataStore = New ElriZa.Content.Repository.WordDocumentDataStore(wordDocument)

        Dim xmlConverter = ElriZa.Content.Repository.XmlConverterFactory.GetXmlConverter(Of ElriZa.Content.Models.AlbeRel)()
        Dim repository = New ElriZa.Content.Repository.EntityRepository(Of ElriZa.Content.Models.AlbeRel, ElriZa.Content.Repository.WordDocumentDataStore)(xmlConverter, wordDocumentDataStore)
        Dim idsToDelete = New List(Of String)
        Dim albeRels = repository.List()
        For Each existingField In albeRels
            If Not ContentControlExists(contentControlList, existingField.Id) Then
                idsToDelete.Add(existingField.Id)
            End If
        Next


        Dim tableXmlConverter = ElriZa.Content.Repository.XmlConverterFactory.GetXmlConverter(Of LeapTableField)()
        Dim tableFieldRepository = New ElriZa.Content.Repository.EntityRepository(Of LeapTableField, ElriZa.Content.Repository.WordDocumentDataStore)(tableXmlConverter, wordDocumentDataStore)
        Dim tableFieldIdsToDelete = New List(Of String)
        Dim tableFields = tableFieldRepository.List()
        For Each tableField In tableFields
            If Not ContentControlExists(contentControlList, tableField.Id) Then
                tableFieldIdsToDelete.Add(tableField.Id)
            End If
        Next

        Dim conditionalXmlConverter = ElriZa.Content.Repository.XmlConverterFactory.GetXmlConverter(Of LeapConditionalField)()
        Dim conditionalRepo = New ElriZa.Content.Repository.EntityRepository(Of LeapConditionalField, ElriZa.Content.Repository.WordDocumentDataStore)(conditionalXmlConverter, wordDocumentDataStore)
        Dim conditionalIdsToDelete = New List(Of String)
        Dim conditionals = conditionalRepo.List()
        For Each conditional In conditionals
            If Not ContentControlExists(contentControlList, conditional.Id) Then
                conditionalIdsToDelete.Add(conditional.Id)
            End If
        Next

        repository.Remove(idsToDelete.ToArray())
        tableFieldRepository.Remove(tableFieldIdsToDelete.ToArray())
        conditionalRepo.Remove(conditionalIdsToDelete.ToArray())
    End Sub

    Private Function ContentControlExists(ccList As List(Of ContentControl), id As String) As Boolean

        For Each cc In ccList
            ' This is a substring match on the XPath: id "12" counts as used by a control mapped
            ' to "//AlbeRel-123". Unmapped controls never keep an entry alive.
            If cc.XMLMapping.IsMapped AndAlso
                cc.XMLMapping.XPath.Contains(id) Then
                ' Found a cc with the same id, return true. 
                Return True
            End If

        Next
        Return False
    End Function

    Private Function ConvertTagToAlbeRel(ByVal jObjectReader As JObjectReader, ByVal tag As Newtonsoft.Json.Linq.JObject, ByVal isRichText As Boolean) As Object
        Dim id = jObjectReader.ReadJObjectProperty(tag, "Id")
        Dim mappingTypeString = jObjectReader.ReadJObjectProperty(tag, "mappingType")
        Dim mapping = jObjectReader.ReadJObjectProperty(tag, "mapping")

        ' Enum.Parse is case-sensitive and throws when mappingType names no MappingType member.
        Dim field = New ElriZa.Content.Models.AlbeRel With {.Id = id, .IsRichText = isRichText, .MappingType = CType(System.Enum.Parse(GetType(ElriZa.Content.Contracts.Models.MappingType), mappingTypeString), ElriZa.Content.Contracts.Models.MappingType), .Mapping = mapping, .IsInConditionalField = False, .Format = "", .Value = "", .RawValue = ""}

        ' Only table fields carry fieldId, tableId and fileOrder. Other mapping types leave them
        ' unset.
        If field.MappingType = ElriZa.Content.Contracts.Models.MappingType.LeapTable Then
            Dim fieldId = jObjectReader.ReadJObjectProperty(tag, "fieldId")
            Dim tableId = jObjectReader.ReadJObjectProperty(tag, "tableId")
            Dim fileOrder = jObjectReader.ReadJObjectProperty(tag, "fileOrder")
            field.TableId = tableId
            field.FieldId = fieldId
            field.FileOrder = fileOrder
        End If


        Return field
    End Function

    Private Sub BindContentControl(ByVal wordDocument As Word.Document, ByVal cc As Word.ContentControl, ByVal xPath As String, ByVal xmlNamespace As String)
        Dim csService = New ElriZa.Content.Interop.ContentControlService()

        csService.BindContentControl(wordDocument, cc, xPath, xmlNamespace)
    End Sub

    Private Function IsXPathOldStyle(ByVal xpath As String) As Boolean
        If String.IsNullOrEmpty(xpath) Then
            Return False
        End If
        ' Old-style bindings are recognised only by this prefix.
        Return xpath.StartsWith("/ns0:AlbeRels[1]")
    End Function

    ''' <summary>
    ''' Get the jsPath for all leap fields and save them in the document custom xml part
    ''' </summary>
    ''' <param name="wordDocument">The word document.</param>
    ''' <param name="accessToken">The access token.</param>
    Public Async Sub FixAlbeRelBindingsAsync(ByVal wordDocument As Word.Document, ByVal accessToken As String)

        ' Callers cannot await this Async Sub. Control returns to them at the first Await, and the
        ' custom XML is saved only after the loop finishes.
        Dim contentControlList = OfficeApplications.Word.WordMiscellaneous.GetContentControls(wordDocument)

        Dim calcApiService = ElriZa.Services.DI.ServiceLocator.Resolve(Of ElriZa.Services.LocalCalcServiceFactory)().Resolve(ElriZa.Services.Contracts.Enums.CommunicationServiceType.LocalCalcService)

        Dim xmlConfig = ElriZa.Content.Repository.XmlConverterFactory.AlbeRelsConfig
        Dim xmlConverter = ElriZa.Content.Repository.XmlConverterFactory.GetXmlConverter(Of ElriZa.Content.Models.AlbeRel)()
        Dim wordDocumentDataStore = New ElriZa.Content.Repository.WordDocumentDataStore(wordDocument)

        ' The AlbeRels element is read once and edited in memory for every control. It is
        ' written back in a single Save at the end.
        Dim albeRelsElement = wordDocumentDataStore.Get(xmlConfig.XmlNameSpace)

        Dim isAlbeRelsModified As Boolean = False

        ' The code here is trying to fix an issue. When the jspath was generated, 
        ' the alberel.Mapping (which contains the jspath) is correct, 
        ' but the element in the custom xmlpart is missing. 

        Dim jsonReader = New JObjectReader()

        For Each cc In contentControlList

            If String.IsNullOrEmpty(cc.Tag) Then
                Continue For
            End If

            ' Each control has its own try, so a failure is logged and shown without stopping the
            ' remaining controls.
            Try
                Dim tag = Newtonsoft.Json.Linq.JObject.Parse(cc.Tag)
                Dim mappingJsPath = jsonReader.ReadJObjectProperty(tag, "mapping")

                ' Legacy design. 
                If String.IsNullOrEmpty(mappingJsPath) Then
                    mappingJsPath = jsonReader.ReadJObjectProperty(tag, "fieldName")
                End If

                Dim jsPath = jsonReader.ReadJObjectProperty(tag, "jsPath")

                ' Only tags whose jsPath is "LEAPJsPath" are handled.
                If jsPath <> "LEAPJsPath" Then
                    ' This should not happen.
                    Continue For
                End If

                Dim albeRelId = jsonReader.ReadJObjectProperty(tag, "Id")
                If String.IsNullOrEmpty(albeRelId) Then
                    Continue For
                End If


                Dim albeRelElement = ElriZa.Content.Repository.DataStoreHelper.FindElementById(xmlConfig, albeRelsElement, albeRelId)
                Dim newAlbeRel As ElriZa.Content.Models.AlbeRel
                Dim isAlbeRelMissing = albeRelElement Is Nothing
                ' The rebind to "//AlbeRel-{id}" happens before the skip below, so it applies
                ' even to complete fields. It changes only the control, not isAlbeRelsModified.
                If IsXPathOldStyle(cc.XMLMapping.XPath) Then
                    Dim newXPath = $"//AlbeRel-{albeRelId}"
                    jsonReader.WriteJObjectProperty(tag, "xPath", newXPath)
                    cc.Tag = tag.ToString(Newtonsoft.Json.Formatting.None)

                    BindContentControl(wordDocument, cc, newXPath, xmlConfig.XmlNameSpace)
                End If

                ' Nothing more is needed when the tag already has a mapping and its element
                ' exists.
                If Not String.IsNullOrEmpty(mappingJsPath) AndAlso
                   Not isAlbeRelMissing Then
                    Continue For
                End If


                Dim fieldDefinition = New ValbeLio.Api.Model.FieldDefinition()
                fieldDefinition.FieldId = jsonReader.ReadJObjectProperty(tag, "fieldId")
                fieldDefinition.TableId = jsonReader.ReadJObjectProperty(tag, "tableId")
                ' CInt throws on an empty or non-numeric fileOrder, and the catch below handles
                ' that for this control only.
                fieldDefinition.FileOrder = CInt(jsonReader.ReadJObjectProperty(tag, "fileOrder"))

                If String.IsNullOrEmpty(mappingJsPath) Then
                    mappingJsPath = Await calcApiService.GetJsPath(accessToken, fieldDefinition)

                    ' A result beginning with "{" is treated as an error object rather than a
                    ' path.
                    If mappingJsPath.StartsWith("{") Then
                        Throw New ApplicationException($"Error getting js path. {Newtonsoft.Json.JsonConvert.SerializeObject(fieldDefinition)}")
                    End If

                    ' Writing the mapping back to the tag lets a later pass find it without
                    ' calling the service.
                    jsonReader.WriteJObjectProperty(tag, "mapping", mappingJsPath)
                    cc.Tag = tag.ToString(Newtonsoft.Json.Formatting.None)
                End If

                If isAlbeRelMissing Then
                    ' A missing element is always recreated as a LeapTable field, whatever the
                    ' tag's mappingType says.
                    newAlbeRel = New ElriZa.Content.Models.AlbeRel With {.MappingType = ElriZa.Content.Contracts.Models.MappingType.LeapTable, .Id = albeRelId, .TableId = fieldDefinition.TableId, .FieldId = fieldDefinition.FieldId, .FileOrder = fieldDefinition.FileOrder, .Mapping = mappingJsPath, .RawValue = String.Empty}

                    Dim xPath = jsonReader.ReadJObjectProperty(tag, "xPath")
                    ' This uses the tag's xPath, which the old-style rebind above may have just
                    ' rewritten.
                    BindContentControl(wordDocument, cc, xPath, xmlConfig.XmlNameSpace)

                    Dim albeRelXml = xmlConverter.ToXml(newAlbeRel, albeRelId, True)

                    albeRelElement = XElement.Parse(albeRelXml)

                    albeRelsElement.Add(albeRelElement)

                Else
                    ' Update the mapping of the existing leap field element
                    ' with the jspath.
                    Dim mappingAttribute = albeRelElement.Attribute("Mapping")
                    If mappingAttribute Is Nothing Then

                        albeRelElement.Add(New XAttribute("Mapping", mappingJsPath))
                    Else

                        mappingAttribute.Value = mappingJsPath
                    End If

                End If

                isAlbeRelsModified = True
            Catch ex As Exception
                _logger.[Error](ex)

                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try
        Next

        If isAlbeRelsModified Then
            ' Nothing is saved unless an element changed; old-style rebinds alone do not trigger a
            ' save.
            wordDocumentDataStore.Save(xmlConfig, albeRelsElement.ToString(SaveOptions.DisableFormatting))
        End If


    End Sub


#End Region
End Class
