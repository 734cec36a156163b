' Classifies field descriptions held as XML elements or AlbeRel objects, and turns JSON objects
' and arrays into field entries, either for the UI or for a table's field XML. The signature
' checks share one regular expression, which is anchored at the end only for data fields.
' AddObjectArrayField and AppendObjectArrayFields both return early when the JS calculation engine
' setting is off or the token is Nothing. Otherwise they pass an object, or each element of an
' array, to ProcessChildToken or AddChildToken. Those two build the same per-property Field XML
' and either wrap it in a ListViewItem or append it to the table XML. Each public routine that
' works with the UI logs any exception and shows it to the user instead of rethrowing.
Imports System.Text.RegularExpressions
Imports ElriZa.Content.Contracts
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Newtonsoft.Json.Linq

Public Class FieldUtils

    Private Shared ReadOnly _logger As ILogger = LoggerFactory.Create(Of FieldUtils)()

    Public Shared Function IsAccountingDataField(oField As System.Xml.Linq.XElement) As Boolean

        Dim bDataField As Boolean

        ' A missing Type child gives Nothing, which does not equal "Accounting_Data", so the
        ' result is False.
        If oField.Elements("Type").Value = "Accounting_Data" Then
            bDataField = True
        Else
            bDataField = False
        End If

        Return bDataField
    End Function

    Public Shared Function IsFieldJson(oField As System.Xml.Linq.XElement) As Boolean

        Dim bDataField As Boolean

        ' Or evaluates both comparisons; only the values Array and Object count as JSON.
        If oField.Elements("DataType").Value = "Array" Or oField.Elements("DataType").Value = "Object" Then
            bDataField = True
        Else
            bDataField = False
        End If

        Return bDataField
    End Function

#Region "Signature Fields"

    Public Shared Function IsSignatureField(ByVal oField As System.Xml.Linq.XElement) As Boolean

        ' A missing JSName child gives Nothing from Value, and this is checked before the regex
        ' because Regex.IsMatch throws on a null input.
        If oField.Elements("JSName").Value Is Nothing Then
            Return False
        Else
            ' This call binds to the private String overload, whose Boolean result comes back as a
            ' String and is turned back into a Boolean by CBool.
            Return CBool(IsSignatureField(oField.Elements("JSName").Value))
        End If

    End Function

    Public Shared Function IsSignatureField(oField As AlbeRel) As Boolean

        Return CBool(IsSignatureField(oField.propertyName))

    End Function

    ''' <summary>
    ''' Unlike IsSignatureField, the pattern must end the name: clientSignaturePlaceholder matches
    ''' both checks, while SignaturePlaceholderDate matches only IsSignatureField.
    ''' </summary>
    Public Shared Function IsSignatureDataField(oField As AlbeRel) As Boolean

        Return Regex.IsMatch(oField.propertyName, SignaturePlaceHolderRegex & "$")

    End Function

    Private Shared Function IsSignatureField(input As String) As String
        Return Regex.IsMatch(input, SignaturePlaceHolderRegex)
    End Function

    ''' <summary>
    ''' Matches Signature, then any run of word characters, then Placeholder, anywhere in the name;
    ''' SignatureData holds the same pattern.
    ''' </summary>
    Public Const SignaturePlaceHolderRegex As String = "Signature(\w)*Placeholder"
    Public Const SignatureData As String = "Signature(\w)*Placeholder"

#End Region

    ''' <summary>
    ''' Token types other than Object and Array are ignored. For an array, each element is passed on
    ''' separately, so each element object adds its own properties to oItemList.
    ''' </summary>
    Public Shared Sub AddObjectArrayField(ByRef oItemList As List(Of System.Windows.Forms.ListViewItem), oTable As ILEAPTable, oJSONField As JToken, sDataType As String)
        Try
            If My.AutomationSettings.JSCalculationEngineEnabled = False Then Exit Sub

            If IsNothing(oJSONField) Then Exit Sub

            If oJSONField.Type = JTokenType.Object Then
                ProcessChildToken(oJSONField, oItemList, sDataType, oTable)

            ElseIf oJSONField.Type = JTokenType.Array Then
                Dim oJSONArray As JArray = CType(oJSONField, JArray)

                For Each oChildField In oJSONArray.Children
                    ProcessChildToken(oChildField, oItemList, sDataType, oTable)
                Next

            End If

        Catch ex As Exception
            ' The error is logged and shown, and any items added before the failure stay in
            ' oItemList.
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Each child is cast to JProperty, so oObjectField must be an object. A primitive has no
    ''' children and adds nothing, but an element that is itself an array fails the cast and reaches
    ''' the Catch after any earlier items were added.
    ''' </summary>
    Public Shared Sub ProcessChildToken(oObjectField As JToken, ByRef oItemList As List(Of System.Windows.Forms.ListViewItem), ByVal sDataType As String, oTable As ILEAPTable)
        Dim defaultColor As System.Drawing.Color = System.Drawing.Color.Black

        Try
            'iterate through each child token in the
            For Each kj As JProperty In oObjectField.Children

                '   If we run into a property matching the firm specific property prefix, skip processing it
                '   if it is not supposed to be shown.
                If Left(kj.Name, 2) <> "__" Then

                    Dim bIsFirmSpecific As Boolean = False
                    ' The display name and the firm-specific test read kj.Path, but the skip test
                    ' reads kj.Name. These agree when the property sits at the root of its token
                    ' tree, where Path equals Name.
                    Dim sFieldDisplayName As String = kj.Path

                    If Left(kj.Path.ToString, 1) = "_" Then
                        bIsFirmSpecific = True
                        ' For _billingCode the item shows billingCode, Hidden is True and the text
                        ' is blue; for billingCode the name shows unchanged in black.
                        sFieldDisplayName = sFieldDisplayName.Substring(1, sFieldDisplayName.Length - 1)
                    End If

                    Dim oFieldXML As XElement = New XElement("Field")

                    oFieldXML.Add(New XElement("TableId", oTable.TableId))
                    oFieldXML.Add(New XElement("FieldId", kj.Path))
                    oFieldXML.Add(New XElement("Name", kj.Path))
                    oFieldXML.Add(New XElement("DocName", kj.Path))
                    oFieldXML.Add(New XElement("Type", "Definable_Field"))
                    oFieldXML.Add(New XElement("DataType", sDataType))
                    oFieldXML.Add(New XElement("Sort", "1")) 'always will be one - not currently being used?
                    oFieldXML.Add(New XElement("Format"))
                    oFieldXML.Add(New XElement("Hidden", bIsFirmSpecific))
                    oFieldXML.Add(New XElement("DeleteCode", "0"))
                    oFieldXML.Add(New XElement("TableCode", oTable.TableId))
                    oFieldXML.Add(New XElement("TableOrder", oTable.DisplaySequence))
                    oFieldXML.Add(New XElement("FieldCode", kj.Path))
                    oFieldXML.Add(New XElement("FieldFormat", sDataType))

                    Dim column3Color As System.Drawing.Color = IIf(bIsFirmSpecific = True, System.Drawing.Color.Blue, System.Drawing.Color.Black)
                    Dim oItem As New System.Windows.Forms.ListViewItem
                    oItem.Text = sFieldDisplayName
                    ' The Tag holds the Field XML serialised to a string, not the element itself.
                    oItem.Tag = oFieldXML.ToString()
                    oItem.ForeColor = column3Color
                    oItemList.Add(oItem)
                    oItem = Nothing
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same dispatch as AddObjectArrayField, but appends the results to tableFields
    ''' instead of making list items.
    ''' </summary>
    Public Shared Sub AppendObjectArrayFields(ByRef tableFields As XElement, oTable As ILEAPTable, oJSONField As JToken, sDataType As String)
        Try
            If My.AutomationSettings.JSCalculationEngineEnabled = False Then Exit Sub

            If IsNothing(oJSONField) Then Exit Sub

            If oJSONField.Type = JTokenType.Object Then
                AddChildToken(oJSONField, tableFields, sDataType, oTable)
            ElseIf oJSONField.Type = JTokenType.Array Then
                Dim oJSONArray As JArray = CType(oJSONField, JArray)

                For Each oChildField In oJSONArray.Children
                    AddChildToken(oChildField, tableFields, sDataType, oTable)
                Next

            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same per-property rules as ProcessChildToken, and any fields appended before an
    ''' exception stay in tableFields.
    ''' </summary>
    Private Shared Sub AddChildToken(oObjectField As JToken, ByRef tableFields As XElement, ByVal sDataType As String, oTable As ILEAPTable)
        Dim defaultColor As System.Drawing.Color = System.Drawing.Color.Black

        Try
            'iterate through each child token in the
            For Each kj As JProperty In oObjectField.Children

                '   If we run into a property matching the firm specific property prefix, skip processing it
                '   if it is not supposed to be shown.
                If Left(kj.Name, 2) <> "__" Then

                    Dim bIsFirmSpecific As Boolean = False
                    Dim sFieldDisplayName As String = kj.Path

                    If Left(kj.Path.ToString, 1) = "_" Then
                        bIsFirmSpecific = True
                        sFieldDisplayName = sFieldDisplayName.Substring(1, sFieldDisplayName.Length - 1)
                    End If

                    Dim oFieldXML As XElement = New XElement("Field")

                    oFieldXML.Add(New XElement("TableId", oTable.TableId))
                    ' Unlike ProcessChildToken, this entry also records the table name.
                    oFieldXML.Add(New XElement("TableName", oTable.Name))


                    oFieldXML.Add(New XElement("FieldId", kj.Path))
                    oFieldXML.Add(New XElement("Name", kj.Path))
                    oFieldXML.Add(New XElement("DocName", kj.Path))
                    oFieldXML.Add(New XElement("Type", "Definable_Field"))
                    oFieldXML.Add(New XElement("DataType", sDataType))
                    oFieldXML.Add(New XElement("Sort", "1")) 'always will be one - not currently being used?
                    oFieldXML.Add(New XElement("Format"))
                    oFieldXML.Add(New XElement("Hidden", bIsFirmSpecific))
                    oFieldXML.Add(New XElement("DeleteCode", "0"))
                    oFieldXML.Add(New XElement("TableCode", oTable.TableId))
                    oFieldXML.Add(New XElement("TableOrder", oTable.DisplaySequence))
                    oFieldXML.Add(New XElement("FieldCode", kj.Path))
                    oFieldXML.Add(New XElement("FieldFormat", sDataType))

                    ' The XElement copy constructor makes a new element, which is then added under
                    ' tableFields.
                    Dim oChildField As XElement = New XElement(oFieldXML)
                    tableFields.Add(oChildField)

                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a node only when HiddenFields reports the FieldId as visible.
    ''' </summary>
    Public Shared Sub AddStandardField(ByRef oItemList As List(Of System.Windows.Forms.TreeNode), oField As System.Xml.Linq.XElement, oTable As ILEAPTable)

        Dim defaultColor As System.Drawing.Color = System.Drawing.Color.Black

        Try

            If (HiddenFields.Instance.IsVisible(oField.Elements("FieldId").Value)) Then

                Dim oItem As New System.Windows.Forms.TreeNode

                ' These elements are appended to the caller's oField itself, so calling this twice
                ' on the same element adds them again, and later Value reads take the first copy.
                oField.Add(New XElement("TableCode", oTable.TableId))
                oField.Add(New XElement("TableOrder", oTable.DisplaySequence))
                oField.Add(New XElement("FieldCode", oField.Elements("FieldId").Value))
                oField.Add(New XElement("FieldFormat", oField.Elements("DataType").Value))

                ' Blue marks a field whose Hidden child converts to True, matching the
                ' firm-specific colour used for JSON fields.
                Dim column3Color As System.Drawing.Color = IIf(oField.Elements("Hidden").Value.ToBoolean = True, System.Drawing.Color.Blue, System.Drawing.Color.Black)

                oItem.Text = oField.Elements("Name").Value
                ' The Tag is serialised after the additions above, so it includes TableCode,
                ' TableOrder, FieldCode and FieldFormat.
                oItem.Tag = oField.ToString()
                oItem.ForeColor = column3Color

                oItemList.Add(oItem)
                oItem = Nothing

            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try



    End Sub

End Class
