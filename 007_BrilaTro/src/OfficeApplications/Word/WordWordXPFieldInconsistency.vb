' Renames merge-data fields whose names exceed 38 characters by removing the "__" separator,
' upper-casing the part before it and lower-casing the part after it. The merge file is then saved
' and the document's references are updated through ChangeWordNameReference. Each rename is
' appended to a per-document text file, keyed by CodeUnique, as a tab-separated line holding the
' new name and then the old name. RunNameChangeInReverse reads that file back and passes each pair
' with its two names swapped, so the document returns to the long names. That file is the only
' state the two functions share, so the reverse step only has work to do after
' Analyse38FieldLength has run with bWriteTextFile True.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Word
    Module WordWordXPFieldInconsistency

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordWordXPFieldInconsistency")


        ''' <summary>
        ''' Method to analyse the merge data file for any field names that exceed
        ''' 38 characters. If any are found they are renamed (the "__" separator
        ''' is removed) so that DataEase Word XP is able to read these fields. This now only
        ''' relates to SEB 38 field names.
        ''' </summary>
        Public Function Analyse38FieldLength(oTalveRex As TalveRexument,
                                             Optional bWriteTextFile As Boolean = True) As LEAPFunctionResult

            Const THE_SEPARATOR As String = "__"
            Dim oDorvoVio As DorvoVio = Nothing
            Dim oLEAPMergeField As DorvoVio.LEAPMergeField = Nothing
            Dim lShortNamePoint As Long
            Dim bNameChanged As Boolean = False
            Dim sBeforePartOfName As String
            Dim sMainPartOfName As String
            Dim oNameChangeRecords As New List(Of NameChange)
            Dim colRenamedFields As New Collection
            Dim iIndex As Integer
            Dim oLEAPFunctionResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oFuncStopWatch As Stopwatch = Nothing

            Try
                oFuncStopWatch = Stopwatch.StartNew()

                oDorvoVio = New DorvoVio(oTalveRex.MergeFilePath)


                If bWriteTextFile Then
                    If My.FilePaths.FilePaths.LEAPXPFieldNameChangesTXT(oTalveRex.CodeUnique).Exists Then
                        ' A previous run's file is deleted so the appends below start from an
                        ' empty file rather than adding to stale pairs.
                        My.FilePaths.FilePaths.LEAPXPFieldNameChangesTXT(oTalveRex.CodeUnique).Delete()
                    End If
                End If


                ' The upper bound is evaluated once when the loop starts, so fields appended by
                ' this loop are never visited again.
                For iIndex = 0 To oDorvoVio.Fields.Count - 1
                    oLEAPMergeField = oDorvoVio.Fields.Item(iIndex)

                    If oLEAPMergeField.FieldName.Length > 38 Then   'we have a long field name
                        ' This flag is set before the separator check, so a long name without "__"
                        ' still triggers the save and the document pass below, even though nothing
                        ' is renamed.
                        bNameChanged = True
                        'record if default "__" separator is present in name
                        lShortNamePoint = InStr(1, oLEAPMergeField.FieldName, THE_SEPARATOR)

                        If lShortNamePoint = 0 Then
                            'no default "__" separator found
                            Continue For
                        Else
                            'extract two parts of the field name
                            sBeforePartOfName = Left(oLEAPMergeField.FieldName, CInt(lShortNamePoint - 1))
                            sMainPartOfName = Right(oLEAPMergeField.FieldName, CInt(Len(oLEAPMergeField.FieldName) - (lShortNamePoint + 1)))
                        End If

                        Dim oNewLEAPMergeField As New DorvoVio.LEAPMergeField
                        oNewLEAPMergeField.FieldName = UCase(sBeforePartOfName) & LCase(sMainPartOfName)
                        oNewLEAPMergeField.FieldValues = oLEAPMergeField.FieldValues
                        ' The renamed copy is added alongside the original field, which stays in
                        ' the data file with its long name.
                        oDorvoVio.Fields.Add(oNewLEAPMergeField)
                        'keep a reference to the field in the data file
                        colRenamedFields.Add(oDorvoVio.Fields.IndexOf(oLEAPMergeField))
                        ' Records the pair in the order new then old, which
                        ' ChangeWordNameReference uses to rewrite the document.
                        oNameChangeRecords.Add(New NameChange(oNewLEAPMergeField.FieldName, oLEAPMergeField.FieldName))
                        If bWriteTextFile Then
                            System.IO.File.AppendAllText(My.FilePaths.FilePaths.LEAPXPFieldNameChangesTXT(oTalveRex.CodeUnique).FullName,
                                                         oNewLEAPMergeField.FieldName & vbTab & oLEAPMergeField.FieldName & Environment.NewLine)
                        End If

                        oNewLEAPMergeField = Nothing
                    End If

                    oLEAPMergeField = Nothing
                Next


                ' Saving and updating the document happen once, after all fields are scanned,
                ' rather than once per rename.
                If bNameChanged = True Then
                    'write the merge file back to disk
                    oDorvoVio.Save(True)
                    'run over the document and make the name changes

                    ChangeWordNameReference(oTalveRex, False, oNameChangeRecords)

                End If

                oLEAPFunctionResult = LEAPFunctionResult.Success

            Catch ex As Exception
                oFuncStopWatch.Stop()
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try

            If oFuncStopWatch.IsRunning Then oFuncStopWatch.Stop()
            _logger.Debug($"Analyse38FieldLength: {oLEAPFunctionResult} ({oFuncStopWatch.Elapsed})")

            oNameChangeRecords = Nothing
            colRenamedFields = Nothing

            oDorvoVio = Nothing
            oFuncStopWatch = Nothing


            Return oLEAPFunctionResult

        End Function


        Public Function RunNameChangeInReverse(oTalveRex As TalveRexument) As LEAPFunctionResult

            Dim sNewAlbeRelName As String
            Dim sOldAlbeRelName As String
            Dim lTab As Integer
            Dim sLine() As String
            Dim oNameChangeRecords As New List(Of NameChange)
            Dim oLEAPFunctionResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oFuncStopWatch As Stopwatch = Nothing

            Try
                oFuncStopWatch = Stopwatch.StartNew()

                ' With no change file there is nothing to undo, so the result is Success and Exit
                ' Try skips the read.
                If My.FilePaths.FilePaths.LEAPXPFieldNameChangesTXT(oTalveRex.CodeUnique).Exists = False Then
                    'no changes
                    oLEAPFunctionResult = LEAPFunctionResult.Success
                    Exit Try
                End If
                oTalveRex.SaveWithCodes = True

                sLine = Tools.FileSystem.FileSystem.ReadAllLines(My.FilePaths.FilePaths.LEAPXPFieldNameChangesTXT(oTalveRex.CodeUnique).FullName, False)
                For Each textLine In sLine
                    ' Blank lines, such as one left by a trailing newline, are skipped so the tab
                    ' split below is not applied to them.
                    If textLine.Trim = String.Empty Then
                        Continue For
                    End If
                    ' For "ABcdef<tab>Ab__CdEf", lTab is 7. Left takes 6 characters ("ABcdef") and
                    ' Right takes 15-7=8 characters ("Ab__CdEf").
                    lTab = InStr(1, textLine, vbTab)

                    ' The first column was written as the new short name, so here the short name
                    ' becomes the "old" side.
                    sOldAlbeRelName = Left(textLine, lTab - 1)
                    sNewAlbeRelName = Right(textLine, Len(textLine) - lTab)
                    ' Arguments are swapped relative to Analyse38FieldLength, so the short name is
                    ' replaced by the long one.
                    oNameChangeRecords.Add(New NameChange(sNewAlbeRelName, sOldAlbeRelName))
                Next

                ChangeWordNameReference(oTalveRex, False, oNameChangeRecords)

                oLEAPFunctionResult = LEAPFunctionResult.Success

            Catch ex As Exception
                oFuncStopWatch.Stop()
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try

            If oFuncStopWatch.IsRunning Then oFuncStopWatch.Stop()
            _logger.Debug($"RunNameChangeInReverse: {oLEAPFunctionResult} ({oFuncStopWatch.Elapsed})")

            oNameChangeRecords = Nothing
            oFuncStopWatch = Nothing

            Return oLEAPFunctionResult

        End Function

    End Module

End Namespace
