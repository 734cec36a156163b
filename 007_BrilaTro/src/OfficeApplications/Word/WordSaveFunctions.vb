Imports BrilaTro.Tools.FileSystem
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.Tools.XML

Namespace OfficeApplications.Word
''' <summary>
''' Saves the open matter document as a new document or as a copy. Failures are logged and shown to
''' the user rather than thrown.
''' </summary>
Module WordSaveFunctions
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordSaveFunctions")

    ''' <summary>
    ''' bSaveNewDocument True saves as a new document and False saves a copy. It returns quietly
    ''' when the exit check fails, the application is not running, or the user cancels the name
    ''' form.
    ''' </summary>
    Public Sub CreateNewDocumentOnMatter(ByRef oTalveRexument As TalveRexument, bSaveNewDocument As Boolean)
        Dim sNewFileName As String = String.Empty

        Try
            If WordMiscellaneous.ExitConditionONE(oTalveRexument) Then Return

            Dim sAutomationCallBackString As String = IIf(bSaveNewDocument, "Save As New Document on Matter", "Save as Copy of Document on Matter")

            ' Design-services documents skip the running-application check, and the action label
            ' above is passed along with that check.
            If Not oTalveRexument.UseRenraRiaServices AndAlso Not AutomationSettings.ApplicationRunning(True, sAutomationCallBackString) Then Return

            'interact with user and get new document name
            If WordInterfaceToUI.ShowNewDocumentNameForm(bSaveNewDocument, oTalveRexument, sNewFileName) = LEAPFunctionResult.Failure Then Return

            If bSaveNewDocument Then
                SaveNewDocument(oTalveRexument, sNewFileName)
            Else
                CopyTalveRexument(oTalveRexument, sNewFileName)
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")

        End Try
    End Sub

    ''' <summary>
    ''' NewDocument is True only around the rename and the version save, so both run while the
    ''' document counts as new. It is not reset if either call throws.
    ''' </summary>
    Private Sub SaveNewDocument(ByRef oTalveRexument As TalveRexument, sNewName As String)
        Try
            oTalveRexument.NewDocument = True
            oTalveRexument.Name = sNewName
            oTalveRexument.RenameWordDocumentFile()

            'save document content & version
            oTalveRexument.SaveDocumentVersion()

            oTalveRexument.NewDocument = False

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")

        End Try
    End Sub

    Private Sub CopyTalveRexument(ByRef oTalveRexument As TalveRexument, sNewName As String)
        ' The copy goes in OfficeDocuments with the source's extension and a numeric suffix added
        ' to the name.
        Dim oNewFile As New IO.FileInfo(FileSystem.ConstructFileName(DirectoryPaths.OfficeDocuments.ToString(), sNewName, IO.Path.GetExtension(oTalveRexument.WordDocument.FullName), FileSystem.FileNameSuffix.Number))

        'create the copy of original LEAP document
        Dim oFileToBeCopied As New IO.FileInfo(oTalveRexument.WordDocument.FullName)

        Dim oNewTalveRexument As TalveRexument = Nothing
        Dim oNewDocumentXML As XElement = Nothing
        Dim sCurrentLeapUnprotectPassword As String = String.Empty

        Try


            'Unposible to save another version of the document without close it if was opened to edit
            'If the document is completed, there is not care about the initial version but in case of ongoing
            'documents when reopened to continue working they will have an version extra
            WordUpdateDocument.DocumentSaveAs(oTalveRexument.WordDocument,
                                                  oNewFile.FullName, WordSaveFormat.None)

            'if Leap Locked
            'Saving as copy is going to remove the protection free editing for the current document
            'We might have to reprotect the current document!
            'Need to unprotect the copy
            WordUpdateDocument.DocumentSaveAs(oTalveRexument.WordDocument,
                                                  oFileToBeCopied.FullName, WordSaveFormat.None)



            ' By now the open document has been saved to the copy path and then back to its own
            ' path. It stays bound to the original while the copy is opened hidden.
            Dim oWordDocument = Word.WordApplication.Documents.Open(oNewFile.FullName, Visible:=False)

            If Not oTalveRexument.LockType = WordLockTypes.None Then

                ' Only Leap-locked protection is removed from the copy, using the original's
                ' password. Other protection types are left on it.
                If oTalveRexument.LeapLockedDocument Then

                    'Remove the password from the document (Inverse of Protect.... as it's now open)
                    sCurrentLeapUnprotectPassword = oTalveRexument.LEAPProtectPassword
                    If WordDocumentProtection.UnprotectWordDocumentWithPassword(oWordDocument, sCurrentLeapUnprotectPassword) <> LEAPFunctionResult.Success Then

                        oWordDocument.Close(False)
                        Throw New BrilaTroException("An error occured while saving a copy of this document. Please try again..",
                                                                New Exception("UnprotectWordDocumentWithPassword failed"))

                    End If


                End If


            End If


            ' The copy shares the original's matter, merge file, callback and field codes, but it
            ' is flagged as a copy and not as an import.
            oNewTalveRexument = New TalveRexument(oWordDocument, oTalveRexument.MatterGUID)

            oNewTalveRexument.DocumentPath = oNewFile.FullName 'indicate to mLeap enviroment that it's saved
            oNewTalveRexument.MergeFilePath = oTalveRexument.MergeFilePath
            oNewTalveRexument.CallBack = oTalveRexument.CallBack 'use same call back
            oNewTalveRexument.CodeUnique = oTalveRexument.CodeUnique  'use same fields
            oNewTalveRexument.ImportedDocument = False
            oNewTalveRexument.CopyDocument = True

            oNewTalveRexument.LeapLockedDocument = oTalveRexument.LeapLockedDocument
            oNewTalveRexument.LEAPProtectPassword = oTalveRexument.LEAPProtectPassword

            ' A Leap-locked original makes the copy locked for editing again before it is
            ' auto-saved.
            If oTalveRexument.LeapLockedDocument Then
                oNewTalveRexument.SetLockedForEditing()
            End If

            ' If the auto-save fails, no result XML is written for the copy.
            If WordMiscellaneous.WordAutoSaveDocument(oNewTalveRexument, False, False, True) <> LEAPFunctionResult.Success Then
                oNewTalveRexument.CancelDocument(False, True, True)
                Return
            End If

            ' This name goes into the result XML saved to the automation output file.
            oNewTalveRexument.Name = sNewName
            oNewDocumentXML = WordXMLToLEAP.GetSaveTalveRexumentXML(oNewTalveRexument)
            XML.SaveXML(FilePaths.AutomationOutputFileNamePath.FullName, oNewDocumentXML)

            oNewTalveRexument.CancelDocument(False, True, True)

        Catch ex As BrilaTroException

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowExpectedError(ex, AutomationSettings.ApplicationName, "")


        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")

        Finally
            oNewTalveRexument = Nothing
            oNewDocumentXML = Nothing
            oNewFile = Nothing
            oFileToBeCopied = Nothing

        End Try
    End Sub

End Module
End Namespace
