' Holds two maintenance routines that share one module logger and, on an unexpected error, log it
' and show it to the user instead of throwing. The first routine raises the version stored in the
' automation settings to the running application's version and saves the settings. The second
' works on the Outlook Drafts folder. It moves every item out of a "LEAP Matter Based Drafts"
' subfolder back into Drafts and then deletes the emptied subfolder; if either folder is missing,
' there is nothing to do, and it reports success.
Imports ElriZa.Services.Logging

Namespace Fixes
Module DataFix
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("DataFix")

    Public Sub SetAutomationVersionNumber()
        Try
            ' Version objects compare part by part, so an equal or newer stored version returns
            ' early and the settings file is written only when the application is newer.
            If My.AutomationSettings.Version >= My.Application.Info.Version Then
                _logger.Debug("Automation version does not need updating in AutomationSettings.xml")
                Return
            End If

            My.AutomationSettings.Version = My.Application.Info.Version
            My.AutomationSettings.Save()
            _logger.Debug($"SetAutomationVersionNumber: Saving AutomationSettings with new version number {My.Application.Info.Version}.")
        Catch oException As Exception
            _logger.Error(oException)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(oException, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Function CleanUpLEAPDraftsFolder() As LEAPFunctionResult
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim bDraftsFolderFound As Boolean = False

        Dim oLEAPDraftFolder As Object = Nothing
        Dim oFixFolder As Object = Nothing

        Try
            _logger.Debug($"Performing LEAP Draft Fix: Remove {"LEAP Matter Based Drafts"}")

            ' 16 is the olFolderDrafts constant named in the log message below; the folder objects
            ' are late-bound, so member calls are resolved at run time.
            oLEAPDraftFolder = OfficeApplications.Outlook.Outlook.OutlookApplication.Session.GetDefaultFolder(16)

            If IsNothing(oLEAPDraftFolder) Then
                _logger.Debug("LEAP Draft Fix: Could not find GetDefaultFolder(olFolderDrafts)")
                eResult = LEAPFunctionResult.Success
                Exit Try
            End If

            ' Outlook collections are 1-based. Both names are upper-cased before comparing, so the
            ' match ignores case, and the first match wins.
            For i As Integer = 1 To oLEAPDraftFolder.Folders.Count
                If oLEAPDraftFolder.Folders(i).Name.ToString().ToUpper() = "LEAP Matter Based Drafts".ToUpper Then
                    oFixFolder = oLEAPDraftFolder.Folders(i)
                    bDraftsFolderFound = True
                    Exit For
                End If
            Next

            If bDraftsFolderFound = False Then
                _logger.Debug($"LEAP Draft Fix: Could not find {"LEAP Matter Based Drafts"}")
                eResult = LEAPFunctionResult.Success
                Exit Try
            End If

            ' Each Move takes the item out of this collection and shifts the later indices down,
            ' so the loop walks backwards; walking forwards would skip every other item.
            For j As Integer = oFixFolder.Items.Count To 1 Step -1
                oFixFolder.Items(j).Move(oLEAPDraftFolder)
            Next

            ' The subfolder is deleted only when it is empty, so no item is lost with it; when
            ' items remain, the result stays Failure.
            If oFixFolder.Items.Count <> 0 Then
                _logger.Debug("LEAP Draft Fix: Could not move all items from LEAP Drafts")
                Exit Try
            End If

            oFixFolder.Delete()
            eResult = LEAPFunctionResult.Success
        Catch oException As Exception
            _logger.Error(oException)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(oException, My.AutomationSettings.ApplicationName)
        End Try
        ' This runs on every path, including early exits and caught errors, so each attempt logs
        ' its final result.
        _logger.Debug($"PerformFix_CleanUpLEAPDraftsFolder: {eResult}")
        Return eResult
    End Function

End Module
End Namespace
