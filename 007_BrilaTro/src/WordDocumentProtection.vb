' Removes and restores protection on Word documents, which are held either by a TalveRexument
' wrapper or passed as late-bound objects. UnprotectDocument picks between the stored LEAP
' password and an external password. When the stored external password fails, it falls back to a
' modal password dialog and writes a working password back to the wrapper. ProtectDocument uses
' the LockType, ProtectionType and password left on the wrapper, so for an externally locked
' document it relies on UnprotectDocument having run first. A wrong password is only logged at
' debug level, while other errors are logged and shown through ShowUnexpectedError.
Imports Aspose.Words
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils.ErrorHandlerUtils
Imports BrilaTro.OfficeApplications.Word

Public Module WordDocumentProtection
    Private Const wordNoProtection As String = "-1"
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordDocumentProtection")


    Public Function UnprotectDocument(talveRex As TalveRexument) As LEAPFunctionResult

        ' Starts as Failure so that every path that does not reach an explicit Success, including
        ' Exit Try and any caught exception, returns Failure.
        Dim functionReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' A missing wrapper or document, or a ProtectionType whose string form equals
            ' wordNoProtection, counts as already unprotected and succeeds without touching the
            ' document.
            If IsNothing(talveRex) OrElse IsNothing(talveRex.WordDocument) OrElse talveRex.WordDocument.ProtectionType.ToString() = wordNoProtection Then

                functionReturn = LEAPFunctionResult.Success

            Else
                ' A document is treated as LEAP-locked when its flag is set or when its LockType
                ' is anything other than Unlocked or LockedExternally.
                If talveRex.LeapLockedDocument OrElse (talveRex.LockType <> WordLockTypes.Unlocked AndAlso talveRex.LockType <> WordLockTypes.LockedExternally) Then
                    UnprotectWithLeapLock(talveRex) 'document is leap locked
                    functionReturn = LEAPFunctionResult.Success
                Else 'document is lock external
                    ' Records the external lock and the current protection type before
                    ' unprotecting, so that ProtectDocument can later reapply the same type with
                    ' ExternalProtectPassword.
                    talveRex.LockType = WordLockTypes.LockedExternally
                    talveRex.ProtectionType = talveRex.WordDocument.ProtectionType

                    'try revious password
                    Dim ret = UnprotectWithPassword(talveRex, talveRex.ExternalProtectPassword)

                    'ask user from password
                    If ret <> LEAPFunctionResult.Success Then
                        ' A cancelled dialog returns an empty string, which is then tried as the
                        ' password.
                        Dim enteredPassword As String = AskUserForPassword()

                        ret = UnprotectWithPassword(talveRex, enteredPassword)
                        If ret = LEAPFunctionResult.Success Then
                            talveRex.ExternalProtectPassword = enteredPassword
                        Else
                            ' Leaves functionReturn at Failure and skips the Success assignment
                            ' below.
                            Exit Try
                        End If
                    End If
                    functionReturn = LEAPFunctionResult.Success


                End If


            End If
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try


        Return functionReturn

    End Function

    ''' <summary>
    ''' Any exception from Unprotect propagates to UnprotectDocument's handler, which turns it into
    ''' Failure.
    ''' </summary>
    Private Sub UnprotectWithLeapLock(talveRex As TalveRexument)
        'if protected, unprotect with leap password
        talveRex.WordDocument.Unprotect(talveRex.LEAPProtectPassword)

    End Sub
    ''' <summary>
    ''' On success it records the password and LockedExternally on the wrapper; on a wrong password
    ''' it returns Failure quietly so the caller can prompt and retry.
    ''' </summary>
    Private Function UnprotectWithPassword(talveRex As TalveRexument, password As String) As LEAPFunctionResult
        Dim functionReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try

            'store recent protection type
            Dim recentProtectionType As wdProtectionType = talveRex.WordDocument.ProtectionType
            talveRex.WordDocument.Unprotect(password)
            talveRex.LockType = WordLockTypes.LockedExternally
            talveRex.ExternalProtectPassword = password

            If Not IsNothing(recentProtectionType) Then
                talveRex.ProtectionType = recentProtectionType
            End If

            functionReturn = LEAPFunctionResult.Success

        Catch ex As Exception
            ' A wrong password is recognised only by the exception message, compared after
            ' lowercasing, and gets a debug log with no dialog.
            If ex.Message.ToLower() = "the password is incorrect." Then
                _logger.Debug(ex)
            Else
                _logger.Error(ex)
                ShowUnexpectedError(ex)
            End If
        End Try

        Return functionReturn

    End Function

    ''' <summary>
    ''' Same flow as UnprotectDocument for a late-bound document: it tries an empty password first,
    ''' then whatever the user enters, and the password is not kept anywhere.
    ''' </summary>
    Public Function UnprotectWordDocument(doc As Object) As LEAPFunctionResult
        Dim functionReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If IsNothing(doc) OrElse doc.ProtectionType.ToString() = wordNoProtection Then

                functionReturn = LEAPFunctionResult.Success

            Else
                Dim ret = UnprotectWordDocumentWithPassword(doc, "")
                If ret <> LEAPFunctionResult.Success Then
                    'сanceled by the user or failed set the user password
                    Dim enteredPassword As String = AskUserForPassword()

                    ret = UnprotectWordDocumentWithPassword(doc, enteredPassword)
                    If ret <> LEAPFunctionResult.Success Then
                        Exit Try
                    End If
                End If
                functionReturn = LEAPFunctionResult.Success


            End If
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try


        Return functionReturn

    End Function

    ''' <summary>
    ''' Password defaults to an empty string. As in UnprotectWithPassword, a wrong password is
    ''' logged at debug level and returns Failure.
    ''' </summary>
    Public Function UnprotectWordDocumentWithPassword(doc As Object, Optional password As String = "") As LEAPFunctionResult
        Dim functionReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            If IsNothing(doc) OrElse doc.ProtectionType.ToString() = wordNoProtection Then

                functionReturn = LEAPFunctionResult.Success

            Else

                doc.Unprotect(password)
                functionReturn = LEAPFunctionResult.Success


            End If
        Catch ex As Exception
            If ex.Message.ToLower() = "the password is incorrect." Then
                _logger.Debug(ex)
            Else
                _logger.Error(ex)
                ShowUnexpectedError(ex)
            End If
        End Try


        Return functionReturn

    End Function

    Public Function AskUserForPassword() As String
        'ask user from password
        Dim frm = New fLockPassword
        Dim returnPassword = String.Empty
        ' Wraps the process main window handle in a NativeWindow so the dialog is shown modally as
        ' its child.
        Dim nw = New NativeWindow
        nw.AssignHandle(Diagnostics.Process.GetCurrentProcess.MainWindowHandle)
        Dim d = frm.ShowDialog(nw)
        ' Any result other than OK, such as Cancel, yields String.Empty.
        If d = DialogResult.OK Then
            returnPassword = frm.Password
        End If
        frm.Dispose()
        ' The handle is released so the NativeWindow does not stay attached to the main window
        ' after the dialog closes.
        nw.ReleaseHandle()
        Return returnPassword
    End Function

    Public Sub AskPasswordIfDocumentEncrypted(oTalveRex As TalveRexument)
        ' Uses Aspose FileFormatUtil to inspect the file on disk before opening it; the user is
        ' prompted only when the file is encrypted, and a cancel stores an empty string.
        If FileFormatUtil.DetectFileFormat(oTalveRex.DocumentPath).IsEncrypted Then
            oTalveRex.OpenDocumentPassword = AskUserForPassword()
        End If
    End Sub


    Public Sub ProtectDocument(talveRex As TalveRexument)

        Try
            ' Protection is applied only when the document exists and currently matches
            ' wordNoProtection, so an already protected document is left alone.
            If IsNothing(talveRex) OrElse IsNothing(talveRex.WordDocument) OrElse talveRex.WordDocument.ProtectionType.ToString() <> wordNoProtection Then
                Exit Try
            End If

            ' Unlocked documents stay unprotected; LockedExternally uses the external password,
            ' and every other lock type uses the LEAP password.
            If talveRex.LockType <> WordLockTypes.Unlocked Then
                If talveRex.LockType = WordLockTypes.LockedExternally Then
                    ProtectWithExternalPassword(talveRex)
                Else
                    ProtectWithLeapLock(talveRex)
                End If
            End If


        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    Private Sub ProtectWithLeapLock(talveRex As TalveRexument)

        Try

            ' For the DeletedDocument lock type on a merged document, field-code view is turned
            ' off when MainDocumentType is 0.
            If talveRex.LockType = WordLockTypes.DeletedDocument AndAlso
               Not talveRex.DocumentNotMerged Then

                If talveRex.WordDocument.MailMerge.MainDocumentType = 0 Then _
                        talveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = False
            End If

            ' For form-field protection, each section is marked ProtectedForForms before Protect
            ' is called.
            If talveRex.ProtectionType = wdProtectionType.wdAllowOnlyFormFields Then
                For Each shape In talveRex.WordDocument.Sections
                    shape.ProtectedForForms = True
                Next
            End If

            ' NoReset:=True keeps the current form field values instead of resetting them when
            ' protection is applied.
            talveRex.WordDocument.Protect(talveRex.ProtectionType,
                                         NoReset:=True,
                                         Password:=talveRex.LEAPProtectPassword)

        Catch ex As Exception
            ' Errors here are only logged, with no dialog to the user, unlike
            ' ProtectWithExternalPassword.
            _logger.Error(ex)
        End Try

    End Sub

    Private Sub ProtectWithExternalPassword(talveRex As TalveRexument)
        Try

            talveRex.WordDocument.Protect(talveRex.ProtectionType,
                                        NoReset:=True,
                                        Password:=talveRex.ExternalProtectPassword)

        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

        End Try

    End Sub

End Module
