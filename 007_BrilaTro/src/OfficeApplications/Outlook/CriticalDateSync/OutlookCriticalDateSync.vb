' Keeps matter critical dates in step in two ways. A one-shot ten-second timer runs a full pass
' over the matters listed in the critical date sync XML. A file watcher on the matters directory
' resyncs a single matter whenever a file there is created, changed or deleted.
' EnableCriticalDateSync must run first to create both, and both paths end in SyncMatter. Each
' entry point logs errors and shows them to the user instead of letting them escape.
Imports System.IO
Imports System.Windows.Forms

Imports BrilaTro.Tools.XML
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.My

Namespace OfficeApplications.Outlook.CriticalDateSync

Module OutlookCriticalDateSync

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("OutlookCriticalDateSync")

    ''' <summary>
    ''' Created by EnableCriticalDateSync with no filter, so every file in the matters directory
    ''' raises events; its handlers run on thread-pool threads, not the UI thread.
    ''' </summary>
    Private WithEvents m_oMatterChange As System.IO.FileSystemWatcher = Nothing

    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI message loop; it fires once and is then
    ''' disposed.
    ''' </summary>
    Private WithEvents m_oSyncDelay As Timer = Nothing

    Friend Sub EnableCriticalDateSync()

        Try

            Dim oDelay As TimeSpan = New TimeSpan(0, 0, 10)

            m_oSyncDelay = New Timer
            ' Ten seconds becomes an Interval of 10000 milliseconds.
            m_oSyncDelay.Interval = CInt(oDelay.TotalMilliseconds)
            m_oSyncDelay.Enabled = True

            m_oMatterChange = New FileSystemWatcher(My.DirectoryPaths.Matters.FullName) With {.EnableRaisingEvents = True}

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Friend Function LoadSyncXML() As XElement

        Dim oSession As XElement = Nothing

        Try

            If FilePaths.CriticalDateSyncXML.Exists = False Then
                'Create a blank critical date XML file.
                Dim strCriticalDateSync As String = FilePaths.CriticalDateSyncXML.FullName
                Dim oXML As XElement = <CriticalDateSync/>
                oXML.Add("")

                Dim oCriticalDateSync As New XElement(oXML)

                ' If saving the blank file fails, Exit Try skips loading, so the function returns
                ' Nothing and SyncAll does nothing.
                Select Case XML.SaveXML(strCriticalDateSync, oCriticalDateSync)
                    Case Is <> LEAPFunctionResult.Success
                        Exit Try
                End Select
            End If

            'Now we have created a blank session file, lets write to it.
            XML.LoadXMLFile(oSession, FilePaths.CriticalDateSyncXML.FullName, True, 5, True)

        Catch exLoad As Exception
            ' Wraps any save or load failure; SyncAll catches it and reports it.
            Throw New BrilaTroException(exLoad.Message, exLoad)
        End Try

        Return oSession

    End Function

    Public Sub SyncAll()

        Dim oCriticalDateSync As XElement = Nothing

        Try

            oCriticalDateSync = LoadSyncXML()

            If IsNothing(oCriticalDateSync) Then
                Exit Sub
            End If


            ' Each child is expected to carry a RecordId attribute holding a GUID; a missing or
            ' malformed one throws in the Guid constructor and ends the whole pass at that
            ' element.
            For Each xMatter As XElement In oCriticalDateSync.Elements

                Dim guMatterGUID As Guid = New Guid(xMatter.@RecordId)

                'Check that the matter we are syncing has not been recently closed.
                If Matters.MatterInformation.MatterExists(guMatterGUID) Then
                    SyncMatter(FilePaths.MatterXML(guMatterGUID))
                End If

            Next

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Private Sub SyncMatter(oMatterXMLFile As FileInfo)

        Try

            If IsNothing(oMatterXMLFile) Then
                Exit Sub
            End If

            ' Using disposes the matter after synchronisation, even when SynchroniseCriticalDates
            ' throws.
            Using Matter As New LEAPMatter(oMatterXMLFile)
                _logger.Debug($"Syncing Critical Dates for: {Matter.FileNumber}")
                Matter.SynchroniseCriticalDates(Nothing)
            End Using

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Private Sub m_oMatterChange_Changed(sender As Object, e As FileSystemEventArgs) Handles m_oMatterChange.Created, m_oMatterChange.Deleted, m_oMatterChange.Changed

        Dim oMatterFile As FileInfo = Nothing

        Try

            oMatterFile = New FileInfo(e.FullPath)

            ' Only files whose name is a number, such as 12345.xml, are treated as matter files;
            ' names like notes.txt are ignored.
            If Not IsNumeric(Path.GetFileNameWithoutExtension(oMatterFile.FullName)) Then
                Exit Sub
            End If

            'Now synchronise the critical dates.
            SyncMatter(oMatterFile)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Private Sub m_oSyncDelay_Tick(sender As Object, e As EventArgs) Handles m_oSyncDelay.Tick

        Try

            ' Disabled first so a slow SyncAll is not re-entered by another tick; Finally then
            ' disposes the timer, so the full sync runs only once per EnableCriticalDateSync call.
            m_oSyncDelay.Enabled = False

            'We want to do a complete sync of all of the dates on each of the cases. We should do this only X times per day.
            'We can do this by checking to see if a sync has occured on a given day.
            SyncAll()

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            If Not IsNothing(m_oSyncDelay) Then
                m_oSyncDelay.Dispose()
                m_oSyncDelay = Nothing
            End If
        End Try

    End Sub

End Module

End Namespace
