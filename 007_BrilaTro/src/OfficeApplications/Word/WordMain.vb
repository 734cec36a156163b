#Region "Option Statements"

Option Explicit On

#End Region

#Region "Imports Statements"

Imports ElriZa.Core
Imports BrilaTro.OfficeApplications

#End Region

Namespace OfficeApplications.Word

Friend Module WordMain

#Region "Fields"

    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("WordMain")

#End Region

#Region "AutoExecRoutine"

    Public Sub AutoExecRoutine()
        Try

            ' Runs once per session. The flag is set only at the end, so if any step throws, the
            ' next call retries the whole routine.
            If Word.AutoExecHasFired Then Exit Sub

            Word.AutomatedCloseInProgress = False
            My.WordSettings.LockEmbeddedFields = False
            Word.RefreshFields = False

            'Must force this "UpdateFieldsAtPrint" and do it in AutoExec
            'Because when the user prints the pages for the first time, Word throws that annoying
            'Do you want to update fields before printing message...Setting this to true, disables it
            My.WordSettings.UpdateFieldsAtPrint = True

            If IsNothing(Word.WordApplication) Then
                Throw New BrilaTroException("Word.Application Is Nothing")
            End If

            ' 0 turns off Word alerts for the session.
            Word.WordApplication.DisplayAlerts = wdAlertsNone

            For Each Template As Object In Word.WordApplication.Templates
                ' Marked saved so Word does not ask to save the templates on close.
                Template.Saved = True
            Next

            ' ****************************** 
            ' Unload the Addins listed
            ' This is dynamic, so that if new add-ins are misbehaving, 
            ' we can just add them here without explicitly redefining their "LEAP03AUTOMATION..." VBA names (or not)
            ' Previously, we disabled a set of known misbehaving add-ins, and this was hard-coded as 
            ' "TakeControlOfWord_B10_S01" constants.  To disable additional add-ins, we now use the entire 
            ' list of add-ins, and selectively disable the misbehaving add-ins if necessary
            ' *******************************
            UnloadConflictingAddins()

            ' ****************************
            ' Set the AutoExecHasFired flag
            ' ****************************
            Word.AutoExecHasFired = True

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

#End Region

#Region "Unloading Conflicting Addins"

    '==========================================================================
    ' Unload any loaded Add - ins that have been identified as being
    ' problematic within the LEAP environment
    Private Sub UnloadConflictingAddins()

        Try
            'Unload ALL Add-ins (Including Read-Only Add-Ins)
            For Each oAddin In Word.WordApplication.Addins
                ' Only add-ins whose name starts with LEAP03AUTOMATION, in any case, are
                ' uninstalled. All others are left as they are.
                UnloadWordAddin(oAddin)
            Next

            'Now Unload any "COMAddins"
            For Each oCOMAddin In Word.WordApplication.COMAddIns
                UnloadWordCOMAddin(oCOMAddin)
            Next

        Catch ex As Exception
            ' The wrapped error reaches AutoExecRoutine's handler, so AutoExecHasFired stays
            ' False.
            Throw New BrilaTroException(ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Disabling Addins"

    Private Sub UnloadWordAddin(ByRef oAddin As Object)

        Try

            'Make sure we have a valid Addin
            If IsNothing(oAddin) Then Exit Sub

            'Unload the Addin if it begins with "LEAP03AUTOMATION"
            If UCase(oAddin.Name).ToString.StartsWith("LEAP03AUTOMATION") Then
                oAddin.Installed = False
                _logger.Debug($"Unloaded Addin: {oAddin.Name}")

            End If

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

    End Sub

    '==========================================================================

    Private Sub UnloadWordCOMAddin(ByRef oComAddin As Object)

        Dim sDescription As String = String.Empty
        Dim sMessage As String = ""

        Try

            'Make sure we have a valid Add-In
            If IsNothing(oComAddin) Then Exit Sub

            'Skip Add-Ins that are not connected
            If oComAddin.Connect = False Then
                ' Disconnected add-ins are skipped so the user is never prompted about them.
                Exit Sub
            End If

            'Get the Add-In Description
            sDescription = UCase(oComAddin.Description)

            If IsAddinOnBlackList(sDescription) Then
                ' Any answer other than Yes, including closing the box, leaves the add-in
                ' connected.
                If MsgBox(String.Format(My.Resources.Resources.MessageWordDisableCOMAddin, oComAddin.Description, Tools.Toolbox.ReturnEnumDescription(My.AutomationSettings.HostApplication.OfficeVersion)), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, My.AutomationSettings.ApplicationName) <> MsgBoxResult.Yes Then
                    sMessage = $"User does not want to disable '{sDescription}'"
                    _logger.Warning(sMessage)
                    Exit Sub
                End If

                'Disconnect the Add-In
                oComAddin.Connect = False

                sMessage = $"Unloaded COM Addin: {oComAddin.ProgId} ({oComAddin.Description})"
                _logger.Debug(sMessage)
            End If

        Catch ex As Exception
            ' A failure on one COM add-in is logged and swallowed so the remaining COM add-ins are
            ' still checked. UnloadWordAddin throws instead, which stops the loop and the rest of
            ' AutoExec.
            _logger.Error(ex, Nothing)
            Exit Sub
        End Try

    End Sub

#End Region

#Region "Utility Functions"

    Private Function IsAddinOnBlackList(sAddinDesc As String) As Boolean

        ' Starts True. A match leaves through Exit Try, which skips the reset below, so True is
        ' returned only for a listed description.
        Dim bOnBlackList As Boolean = True

        Try

            'Add to this list any addin descriptions that are known to conflict
            'with the LEAP application
            If sAddinDesc.Contains(UCase("Bluetooth")) Then Exit Try
            If sAddinDesc.Contains(UCase("AcerCloud")) Then Exit Try

            bOnBlackList = False

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        'Return the result
        Return bOnBlackList

    End Function

#End Region

End Module

End Namespace
