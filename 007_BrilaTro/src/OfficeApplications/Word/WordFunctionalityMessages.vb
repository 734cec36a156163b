Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports BrilaTro.WordCustomPart

Namespace OfficeApplications.Word
Friend Module WordFunctionalityMessages

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordFunctionalityMessages")

    Public Sub RelinkHeaderAndFooterFields(oWordDocument As Object)

        Dim oBookmark As Object
        Dim i As Integer

        Try
            ' Fields are created in one pass and bookmarks and variables deleted in a second, so
            ' the Bookmarks collection is not changed while it is being walked. Each variable also
            ' still exists when its field is built from it.
            For Each oBookmark In oWordDocument.Bookmarks
                If Not oBookmark Is Nothing Then
                    ' Left returns the whole name when it is shorter than 3 characters, so short
                    ' bookmark names are skipped without error.
                    If Left(oBookmark.Name, 3) = "UF_" Then
                        ' The merge field's name comes from the document variable that has the
                        ' same name as the bookmark.
                        oWordDocument.Fields.Add(oBookmark.Range, WordFieldTypes.wdFieldMergeField, oWordDocument.Variables.Item(oBookmark.Name))
                    End If
                End If
            Next

            For i = oWordDocument.Bookmarks.Count To 1 Step -1
                oBookmark = oWordDocument.Bookmarks(i)
                If Not oBookmark Is Nothing Then
                    If Left(oBookmark.Name, 3) = "UF_" Then
                        oWordDocument.Variables.Item(oBookmark.Name).Delete()
                        oBookmark.Delete()
                    End If
                End If
            Next

        Catch ex As Exception
            _logger.Error(ex)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oBookmark = Nothing

    End Sub

    Public Sub AutomatedSaveAsThenClose(oTalveRex As TalveRexument)

        'WHEN PRINTING MULTIPLE MAILMERGE RECORDS, THE SYSTEM WILL CALL THIS TO SAVE AS 1 DOCUMENT AND CLOSE

        Try

            ' The first save writes the merged result to its new path. The steps after it strip
            ' merge and template links, and the later DocumentSave writes the detached copy.
            WordFieldCheckVBCRLF.CheckFieldValueVBCRLFInShape(oTalveRex.WordDocument, True)
            WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oTalveRex.PathToSaveAs, WordSaveFormat.None)

            Threading.Thread.Sleep(500)

            WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.CheckAllFields, True)

            ' -1 is wdNotAMergeDocument, which removes the mail merge setup so the saved copy is
            ' no longer tied to the data source.
            oTalveRex.WordDocument.MailMerge.MainDocumentType = wdNotAMergeDocument

            Dim customPart = oTalveRex.LEAPWordCustomPart
            ' The custom part is read again before each deletion instead of reusing the first
            ' reference.
            LEAPWordCustomPartTools.DeleteElement(customPart, "LEAP_GUID")
            customPart = oTalveRex.LEAPWordCustomPart
            LEAPWordCustomPartTools.DeleteElement(customPart, "LEAPUniqueCode")

            oTalveRex.WordDocument.UpdateStylesOnOpen = False

            ' Together with UpdateStylesOnOpen = False, this keeps the saved copy from picking up
            ' styles or links from the template.
            oTalveRex.WordDocument.AttachedTemplate = String.Empty
            WordUpdateDocument.DocumentSave(oTalveRex.WordDocument)

            Threading.Thread.Sleep(500)

        Catch ex As Exception
            _logger.Error(ex)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    Public Sub CancelDocumentNoPrompt(oTalveRex As TalveRexument)

        'SAVE NEW RUN (IF THERE IS ONE) OR DELETE OLD RUN

        Dim x As Integer
        Dim c As Integer = 0
        Dim w

        Try

            Try
                ' If Word cannot report its document count, c stays 0 and the whole cancel is
                ' skipped.
                c = Word.WordApplication.Documents.Count
            Catch ex As Exception
                _logger.Error(ex)
            End Try

            If c <> 0 Then

                w = oTalveRex.WordDocument

                Word.SaveLEAPTemplate(w)

                'Always when the template is opened from Admin or a cancel is called on a pdf preview exe
                'Avoids the save prompt by using a Saved property when the oword document is Closed
                w.Saved = True

                'CREATE NEW ADMIN XML FILE IF NECESSARY
                Dim oNewXDocument = WordXMLToLEAP.GetCancelDocumentXML(oTalveRex, True)

                oTalveRex.CloseInProgress = True
                ' Saved is set again right before Close(False) so Word closes without a save
                ' prompt even if the steps in between changed the document.
                w.Saved = True
                w.Close(False)

                'SAVE XML FILE
                Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oNewXDocument)

                ' Only the first tracked entry with a matching CodeUnique is moved to history. The
                ' reference to the closed Word document is cleared first, so the history entry
                ' does not keep it.
                For x = Word.DocumentCollection.Count - 1 To 0 Step -1
                    If Word.DocumentCollection(x).CodeUnique = oTalveRex.CodeUnique Then
                        Word.DocumentCollection(x).WordDocument = Nothing
                        Word.DocumentCollectionHistory.Add(Word.DocumentCollection(x))
                        Word.DocumentCollection.Remove(Word.DocumentCollection(x))
                        Exit For
                    End If
                Next

                ' Waits up to 10 × 500 ms (about 5 seconds) for Word's document count to drop by
                ' one. If it never does, the method simply carries on.
                For x = 1 To 10
                    If Word.WordApplication.Documents.Count = c - 1 Then
                        ' The toolbox is brought forward only when no tracked documents remain.
                        If Word.DocumentCollection.Count = 0 AndAlso Not oTalveRex.UseRenraRiaServices And My.AutomationSettings.ApplicationRunning Then
                            Application.DoEvents()
                            Tools.Toolbox.BringToFront()
                        End If
                        Exit For
                    Else
                        Threading.Thread.Sleep(500)
                        Application.DoEvents()
                    End If
                Next

            End If

        Catch ex As Exception
            _logger.Error(ex)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        w = Nothing

    End Sub

    Public Sub PasteSelectionIntoNewContainer(oTalveRex As TalveRexument)

        Try

            ' The paste needs a BODY bookmark. Without one the user is told, and nothing else
            ' runs.
            If oTalveRex.WordDocument.Bookmarks.Exists("BODY") = False Then
                MsgBox("The container document does not have a " & "BODY".EncloseInQuotes & " bookmark", MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                Exit Sub
            End If

            WordMiscellaneous.InsertPreviousVariablesIntoDocument(oTalveRex)

            WordMiscellaneous.ReplaceBookmarkContents(oTalveRex)

            ServiceLocator.Resolve(Of ICustomXmlService).CleanupUnreferencedCustomXml(oTalveRex.WordDocument)

            ' Set only after every step above has completed without an exception.
            oTalveRex.FillinsHaveRun = True

        Catch ex As Exception
            _logger.Error(ex)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    Public Sub PerformPrintRoutine(oTalveRex As TalveRexument)

        Try

            If oTalveRex.Action = ElriZaActions.MultiplePrintMailings Then
                ' A merge file of 32,768 bytes (32 KB) or more cancels the document instead of
                ' printing. Exit Try skips the rest of the block, but the action reset after End
                ' Try still runs.
                If New IO.FileInfo(oTalveRex.MergeFilePath).Length >= 32768 Then
                    MsgBox("The merge file has exceeded the size limit", MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                    CancelDocumentNoPrompt(oTalveRex)
                    Exit Try
                End If
            End If
            WordWordXPFieldInconsistency.Analyse38FieldLength(oTalveRex, True)

            SendMailMergeToPrinter1(oTalveRex)

            WordXMLToLEAP.SendNorvoRaingCompletedMessage(oTalveRex)

            Select Case oTalveRex.Action
                Case ElriZaActions.PrintAndSave
                    WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.LockFields, True)
                    Word.SaveDocumentAndClose()

                Case ElriZaActions.MultiplePrintMailings, ElriZaActions.PrintAndClose
                    CancelDocumentNoPrompt(oTalveRex)

                Case ElriZaActions.MultiplePrintEachRecordInMergeFile
                    WordXMLToLEAP.UpdateTalveRexumentXMLONE(oTalveRex, UpdateRecordType.Standard)

            End Select

        Catch ex As Exception
            _logger.Error(ex)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        ' Runs on every path: after a successful print, after an exception, and after the
        ' size-limit cancel.
        WordActions.ActionInProgress(WordActions.WordAutomationAction.None) = True

    End Sub

    Public Sub SendMailMergeToPrinter1(oTalveRex As TalveRexument)

        'METHOD: UNSAFE. Data source is open, print dialog is NOT shown and OK pressed, in the background, data source is closed. Print dialog appears & OK/Cancel pressed. By this time, MS Word has lost contact with the data source & because the data source has been allowed to close, it will print blank pages through to the number of records in the data source.

        Dim oDoc

        Try

            oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters

            ' Printing happens only when the merge file check returns wdFieldNoError. Any other
            ' result leaves the method without printing or showing a message.
            Select Case Global_mMiscellaneous.FixMergeFile(oTalveRex.MergeFilePath)
                Case LEAPFunctionResult.Success

                    With oTalveRex
                        ' The fifth argument is LinkToSource, passed as False.
                        .WordDocument.MailMerge.OpenDataSource(.MergeFilePath, , , , False)
                    End With

                    Word.WordApplication.ActiveWindow.View.ShowFieldCodes = False
                    oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = False

                    ' PrintAndSave is not locked here because PerformPrintRoutine locks its fields
                    ' after printing, just before saving and closing.
                    If Not oTalveRex.Action = ElriZaActions.PrintAndSave Then
                        If (oTalveRex.Action = ElriZaActions.MultiplePrintEachRecordInMergeFile) Or _
                           (oTalveRex.Action = ElriZaActions.MultiplePrintMailings) Then
                            'DO NOT UNDO CHANGES BECAUSE THE CURRENT FUNCTIONALITY REQUIRES 2 SPLIT DOCUMENTS. ERRORS CAN NOW BE SEEN ON CURRENT DOCUMENT
                            WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.LockFieldsMultiplePrint, True)
                        Else
                            WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.LockFields, True)
                        End If
                    End If

                    If (oTalveRex.Action = ElriZaActions.MultiplePrintEachRecordInMergeFile) Or _
                        (oTalveRex.Action = ElriZaActions.MultiplePrintMailings) Then

                        'THE FOLLOWING SETS UP THE METHOD OF PRINTING SO THAT MULTIPLE PRINT
                        'ALLOWS THE SAME QUERY TO BE DONE IN DIFFERENT SESSIONS
                        'THERE IS A POSSIBILITY FOR THE ACTOR TO SEE THE ERRORS FROM THE HIDDEN PRINT MERGE DOCUMENT CALLED Mail Merge Errors

                        oTalveRex.WordDocument.MailMerge.Destination = 1 'WdMailMergeDestination.wdSendToPrinter
                        oTalveRex.WordDocument.MailMerge.Execute()

                        For Each oDoc In Word.WordApplication.Documents
                            If Not oDoc Is Nothing Then
                                ' Only the first document whose name starts with this text,
                                ' compared without regard to case, is closed without saving.
                                If UCase(Left(oDoc.Name, 17)) = "MAIL MERGE ERRORS" Then
                                    oDoc.Close(False)
                                    Exit For
                                End If
                            End If
                        Next

                    Else

                        If My.WordSettings.ShowPrintDialog Then
                            'ShowPrintDialog setting allows system to show a Print Dialog. FUNCTIONALITY: Printing of multiple copies
                            Word.WordApplication.Dialogs(wdDialogFilePrint).Show()
                        Else
                            'BUG: Word Template for Azure when Printing multiple copies will print only 1 document. It ignores the number chosen
                            oTalveRex.WordDocument.PrintOut(False)
                        End If

                    End If

            End Select


        Catch ex As Exception
            _logger.Error(ex)
            'FOR EACH LOOP AND EXIT FOR USED BECAUSE EUPHORIA D EXCEPTION TOR INSISTED THAT A NEXT STATEMENT WAS MISSING WHICH CAN BE CONFUSING FOR OTHER USERS LATER
            For Each oDoc In Word.WordApplication.Documents
                If Not oDoc Is Nothing Then
                    If UCase(Left(oDoc.Name, 17)) = "MAIL MERGE ERRORS" Then
                        oDoc.Close(False)
                        Exit For
                    End If
                End If
            Next

            ' 4198 is logged and dropped without a message. 5142 shows the printer message. Any
            ' other error goes to the general handler.
            Select Case Err.Number
                Case 4198
                    _logger.Error(ex)
                    'EXCEPTION TO STOP ANY CRASHING DURING THE WAIT FOR THE PRINT DIALOG OPTION
                    Exit Try
                Case 5142
                    _logger.Error(ex)
                    '"Printer code 11 error":unable to print fault
                    MsgBox("The document " & oTalveRex.WordDocument.Name & " has failed to print" & vbCrLf & "RESOLUTION: check your default printer is online and try again", MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                Case Else
                    Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Select
        End Try

        oDoc = Nothing

    End Sub


End Module
End Namespace
