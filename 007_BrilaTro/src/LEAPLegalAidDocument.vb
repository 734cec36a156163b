Imports System.Xml
Imports System.Xml.Linq
Imports ElriZa
Imports ElriZa.Services.Logging
Imports Microsoft.Office.Core


''' <summary>
''' Flattens accounting XML, whose entries carry 'type' and 'value' children, into one custom XML
''' part in the Word document.
''' </summary>
Friend Module LEAPLegalAidDocument

#Region " Private Constants "

    Private Const FORMAT_DATE As String = "DATE"
    Private Const FORMAT_TIME As String = "TIME"
    Private Const FORMAT_STRING As String = "STRING"
    Private Const FORMAT_BOOLEAN As String = "BOOLEAN"
    Private Const FORMAT_CURRENCY As String = "CURRENCY"
    Private Const FORMAT_INTEGER As String = "INTEGER"
    Private Const FORMAT_DECIMAL As String = "DECIMAL"

#End Region

#Region " Properties"

    ''' <summary>
    ''' Replaced on each call. When a conversion yields no text, this holds the empty result, and
    ''' an empty part is what gets written to the document.
    ''' </summary>
    Public Property CustomLegalAidAccountingXml() As XElement = Nothing

#End Region

#Region " Private Variables"

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("LEAPLegalAidDocument")

#End Region

#Region " Public Methods "

    Public Sub PopulateLegalAidDocument(ByVal oAccountingData As XElement, ByVal oParentTalveRexument As TalveRexument)

        Try
            Dim oTempAccountingDataXElement As New XElement(XName.Get("LEAPAccountingData"))

            ' An empty text node makes the root serialize with a separate end tag rather than
            ' self-closed.
            oTempAccountingDataXElement.Add("")
            Dim oResultAccountingDataXElement As XElement = New XElement(oTempAccountingDataXElement)

            ' Returns before the document is touched, so any existing accounting part stays.
            If IsNothing(oAccountingData) Then
                _logger.Error("Unable to PopulateLegalAidDocument - AccountingData is null.")
                Exit Sub
            End If

            'Recursively split the given XML into the correct format.
            CreateCustomXMLStructure(oAccountingData, oResultAccountingDataXElement)

            'Re-set the correctly formatted XElement
            CustomLegalAidAccountingXml = oResultAccountingDataXElement

            'Create the custom XML part that holds the accounting data in the document.
            CreateTalveRexumentFieldsCustomXMLPart(oParentTalveRexument)

        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Walks depth-first. Elements without children are ignored. An element with a 'type' child is
    ''' an entry and is not descended into. Any other element is recursed into with the same result.
    ''' </summary>
    Public Sub CreateCustomXMLStructure(ByVal oAccountingData As XElement, ByRef oResult As XElement)

        Try
            For Each oNode As XElement In oAccountingData.Elements()
                If oNode.HasElements Then
                    If IsNothing(oNode.Elements(XName.Get("type")).FirstOrDefault) Then
                        'If the current XElement has no 'type' child then recursively call this function with it as the parent.
                        CreateCustomXMLStructure(oNode, oResult)
                    Else
                        ' Uses the first 'type' child; an entry with empty type text is dropped.
                        If Not String.IsNullOrEmpty(oNode.Elements(XName.Get("type")).Value) Then
                            'If the current XElement has a 'type' child, then add it to the final XElement 'oResult'.
                            SplitAccountingDataBasedOnType(oNode, oResult)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception

            _logger.Error(ex)

        End Try
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Adds one element, named by the entry's dotted path, to the result. Type text is matched
    ''' case-insensitively. Unknown types are only logged, and any conversion error skips just this
    ''' entry.
    ''' </summary>
    Private Sub SplitAccountingDataBasedOnType(ByVal oElement As XElement, ByRef oResult As XElement)
        Try
            Dim intDescriptionCount As Integer = 1
            If oElement Is Nothing OrElse oResult Is Nothing Then
                Exit Sub
            End If

            Select Case oElement.Elements(XName.Get("type")).Value.ToUpper()
                Case FORMAT_DATE
                    If Not String.IsNullOrEmpty(oElement.Elements(XName.Get("value")).Value.ToString()) Then
                        ' The text is converted to a date using the current culture. Text that
                        ' fails to convert ends in the catch below. Day 7, month 3 gives Day "07",
                        ' Month "03" and Entire_Value in dd/MM/yyyy form.
                        Dim oDateXML As DateTime = oElement.Elements(XName.Get("value")).Value
                        'Add the value while allowing for the varying formats of abbreviating the date.

                        oResult.Add(
                            New XElement(CreateNameFromElement(oElement),
                                         New XElement(XName.Get("Entire_Value"), oDateXML.Date.Day.ToString().PadLeft(2, "0"c) & "/" & oDateXML.Date.Month.ToString().PadLeft(2, "0"c) & "/" & oDateXML.Date.Year.ToString()),
                                         New XElement(XName.Get("Day"), oDateXML.Date.Day.ToString().PadLeft(2, "0"c)),
                                         New XElement(XName.Get("Month"), oDateXML.Date.Month.ToString().PadLeft(2, "0"c)),
                                         New XElement(XName.Get("Year"), oDateXML.Date.Year)
                                        )
                        )

                    End If
                Case FORMAT_TIME
                    If Not String.IsNullOrEmpty(oElement.Elements(XName.Get("value")).Value) Then
                        ' Entire_Value keeps the original text. Hours and Minutes are unpadded, so
                        ' 9:05 gives 9 and 5.
                        Dim oTimeXML As DateTime = oElement.Elements(XName.Get("value")).Value
                        'Add the value while allowing for the varying formats of abbreviating the time.
                        oResult.Add(New XElement(CreateNameFromElement(oElement),
                                                 New XElement(XName.Get("Entire_Value"), oElement.Elements(XName.Get("value")).Value),
                                                 New XElement(XName.Get("Hours"), oTimeXML.TimeOfDay.Hours),
                                                 New XElement(XName.Get("Minutes"), oTimeXML.TimeOfDay.Minutes)
                                                )
                                   )

                    End If
                Case FORMAT_STRING
                    Dim oStringXML As New XElement(CreateNameFromElement(oElement),
                        New XElement(XName.Get("Entire_Value"), oElement.Elements(XName.Get("value")).Value)
                        )

                    ' Except for DESCRIPTION (any case), each non-space character also gets its
                    ' own child. Children are named from the entry's tag plus a 1-based counter,
                    ' so value "AB 1" under Ref gives Ref_1 A, Ref_2 B, Ref_3 1.
                    If oElement.Name.ToString().ToUpper() <> "DESCRIPTION" Then
                        For Each c As Char In oElement.Elements(XName.Get("value")).Value.Replace(" ", String.Empty).ToCharArray()
                            oStringXML.Add(
                                New XElement(oElement.Name.ToString() & "_" & intDescriptionCount.ToString(),
                                             New XElement(XName.Get("value"), c)
                                            )
                            )
                            intDescriptionCount += 1
                        Next
                    End If

                    oResult.Add(oStringXML)

                Case FORMAT_BOOLEAN
                    If Not String.IsNullOrEmpty(oElement.Elements(XName.Get("value")).Value.ToString()) Then
                        Dim oTempBool As Boolean = oElement.Elements(XName.Get("value")).Value.ToBoolean()
                        'Add the value for a boolean type.
                        oResult.Add(New XElement(CreateNameFromElement(oElement),
                                                 New XElement(XName.Get("value"), oTempBool)
                                                )
                                   )

                    End If
                Case FORMAT_CURRENCY
                    'Add the value without Dollar sign as conditionals can be used for adding the dollar sign at random locations where multiple fields are present, eg. ClientMatters.Matter.SummaryInfo.SummaryOfCase.FeesAndDisbursements.CostAssessment.Payment_Value
                    oResult.Add(New XElement(CreateNameFromElement(oElement),
                                             New XElement(XName.Get("Entire_Value"), oElement.Elements(XName.Get("value")).Value)
                                            )
                               )

                ' INTEGER and DECIMAL values are copied as text without being parsed.
                Case FORMAT_INTEGER
                    oResult.Add(New XElement(CreateNameFromElement(oElement),
                                             New XElement(XName.Get("Entire_Value"), oElement.Elements(XName.Get("value")).Value)
                                            )
                               )

                Case FORMAT_DECIMAL
                    oResult.Add(New XElement(CreateNameFromElement(oElement),
                                             New XElement(XName.Get("Entire_Value"), oElement.Elements(XName.Get("value")).Value)
                                            )
                               )

                Case Else
                    _logger.Info($"Unexpected format in LegalAid AccountingData XML file. Method being used: {NameOf(SplitAccountingDataBasedOnType)}, check accountingData XML file.")

            End Select

        Catch ex As Exception
            _logger.Error(ex, $"Unable to create custom LegalAid XML element (element = {oElement.Name})")
        End Try

    End Sub

    ''' <summary>
    ''' Removes every non-built-in part whose namespace contains LEAPAccountingData, then adds a
    ''' fresh one. A failed delete is only logged, and the add still runs.
    ''' </summary>
    Private Sub CreateTalveRexumentFieldsCustomXMLPart(ByVal oTalveRex As TalveRexument)

        Try

            'Loop through all the distinct parts, identify any CustomXMLParts marked as custom and containing the LeapAccountingData and delete
            For Each oPart As CustomXMLPart In oTalveRex.WordDocument.CustomXMLParts
                If Not oPart.BuiltIn AndAlso oPart.NamespaceURI.Contains("LEAPAccountingData") Then
                    oPart.Delete()
                End If
            Next

        Catch ex As Exception
            _logger.Debug(ex, "Unable to delete custom XMLParts from current active document.")
        End Try

        Try

            Dim xmlString As String
            ' When the property is Nothing this throws, and the catch leaves the document without
            ' a AlbeRels part.
            Using oReader As XmlReader = CustomLegalAidAccountingXml.CreateReader()
                oReader.MoveToContent()
                ' Only the children are taken, so AlbeRels replaces the LEAPAccountingData root.
                xmlString = oReader.ReadInnerXml
            End Using

            ' The children carry no namespace, so they take the default namespace declared on
            ' AlbeRels. That is the namespace the delete loop above matches next time.
            oTalveRex.WordDocument.CustomXMLParts.Add("<?xml version=""1.0"" encoding=""utf-8"" ?><AlbeRels xmlns=""http://LEAPAccountingData.com"">" & If(String.IsNullOrWhiteSpace(xmlString), String.Empty, xmlString) & "</AlbeRels>")

        Catch ex As Exception
            'we'll just create it on next launch - swallow the error now.
            _logger.Debug(ex, "Unable to add new [AlbeRels] customXMLPart.")
        End Try


    End Sub

#End Region

#Region " Functions "

    ''' <summary>
    ''' Builds the dotted path from the document root down to the element. A name gets a suffix only
    ''' when it has a same-named sibling and is not first among all siblings. The suffix is the
    ''' 1-based position among all siblings, so children A, B, B give B.2 and B.3.
    ''' </summary>
    Private Function CreateNameFromElement(ByVal oElement As XElement) As String

        Dim sName As String = String.Empty

        While Not IsNothing(oElement)

            If oElement.ElementsAfterSelf.Where(Function(oRecord) oRecord.Name.ToString() = oElement.Name.ToString()).ToList().Count <> 0 Or oElement.ElementsBeforeSelf.Where(Function(oRecord) oRecord.Name.ToString() = oElement.Name.ToString()).ToList().Count <> 0 AndAlso oElement.ElementsBeforeSelf.Count <> 0 Then
                If oElement.ElementsBeforeSelf.Count + 1 = 1 Then
                    sName = oElement.Name.ToString() & sName
                Else
                    sName = $"{oElement.Name.ToString()}.{oElement.ElementsBeforeSelf.Count + 1}" & sName
                End If
            Else
                sName = oElement.Name.ToString() & sName
            End If

            oElement = oElement.Parent

            If Not IsNothing(oElement) Then
                sName = "." & sName
            End If

        End While

        Return sName

    End Function

#End Region

End Module
