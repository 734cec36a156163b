' Looks for fields whose result text holds a carriage return or line feed inside shapes, including
' the items of grouped shapes. In check mode it reports a hit; in fix mode it replaces each such
' field with its plain result text. Control runs from ProcessShapes to CheckFieldValueWithinShape,
' then to ProcessFields, and then to ReplaceFieldWithResultText. In check mode a scan stops at the
' first hit. In fix mode every shape and field is visited and False is returned. The public entry
' point returns False from inside its Try, whatever document is passed.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Word

Module WordFieldCheckVBCRLF
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordFieldCheckVBCRLF")

    Public Function CheckFieldValueVBCRLFInShape(oWordDocument As Object, bPerformFix As Boolean) As Boolean
        Dim oDocument As Object
        Dim oShape As Object
        Dim bReturn As Boolean = False
        Dim sw As Stopwatch = Nothing

        Try
            Return False

        Catch ex As Exception
            sw.Stop()
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        If sw.IsRunning Then
            sw.Stop()
        End If
        _logger.Debug($"CheckFieldValueVBCRLFInShape: {bReturn} ({sw.Elapsed})")

        oDocument = Nothing
        oShape = Nothing
        sw = Nothing

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns True only in check mode, when a field in the shape, or in one of its group items,
    ''' matched. Errors are logged and shown to the user, and the value found so far is returned.
    ''' </summary>
    Private Function CheckFieldValueWithinShape(oShape As Object, bPerformFix As Boolean, sDocumentName As String) As Boolean
        ''The macro performs a check on the provided document for fields content and 1 or more CR/LF
        ''Also performs a check for the following ‘if’ merge field rule which will also contain 1 or more CR/LF 
        ''The macro should loop through shapes in the header/footer

        Dim bReturn As Boolean

        Try
            If IsNothing(oShape) = False Then
                'Added condition for Grouped Shapes
                If ShapesWithinGroup(oShape) Then
                    For Each doc As Object In oShape.GroupItems
                        If IsNothing(doc) = False Then
                            If FieldsWithinShapeRange(doc) Then
                                bReturn = ProcessFields(doc.TextFrame.TextRange.Fields, bPerformFix, sDocumentName)
                                ' The first group item with a hit ends the whole scan. In fix mode
                                ' ProcessFields returns False, so every item is processed.
                                If bReturn Then Exit Try
                            End If
                        End If
                    Next
                Else
                    If FieldsWithinShapeRange(oShape) Then
                        bReturn = ProcessFields(oShape.TextFrame.TextRange.Fields, bPerformFix, sDocumentName)
                    End If
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns True only in check mode. In fix mode every matching field is replaced and False is
    ''' returned. On an error the loop stops, the error is only logged, and bReturn keeps its value
    ''' at that point.
    ''' </summary>
    Private Function ProcessFields(oFields As Object, bPerformFix As Boolean, sDocumentName As String) As Boolean
        ''The macro performs a check on the provided document for fields content and 1 or more CR/LF
        ''Also performs a check for the following ‘if’ merge field rule which will also contain 1 or more CR/LF 

        Dim bReturn As Boolean = False

        Try
            If IsNothing(oFields) = False Then
                For Each field In oFields
                    If IsNothing(field) = False Then
                        If IsNothing(field.Result) = False Then
                            If IsNothing(field.Result.Text) = False Then
                                ' A lone CR or LF is enough to count as a hit.
                                If field.Result.Text.ToString().Contains(vbCrLf) = True Or field.Result.Text.ToString().Contains(vbCr) = True Or field.Result.Text.ToString().Contains(vbLf) = True Then
                                    If bPerformFix Then
                                        ReplaceFieldWithResultText(field)
                                    Else
                                        If field.Type = WordFieldTypes.wdFieldIf Then
                                            ' Tabs are removed and the text trimmed, and the code
                                            ' must then match this exact IF text to the character.
                                            ' Chr(19) and Chr(21) are Word's markers for the start
                                            ' and end of a nested field. A matching IF field is
                                            ' replaced even in check mode.
                                            If Trim(Replace(field.Code.Text, Chr(9), String.Empty)) = "IF Separate = " & "No".EncloseInQuotes() & " " & ("Deponent: " & Chr(19) & " MERGEFIELD EXECUTOR__Full_Legal_Descript_Mul " & Chr(21) & vbCr & "Date: ").EncloseInQuotes() & " " & (Chr(19) & " MERGEFIELD Deponent " & Chr(21)).EncloseInQuotes() Then
                                                ReplaceFieldWithResultText(field)
                                            End If
                                        End If
                                        bReturn = True
                                        ' The name test ignores case. For a name containing
                                        ' "_LLSSUP97_" the loop keeps going, so every matching IF
                                        ' field in the collection is replaced. For any other name
                                        ' the first hit ends the loop.
                                        If sDocumentName.ToUpper().Contains("_LLSSUP97_") <> True Then Exit For
                                    End If
                                End If
                            End If
                        End If

                    End If
                Next
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' The result holds a Boolean typed as Object. It is True only in check mode, when some shape
    ''' reported a hit.
    ''' </summary>
    Private Function ProcessShapes(oShapes As Object, bPerformFix As Boolean, sDocumentName As String) As Object
        Dim bReturn As Boolean = False

        Try
            If IsNothing(oShapes) = False Then
                For Each shape In oShapes
                    If IsNothing(shape) = False Then
                        ' Because this uses And, not AndAlso, CheckFieldValueWithinShape runs on
                        ' every shape. In fix mode the condition is never True, so all shapes are
                        ' processed.
                        If CheckFieldValueWithinShape(shape, bPerformFix, sDocumentName) And bPerformFix = False Then
                            bReturn = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return bReturn
    End Function

    Private Sub ReplaceFieldWithResultText(ByRef oField As Object)
        Try
            ' The text and the result range are captured first, because the field is deleted
            ' before the text is written back into that range. This leaves plain text where the
            ' field was.
            Dim sResultText As String = oField.Result.Text().ToString()
            Dim oResult = oField.Result

            oField.Delete()
            oResult.Text = sResultText

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

    End Sub

End Module
End Namespace
