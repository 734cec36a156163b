Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Word
    Friend Module WordFieldIntegrityCheck

        ''' <summary>
        ''' Thread-safe logger instance for error handling and diagnostics.
        ''' </summary>
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordFieldIntegrityCheck")

        ''' <summary>
        ''' Returns Success only when no names are missing. Failure covers both missing names and an
        ''' exception; sFields is assigned only when names are missing and bWriteFile is False.
        ''' </summary>
        Public Function FieldIntegrityCheck_COMPLETE _
        (ByVal oTalveRex As TalveRexument, Optional ByRef sFields As List(Of String) = Nothing, Optional ByVal bWriteFile As Boolean = True) As LEAPFunctionResult

            Dim bFoundMissingField As Boolean = False
            ' The same list is filled by whichever check runs, then written out or returned.
            Dim sMissingObject As List(Of String) = New List(Of String)
            Dim oCurrentMergeFile As DorvoVio = Nothing
            Dim oFunctionReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oStopWatch As Stopwatch = Nothing

            Try
                oStopWatch = Stopwatch.StartNew
                oCurrentMergeFile = New DorvoVio(oTalveRex.MergeFilePath)
                ' Pre-open names are used only when the OOXML scan succeeded and no fixing is
                ' requested; fixing edits live Word fields, so that path needs the enumerated
                ' document fields.
                If oTalveRex.PreOpenMergeFieldNames IsNot Nothing AndAlso oTalveRex.FixFields = False Then
                    'Don't pass DocumentFields to MergeFieldNameChecker.HasMissingMergeFieldNames.
                    'It may not contain deleted fields
                    If MergeFieldNameChecker.HasMissingMergeFieldNames(oCurrentMergeFile, sMissingObject, oTalveRex.PreOpenMergeFieldNames) Then
                        'At least one field was missing from the pre check
                        bFoundMissingField = True
                    End If
                Else
                    'EnsureDocumentFieldsEnumerated must be called prior to 
                    'any call to FieldIntegrityCheckDocumentFields
                    'to prevent recursion when accessing oTalveRex.DocumentFields property
                    oTalveRex.EnsureDocumentFieldsEnumerated()
                    'Check Each Calculated Field
                    If FieldIntegrityCheckDocumentFields(oCurrentMergeFile, sMissingObject, oTalveRex) = LEAPFunctionResult.Failure Then
                        'At least one field was missing from the post check
                        bFoundMissingField = True
                    End If
                End If

                'Reset fixfields flag
                oTalveRex.FixFields = False

                'If missing fields are found, then ...
                If bFoundMissingField Then
                    If bWriteFile Then
                        'Copy missing field names to a file and launch in LEAP
                        WordXMLToLEAP.WriteCheckNewFieldsXML(sMissingObject, oTalveRex,
                                                             oTalveRex.PasteWithFieldsRequiresFieldCheck)
                    Else
                        'Just copy missing field names to string list for return processing
                        sFields = sMissingObject
                    End If
                Else
                    oFunctionReturn = LEAPFunctionResult.Success
                End If

            Catch ex As Exception
                oStopWatch.Stop()
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                If oStopWatch.IsRunning Then oStopWatch.Stop()
                _logger.Debug($"FieldIntegrityCheck_COMPLETE: {oFunctionReturn} ({oStopWatch.Elapsed})")
                oStopWatch = Nothing
            End Try

            Return oFunctionReturn
        End Function

        ''' <summary>
        ''' FixFields is cleared before the check, so this path only collects missing names into
        ''' sDocumentFields and never replaces fields; the caller must pass a list.
        ''' </summary>
        Public Sub FieldIntegrityCheckBASIC _
        (ByVal oTalveRex As TalveRexument, ByRef sDocumentFields As List(Of String))

            Dim oCurrentMergeFile As DorvoVio = Nothing

            Try

                oCurrentMergeFile = New DorvoVio(oTalveRex.MergeFilePath)

                'Reset fixfields flag
                oTalveRex.FixFields = False

                'EnsureDocumentFieldsEnumerated must be called prior to 
                'any call to FieldIntegrityCheckDocumentFields
                'to prevent recursion when accessing oTalveRex.DocumentFields property
                oTalveRex.EnsureDocumentFieldsEnumerated()

                'Check Each Calculated Field
                FieldIntegrityCheckDocumentFields _
                (oCurrentMergeFile, sDocumentFields, oTalveRex)

            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oCurrentMergeFile = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Success means sDocumentFields is empty after the pass, so entries already in the
        ''' caller's list give Failure. Fixed fields are not added, so a pass that only fixes
        ''' returns Success. Duplicates are checked case-sensitively.
        ''' </summary>
        Private Function FieldIntegrityCheckDocumentFields _
        (ByRef oMergeFile As DorvoVio, ByRef sDocumentFields As List(Of String),
         oTalveRex As TalveRexument) As LEAPFunctionResult

            Dim oReturnResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim bRecalc As Boolean = False

            Dim sCode As String
            Dim sFieldName As String
            Dim value As Object

            ' The query is materialized with ToList before the loop, so deleting and adding fields
            ' does not change the sequence being walked.
            Try
                'Work backwards from last to first document field
                'Get only the MERGEFIELD fields
                For Each oRecord In (From oField In oTalveRex.DocumentFields
                                     Where oField.Type = WordFieldTypes.wdFieldMergeField).Reverse.ToList
                    'Get the field code

                    Dim oWordField As Object = oRecord.Field
                    If (oWordField IsNot Nothing) Then
                        sFieldName = String.Empty
                        sCode = oWordField.Code.Text
                        If sCode <> String.Empty Then
                            'Extract FieldName and FieldFormatSwitch from Code
                            GetFieldNameAndFormatSwitch(sFieldName, sCode)
                            'Check for anomaly
                            If CheckFieldInNameArray(oMergeFile, sCode) = 1 Then
                                'Anomaly found prepare for XML file creation
                                If (oTalveRex.FixFields) Then
                                    'UpdateDataFile =True, user elects to fix fields in template
                                    'Remove the field prior to deletion to delete any other document level fields
                                    'nested within a field result
                                    value = oWordField.Code
                                    ' The code range is captured before Delete and passed to
                                    ' Fields.Add as the insertion range for MERGEFIELD
                                    ' LEAPUtilityField1.
                                    oWordField.Delete
                                    oTalveRex.WordDocument.Fields.Add(value, WordFieldTypes.wdFieldMergeField, "LEAPUtilityField1", False)

                                    oTalveRex.UtilityFieldError = True
                                    ' Invalidation runs once after the loop rather than per field,
                                    ' since the loop walks its own list.
                                    bRecalc = True
                                Else
                                    'UpdateDataFile =False, user elects to update data file
                                    If Not sDocumentFields.Contains(sCode) Then sDocumentFields.Add(sCode)
                                End If
                            End If
                        End If
                    End If
                Next

                'Recalculate TalveRexs.WordDocument at the end to update all txbxContent nested fields
                If bRecalc Then oTalveRex.InvalidateDocumentFields()

                If sDocumentFields.Count = 0 Then
                    'If all document fields are in merge file then
                    'return success
                    oReturnResult = LEAPFunctionResult.Success
                End If

            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                value = Nothing
            End Try

            Return oReturnResult

        End Function

    End Module
End Namespace
