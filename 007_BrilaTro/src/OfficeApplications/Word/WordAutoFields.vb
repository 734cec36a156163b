' Applies one requested field operation to a Word document wrapper. EnumerateDocumentFields is the
' public entry point: it checks the action against EnumerateFieldsActions, makes sure the
' wrapper's DocumentFields list is built, and then hands off to PerformActionByFieldType, which
' picks one FieldAction_ routine. Each routine filters DocumentFields by field type or code text
' and then locks, unlocks, unlinks, formats, deletes or converts the matching Word fields. Several
' lock and unlock routines also toggle embedded fields through LockUnlockEmbeddedFields when the
' LockEmbeddedFields setting is on. Errors travel back to EnumerateDocumentFields, which
' invalidates the field list and retries once for a deleted-object error.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils.ErrorHandlerUtils
Imports ElriZa.Content.Interop

Namespace OfficeApplications.Word
Friend Module WordAutoFields
    ''' <summary>
    ''' Acts as the whitelist for EnumerateDocumentFields. It holds the same 15 actions that
    ''' PerformActionByFieldType handles, and any other action makes the entry point return before
    ''' the field list is touched.
    ''' </summary>
    Private ReadOnly EnumerateFieldsActions As New List(Of ElriZaActions) From {
        ElriZaActions.SpellChecker,
        ElriZaActions.UnlockFields,
        ElriZaActions.LockAskFillinFields,
        ElriZaActions.LockFields,
        ElriZaActions.LockFieldsMultiplePrint,
        ElriZaActions.LockAllFields,
        ElriZaActions.UnlockAllFields,
        ElriZaActions.UnlinkLEAPMergeFields,
        ElriZaActions.HighlightFields,
        ElriZaActions.UnlockStandardMergeFields,
        ElriZaActions.LockStandardMergeFields,
        ElriZaActions.ConvertToText,
        ElriZaActions.ConvertGUIDToBarcode,
        ElriZaActions.UnlockAskFillinFields,
        ElriZaActions.RemoveFields
    }

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(WordAutoFields))

    ''' <summary>
    ''' Maps each action to its routine. The lock and unlock pairs for Ask/Fill-in and for standard
    ''' merge fields share one routine that takes a flag. showWarning is passed only to
    ''' ConvertToText.
    ''' </summary>
    Friend Sub PerformActionByFieldType(oTalveRex As TalveRexument, oAction As ElriZaActions, showWarning As Boolean)
        Select Case oAction
            Case ElriZaActions.SpellChecker
                FieldAction_SpellChecker(oTalveRex)
            Case ElriZaActions.UnlockFields
                FieldAction_UnlockFields(oTalveRex)
            Case ElriZaActions.LockAskFillinFields
                FieldAction_LockAskFillinFields(oTalveRex, True)
            Case ElriZaActions.LockFields
                FieldAction_LockFields(oTalveRex)
            Case ElriZaActions.LockFieldsMultiplePrint
                FieldAction_LockFieldsMultiplePrint(oTalveRex)
            Case ElriZaActions.LockAllFields
                FieldAction_LockAllFields(oTalveRex)
            Case ElriZaActions.UnlockAllFields
                FieldAction_UnlockAllFields(oTalveRex)
            Case ElriZaActions.UnlinkLEAPMergeFields
                FieldAction_UnlinkLEAPMergeFields(oTalveRex)
            Case ElriZaActions.HighlightFields
                FieldAction_HighlightFields(oTalveRex)
            Case ElriZaActions.UnlockStandardMergeFields
                FieldAction_UnlockLockStandardMergeFields(oTalveRex, False)
            Case ElriZaActions.LockStandardMergeFields
                FieldAction_UnlockLockStandardMergeFields(oTalveRex, True)
            Case ElriZaActions.ConvertToText
                FieldAction_ConvertToText(oTalveRex, showWarning)
            Case ElriZaActions.ConvertGUIDToBarcode
                FieldAction_ConvertGUIDToBarcode(oTalveRex)
            Case ElriZaActions.UnlockAskFillinFields
                FieldAction_LockAskFillinFields(oTalveRex, False)
            Case ElriZaActions.RemoveFields
                FieldAction_RemoveFields(oTalveRex)
        End Select
    End Sub

    ''' <summary>
    ''' Runs at most two passes. A pass ends with Exit Do on success, with Exit Sub on a guard, or
    ''' with Continue Do only for the first "Object has been deleted." error. Each pass gets its own
    ''' Stopwatch, and the Finally block logs that pass's result and time.
    ''' </summary>
    Public Sub EnumerateDocumentFields(ByRef oTalveRex As TalveRexument, oAction As ElriZaActions, Optional showWarning As Boolean = True)
        Dim result = LEAPFunctionResult.Failure
        Dim invalidationRetried = False
        Do
            Dim sw = Stopwatch.StartNew()

            Try
                ' This guard sits inside Try, so leaving here still runs Finally, which logs the
                ' result as Failure.
                If IsNothing(oTalveRex) OrElse Not EnumerateFieldsActions.Contains(oAction) Then
                    Exit Sub
                End If

                ' The action routines read oTalveRex.DocumentFields, so they are skipped if the
                ' list could not be enumerated.
                oTalveRex.EnsureDocumentFieldsEnumerated()
                If Not oTalveRex.DocumentFieldsEnumerated Then
                    Exit Sub
                End If

                PerformActionByFieldType(oTalveRex, oAction, showWarning)

                result = LEAPFunctionResult.Success
                Exit Do

            Catch ex As Exception
                _logger.Error(ex, Nothing)

                ' The cached field list is dropped on every error. The retry pass therefore calls
                ' EnsureDocumentFieldsEnumerated again instead of reusing the list that failed.
                oTalveRex.InvalidateDocumentFields()

                ' Exact message match. FieldAction_LockFields rethrows with the original message,
                ' so its errors still qualify. The second such error falls through and shows the
                ' error dialog.
                If ex.Message = "Object has been deleted." And Not invalidationRetried Then
                    invalidationRetried = True
                    Continue Do
                End If

                sw.Stop()
                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
                Exit Do

            Finally
                If sw.IsRunning Then sw.Stop()

                _logger.Debug($"EnumerateDocumentFields: {result} ({oAction} - {sw.Elapsed})")
                sw = Nothing
            End Try
        Loop
    End Sub


    ''' <summary>
    ''' Returns True when the IF field's code starts by comparing two page-count fields. Spaces are
    ''' removed and the code is upper-cased first. At least two of the three distinct page markers
    ''' must appear somewhere in the code. Then the start is tested against all 54 combinations of
    ''' "IF" + marker + operator + marker. On an exception, the error is shown and False is
    ''' returned.
    ''' </summary>
    Private Function CheckIfForPages(sFieldCode As String) As Boolean
        Dim esc, fid As String

        Dim colEndFormats As New List(Of String)
        Dim colFieldNames As New List(Of String)
        Dim FieldName, Format
        Dim sFullField As String
        Dim iFieldNames As Integer
        Dim iFieldName

        ' Each field name in colFieldNames is wrapped in this Chr(19)/Chr(21) pair. The code text
        ' must contain these characters around the nested field names for a match.
        esc = Chr(19)
        fid = Chr(21)

        CheckIfForPages = False
        Try

            sFieldCode = UCase(Replace(Trim(sFieldCode), " ", ""))

            'fields that return actual page numbers (not formats)
            colFieldNames.Add(esc & "NUMPAGES" & fid)
            colFieldNames.Add(esc & "PAGE" & fid)
            colFieldNames.Add(esc & "SECTIONPAGES" & fid)

            iFieldNames = 0
            ' Each marker is counted at most once, however often it repeats. For example, a code
            ' holding only PAGE twice counts 1 and returns False.
            For Each FieldName In colFieldNames
                If InStr(1, UCase(sFieldCode), UCase(FieldName)) > 0 Then
                    iFieldNames = iFieldNames + 1
                End If
            Next

            If iFieldNames >= 2 Then
                ' "<" is tried before "<=", but that causes no false match. For code
                ' "IF"+PAGE+"<="+NUMPAGES, the "<" candidate expects the Chr(19) character where
                ' "=" stands, so only the "<=" candidate matches.
                colEndFormats.Add("=")
                colEndFormats.Add("<>")
                colEndFormats.Add("<")
                colEndFormats.Add("<=")
                colEndFormats.Add(">")
                colEndFormats.Add(">=")

                For Each Format In colEndFormats
                    For Each FieldName In colFieldNames
                        For Each iFieldName In colFieldNames
                            sFullField = "IF" & FieldName & Format & iFieldName
                            sFullField = UCase(Replace(sFullField, " ", ""))
                            ' This length check keeps Left from being compared against a code
                            ' shorter than the candidate.
                            If Len(sFieldCode) >= Len(sFullField) Then
                                If sFullField = Left(sFieldCode, Len(sFullField)) Then
                                    CheckIfForPages = True
                                    Exit Function
                                End If
                            End If
                        Next
                    Next
                Next
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' Applies to every field of any type. It sets the result range's language to wdEnglishAUS and
    ''' turns proofing back on so those results are spell-checked.
    ''' </summary>
    Private Sub FieldAction_SpellChecker(oTalveRex As TalveRexument)
        For Each oField In oTalveRex.DocumentFields
            With oField.Field.Result
                .LanguageID = wdEnglishAUS
                .NoProofing = False
            End With
        Next
    End Sub

    ''' <summary>
    ''' Unlocks Ask, Fill-in, IF, SET and REF fields. Embedded fields are unlocked too, but only
    ''' when the LockEmbeddedFields setting is on.
    ''' </summary>
    Private Sub FieldAction_UnlockFields(oTalveRex As TalveRexument)
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldAsk Or
                                  oRecord.Type = WordFieldTypes.wdFieldFillIn Or
                                  oRecord.Type = WordFieldTypes.wdFieldIf Or
                                  oRecord.Type = WordFieldTypes.wdFieldSet Or
                                  oRecord.Type = WordFieldTypes.wdFieldRef)
            oField.Field.Locked = False
        Next

        If My.WordSettings.LockEmbeddedFields Then
            LockUnlockEmbeddedFields(oTalveRex, False)
        End If
    End Sub


    ''' <summary>
    ''' Serves both LockAskFillinFields (True) and UnlockAskFillinFields (False). IF fields are not
    ''' touched here.
    ''' </summary>
    Private Sub FieldAction_LockAskFillinFields(oTalveRex As TalveRexument, bLocked As Boolean)
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldAsk Or
                                  oRecord.Type = WordFieldTypes.wdFieldFillIn Or
                                  oRecord.Type = WordFieldTypes.wdFieldSet Or
                                  oRecord.Type = WordFieldTypes.wdFieldRef)

            oField.Field.Locked = bLocked
            'REF - we shouldn't lock it for Unlock action or it is unlinked by default after creating
            If oField.Type = WordFieldTypes.wdFieldRef AndAlso UCase(Left(Trim(oField.Field.Code.Text), 8)) = "REF REF_" Then
                oField.Field.Locked = Not bLocked
            End If
        Next
    End Sub

    ''' <summary>
    ''' Locks Ask and Fill-in fields, optionally refreshes unlocked IF fields, and then locks
    ''' embedded fields. Any error is rethrown with its original message so EnumerateDocumentFields
    ''' can still recognise the deleted-object case.
    ''' </summary>
    Private Sub FieldAction_LockFields(oTalveRex As TalveRexument)
        Try
            For Each oField In (From oRecord In oTalveRex.DocumentFields
                                Where oRecord.Type = WordFieldTypes.wdFieldAsk Or
                                      oRecord.Type = WordFieldTypes.wdFieldFillIn)
                oField.Field.Locked = True
            Next

            If Word.RefreshFields Then
                RefreshUnlcokedIFs(oTalveRex)
            End If

            ' If any IF field compares page-count fields, the sub returns here, so the
            ' embedded-field step below does not run for that document.
            For Each oField In (From oRecord In oTalveRex.DocumentFields
                                Where oRecord.Type = WordFieldTypes.wdFieldIf)
                If CheckIfForPages(oField.Field.Code.Text.ToString) Then
                    Exit Sub
                End If
            Next

            If My.WordSettings.LockEmbeddedFields Then
                LockUnlockEmbeddedFields(oTalveRex, True)
            End If
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets one failing Update skip to the next IF field instead of stopping
    ''' the loop. Only IF fields that are currently unlocked are updated.
    ''' </summary>
    Private Sub RefreshUnlcokedIFs(oTalveRex As TalveRexument)
        On Error Resume Next
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldIf And oRecord.Field.Locked = False)
            oField.Field.Update()
        Next
    End Sub


    ''' <summary>
    ''' Does the same locking as FieldAction_LockFields, but without refreshing IF fields or
    ''' checking for page comparisons, so embedded fields are always handled when the setting is on.
    ''' </summary>
    Private Sub FieldAction_LockFieldsMultiplePrint(oTalveRex As TalveRexument)
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldAsk Or
                                  oRecord.Type = WordFieldTypes.wdFieldFillIn)
            oField.Field.Locked = True
        Next

        If My.WordSettings.LockEmbeddedFields Then
            LockUnlockEmbeddedFields(oTalveRex, True)
        End If
    End Sub


    ''' <summary>
    ''' Locks Ask, Fill-in, IF and merge fields. Unlike FieldAction_UnlockAllFields, the filter
    ''' leaves SET and REF fields untouched.
    ''' </summary>
    Private Sub FieldAction_LockAllFields(oTalveRex As TalveRexument)
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldAsk Or
                                  oRecord.Type = WordFieldTypes.wdFieldFillIn Or
                                  oRecord.Type = WordFieldTypes.wdFieldIf Or
                                  oRecord.Type = WordFieldTypes.wdFieldMergeField)
            oField.Field.Locked = True
        Next

        If My.WordSettings.LockEmbeddedFields Then
            LockUnlockEmbeddedFields(oTalveRex, True)
        End If
    End Sub


    Private Sub FieldAction_UnlockAllFields(oTalveRex As TalveRexument)
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldAsk Or
                                  oRecord.Type = WordFieldTypes.wdFieldFillIn Or
                                  oRecord.Type = WordFieldTypes.wdFieldIf Or
                                  oRecord.Type = WordFieldTypes.wdFieldSet Or
                                  oRecord.Type = WordFieldTypes.wdFieldRef Or
                                  oRecord.Type = WordFieldTypes.wdFieldMergeField)
            oField.Field.Locked = False
        Next

        If My.WordSettings.LockEmbeddedFields Then
            LockUnlockEmbeddedFields(oTalveRex, False)
        End If
    End Sub


    ''' <summary>
    ''' Replaces Ask, Fill-in, IF and merge fields with their current results.
    ''' </summary>
    Private Sub FieldAction_UnlinkLEAPMergeFields(oTalveRex As TalveRexument)
        Dim colFields = From oRecord In oTalveRex.DocumentFields
                        Where oRecord.Type = WordFieldTypes.wdFieldAsk Or
                              oRecord.Type = WordFieldTypes.wdFieldFillIn Or
                              oRecord.Type = WordFieldTypes.wdFieldIf Or
                              oRecord.Type = WordFieldTypes.wdFieldMergeField

        Dim bDocShowingHiddenTextForSession As Boolean

        bDocShowingHiddenTextForSession = False
        ' Hidden text is shown only for the duration of the unlinks. The flag records whether this
        ' sub changed the view, so a view that already showed hidden text is left as it was.
        If oTalveRex.WordDocument.ActiveWindow.View.ShowHiddenText <> True Then
            oTalveRex.WordDocument.ActiveWindow.View.ShowHiddenText = True
            bDocShowingHiddenTextForSession = True
        End If

        ' Unlinks in reverse DocumentFields order. If that list is in document order, each unlink
        ' then only changes text after the fields still waiting.
        For Each oField In colFields.Reverse
            oField.Field.Unlink()
        Next

        If bDocShowingHiddenTextForSession = True Then
            oTalveRex.WordDocument.ActiveWindow.View.ShowHiddenText = False
        End If
    End Sub


    ''' <summary>
    ''' Matches only merge fields whose whole trimmed code equals "MERGEFIELD LEAPUtilityField1",
    ''' ignoring case. A code carrying a switch, such as "MERGEFIELD LEAPUtilityField1 \*
    ''' MERGEFORMAT", is not matched.
    ''' </summary>
    Private Sub FieldAction_HighlightFields(oTalveRex As TalveRexument)
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldMergeField And
                            UCase(Trim(oRecord.Field.Code.Text)) = UCase("MERGEFIELD LEAPUtilityField1"))

            oField.Field.Result.Bold = True
            oField.Field.Result.Font.ColorIndex = 6
        Next
    End Sub


    ''' <summary>
    ''' Uses the same exact-code filter as FieldAction_HighlightFields, but deletes the matched
    ''' fields instead of formatting them.
    ''' </summary>
    Private Sub FieldAction_RemoveFields(oTalveRex As TalveRexument)
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldMergeField And
                            UCase(Trim(oRecord.Field.Code.Text)) = UCase("MERGEFIELD LEAPUtilityField1"))

            oField.Field.Delete()
        Next
    End Sub


    ''' <summary>
    ''' Serves both LockStandardMergeFields (True) and UnlockStandardMergeFields (False), and
    ''' touches only merge fields.
    ''' </summary>
    Private Sub FieldAction_UnlockLockStandardMergeFields(oTalveRex As TalveRexument, bLock As Boolean)
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldMergeField)
            oField.Field.Locked = bLock
        Next
    End Sub


    ''' <summary>
    ''' Unlinks a field only when its range encloses the whole current selection. The list is
    ''' reversed and copied to a List first. A failure on one field is logged and the loop moves on
    ''' to the next. The message box appears only when showWarning is set and nothing was unlinked.
    ''' </summary>
    Private Sub FieldAction_ConvertToText(ByRef oTalveRex As TalveRexument, showWarning As Boolean)
        dim bFound = False
        Dim oFields As List(Of TalveRexumentField) = (From oRecord In oTalveRex.DocumentFields
                Where oRecord.Type = WordFieldTypes.wdFieldAsk Or
                      oRecord.Type = WordFieldTypes.wdFieldFillIn Or
                      oRecord.Type = WordFieldTypes.wdFieldIf Or
                      oRecord.Type = WordFieldTypes.wdFieldSet Or
                      oRecord.Type = WordFieldTypes.wdFieldRef Or
                      oRecord.Type = WordFieldTypes.wdFieldMergeField Or
                      oRecord.Type = WordFieldTypes.wdFieldDate).Reverse.ToList()

        For i As Integer = 0 To oFields.Count - 1
            Dim oField As TalveRexumentField = oFields(i)

            Try
                ' DATE fields are tested against the whole field span (Field_Start to Field_End),
                ' while every other type is tested against its result range. For example, a result
                ' spanning 95 to 110 contains a selection from 100 to 105, but not one from 100 to
                ' 120.
                If oField.Type = WordFieldTypes.wdFieldDate Then
                    If oField.Field_Start <= WordApplication.Selection.Start And oField.Field_End >= WordApplication.Selection.End Then
                        bFound = True
                        oField.Field.Unlink()
                    End If
                Else
                    If oField.Field.Result.Start <= WordApplication.Selection.Start And
                        oField.Field.Result.End >= WordApplication.Selection.End Then
                        bFound = True
                        oField.Field.Unlink()
                    End If
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                'Continue to the next field
            End Try
        Next
        If showWarning And bFound = False Then
            MsgBox(My.Resources.MessageSelectionContainsNoFields, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
        End If
    End Sub


    ''' <summary>
    ''' Uses StartsWith, so codes with a suffix or switches after "MERGEFIELD MATTER__GUID" also
    ''' match, ignoring case. Each matched field goes to WordBarcode and is then removed from the
    ''' cached list.
    ''' </summary>
    Private Sub FieldAction_ConvertGUIDToBarcode(oTalveRex As TalveRexument)
        Dim oFields =
                (From oRecord In oTalveRex.DocumentFields
                 Where oRecord.Type = WordFieldTypes.wdFieldMergeField And
                           UCase(Trim(oRecord.Field.Code.Text)).StartsWith(UCase("MERGEFIELD MATTER__GUID"))
                )

        ' The loop counts down, so removing entry i from DocumentFields leaves entries 0 to i-1 of
        ' the filtered sequence at the same positions for the next pass.
        For i As Integer = oFields.Count - 1 To 0 Step -1
            Dim oField = oFields(i)
            WordBarcode.CovertMatterGUIDToBarcode(oField.Field)
            oTalveRex.DocumentFields.Remove(oField)
        Next
    End Sub

    ''' <summary>
    ''' Shared by the lock and unlock routines. They call it only when
    ''' My.WordSettings.LockEmbeddedFields is on.
    ''' </summary>
    Private Sub LockUnlockEmbeddedFields(oTalveRex As TalveRexument, bLock As Boolean)
        For Each oField In (From oRecord In oTalveRex.DocumentFields
                            Where oRecord.Type = WordFieldTypes.wdFieldEmbed)
            oField.Field.Locked = bLock
        Next
    End Sub

End Module
End Namespace
