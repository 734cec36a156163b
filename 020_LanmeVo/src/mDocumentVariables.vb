Imports ElriZa.Services.Utils

Module mDocumentVariables

    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("mDocumentVariables")

    Friend Function CaptureAndClearDocumentVariables(ByRef oDocument As Microsoft.Office.Interop.Word.Document) _
                                                        As List(Of Microsoft.Office.Interop.Word.Field)

        'For all fields with type DocvariableField and bookmark of LOWBF_ 
        'We save the name and value into a list called docvariablelist.

        'We then clear the several document variables

        Dim oResult As New List(Of Microsoft.Office.Interop.Word.Field)

        Try

            'First iterate the document variables and set the value of any LEAP document variables 
            'to be an Invalid Char so as to force the regeneration of the field code. If the variables
            'do not exist in a given part of the document then the fields will return no update...
            For Each DocVariable As Microsoft.Office.Interop.Word.Variable In oDocument.Variables

                If UCase(DocVariable.Name).StartsWith("LOWBF_") Then

                    DocVariable.Value = Chr(31)

                End If
            Next

            ProcessStoryRanges(oDocument, oResult)
            ProcessSections(oDocument, oResult)

        Catch ex As Exception

            Throw New DalteBexbillException(ex.Message, ex)

        End Try

        Return oResult

    End Function

    Private Sub ProcessSections(ByRef oDocument As Microsoft.Office.Interop.Word.Document,
                                   ByRef oResult As List(Of Microsoft.Office.Interop.Word.Field))

        Dim i As Integer = 0

        Try

            For Each Section In oDocument.Sections

                i += 1

                'Check whether each header or footer has fields before proceeding...
                For Each oHeaderFooter As Microsoft.Office.Interop.Word.HeaderFooter In Section.Headers
                    If oHeaderFooter.LinkToPrevious = False AndAlso oHeaderFooter.Range.Fields.Count > 0 Then
                        ProcessFields(oHeaderFooter.Range.Fields, oResult)
                    End If
                Next

                For Each oHeaderFooter As Microsoft.Office.Interop.Word.HeaderFooter In Section.Footers
                    If oHeaderFooter.LinkToPrevious = False AndAlso oHeaderFooter.Range.Fields.Count > 0 Then
                        ProcessFields(oHeaderFooter.Range.Fields, oResult)
                    End If
                Next

            Next

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub

    Private Sub ProcessStoryRanges(ByRef oDocument As Microsoft.Office.Interop.Word.Document,
                                   ByRef oResult As List(Of Microsoft.Office.Interop.Word.Field))

        Try

            For Each oStoryRange As Microsoft.Office.Interop.Word.Range In oDocument.StoryRanges

                Select Case oStoryRange.StoryType

                    Case Microsoft.Office.Interop.Word.WdStoryType.wdEvenPagesHeaderStory,
                         Microsoft.Office.Interop.Word.WdStoryType.wdPrimaryFooterStory,
                         Microsoft.Office.Interop.Word.WdStoryType.wdEvenPagesFooterStory,
                         Microsoft.Office.Interop.Word.WdStoryType.wdFirstPageHeaderStory,
                         Microsoft.Office.Interop.Word.WdStoryType.wdPrimaryHeaderStory,
                         Microsoft.Office.Interop.Word.WdStoryType.wdFirstPageFooterStory

                        'Don't process these. Headers and footers are processed by section.


                    Case Else

                        Dim oRange As Microsoft.Office.Interop.Word.Range = oStoryRange

                        Do While oRange IsNot Nothing

                            If oRange.Fields.Count > 0 Then

                                ProcessFields(oRange.Fields, oResult)

                            End If

                            oRange = oRange.NextStoryRange

                        Loop

                End Select

            Next

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub

    Private Sub ProcessFields(ByRef oFields As Microsoft.Office.Interop.Word.Fields,
                              ByRef oResult As List(Of Microsoft.Office.Interop.Word.Field))

        Try

            For Each oField As Microsoft.Office.Interop.Word.Field In oFields

                If oField.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldDocVariable Then

                    'Updates this particular field syncing it with the current value (As Boolean displayed) of it's corresponding
                    'document variable. However obtusely a Doc Variable field is also a form field it is a translation field
                    'belonging to the document's variables. A docvariable is updated through the wdVariables collection the fields
                    'must be updated through the wdFields collection
                    oField.Update()

                    oResult.Add(oField)    ' Add to the result list regardless of whether there is a document variable record

                End If

            Next

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub

    ''' <summary>
    ''' The value of the document variable (names match as in Word, ignoring case), or the default when
    ''' the document has no such variable.
    ''' </summary>
    Friend Function DocumentVariableGet(ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal sName As String, ByVal sDefault As String) As String
        For Each oVariable As Microsoft.Office.Interop.Word.Variable In oDocument.Variables
            If String.Compare(oVariable.Name, sName, True) = 0 Then Return oVariable.Value
        Next
        Return sDefault
    End Function

    ''' <summary>
    ''' Writes the document variable, adding it when the document has none of that name.
    ''' </summary>
    Friend Sub DocumentVariableSet(ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal sName As String, ByVal sValue As String)
        For Each oVariable As Microsoft.Office.Interop.Word.Variable In oDocument.Variables
            If String.Compare(oVariable.Name, sName, True) = 0 Then
                oVariable.Value = sValue
                Exit Sub
            End If
        Next
        oDocument.Variables.Add(sName, sValue)
    End Sub

    Public Function ConstructItemisedDocVariableName(ByVal sSectionName As String) As String

        'Constructs the Document variable name used to track the total value(s) of all itemised fees

        Dim sNameTotalVal As String = String.Empty

        Try

            If String.IsNullOrEmpty(sSectionName) = False Then

                sNameTotalVal = String.Format(My.Resources.DocVarNameItemised, sSectionName.Replace(" ", ""))

                'The doc variable name is built from the bookmark, i.e. INVOICE_GROUP because of the task and entry layouts. The space is replaced. The issue is
                'that we have several versions out in the new server 5.0 that have bookmarks that start with LOWBT and the doc variable is not built with the LOWBF_
                'prefix.
                If sNameTotalVal.StartsWith("LOWBF_") = False Then

                    sNameTotalVal = String.Format("{0}{1}", "LOWBF_", sNameTotalVal)

                End If

            End If

        Catch ex As Exception

            _logger.Error(ex, Nothing)
        End Try

        Return sNameTotalVal

    End Function

    Private Function IsCurrencyField(ByVal sFieldName As String) As Boolean

        'Used to determine whether to format a total value with the semi-colon separator on specific totals

        sFieldName = UCase(sFieldName)

        Dim bResult As Boolean

        If sFieldName.EndsWith(UCase("Total_IncTax")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("Total_ExTax")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("Total_Tax")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("BalanceDue")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("Total_Adjustments")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("Total_Paid")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("Total_ProtectedTrust")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("Total_Fee_IncTax")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("Total_Fee_ExTax")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("Total_Disb_IncTax")) Then

            bResult = True

        ElseIf sFieldName.EndsWith(UCase("Total_Disb_ExTax")) Then

            bResult = True

        Else

            bResult = False
        End If

        Return bResult

    End Function

End Module
