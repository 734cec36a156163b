' Deletes queued directories and then queued files on a BackgroundWorker thread, retrying each one
' with one-second pauses so that items held open for a short time can still be removed. Callers
' queue paths with AddFile and AddDirectory, may withdraw files with PleaseDontDeleteThisFile, and
' then call Start once. The lists must not change after that, because the worker reads them.
' Failures are logged and never returned to the caller, and the instance disposes itself when the
' worker completes.
Imports System.ComponentModel
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Public Class Deletetor
    Implements IDisposable

    ''' <summary>
    ''' Runs DoWork off the calling thread, and RunWorkerAsync throws if Start is called while the
    ''' worker is still busy.
    ''' </summary>
    Private WithEvents m_oBW As New BackgroundWorker
    Private m_bDisposedValue As Boolean = False
    Private m_oFilesToDelete As New List(Of String)
    Private m_oDirectoryToDelete As New List(Of String)
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("Deletetor")


    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.m_bDisposedValue Then

        End If
        Me.m_bDisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Null or empty entries are kept here and skipped at deletion time. Duplicates are kept too,
    ''' and the second copy finds the directory already gone.
    ''' </summary>
    Public Sub AddDirectory(sDirectoryToDelete As String)
        m_oDirectoryToDelete.Add(sDirectoryToDelete)
    End Sub

    Public Sub AddFile(sFileToDelete As String)

        If Not String.IsNullOrEmpty(sFileToDelete) Then
            _logger.Debug($"Marking file for Deletion: {sFileToDelete}")

            m_oFilesToDelete.Add(sFileToDelete)
        End If
    End Sub

    Public Sub Start()
        m_oBW.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Directories go before files, so a queued file inside a queued directory is usually removed
    ''' with that directory and then skipped as no longer existing.
    ''' </summary>
    Private Sub m_oBW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_oBW.DoWork

        DeleteDirectories()
        DeleteFiles()
    End Sub

    Private Sub m_oBW_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_oBW.RunWorkerCompleted
        Dispose()
    End Sub

    Private Sub DeleteDirectories()
        Try
            For Each sDirectory In m_oDirectoryToDelete
                If Not String.IsNullOrEmpty(sDirectory) Then

                    ' Counts attempts, so a directory that keeps failing gets five tries with four
                    ' one-second waits and is then left in place.
                    Dim iTimeOut As Integer = 0
                    Dim oDirectoryInfo As New IO.DirectoryInfo(sDirectory)
                    Do While oDirectoryInfo.Exists
                        iTimeOut += 1
                        Try
                            oDirectoryInfo.Delete(True)
                            Exit Do

                        Catch ex As Exception
                            _logger.Error(ex)
                        End Try

                        If iTimeOut >= 5 Then
                            Exit Do
                        End If

                        Threading.Thread.Sleep(1000)
                        ' Refresh reloads the cached Exists state, so the loop also ends if
                        ' something else removed the directory during the wait.
                        oDirectoryInfo.Refresh()
                    Loop

                End If
            Next
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    Private Sub DeleteFiles()

        Try
            For Each sFileToDelete In m_oFilesToDelete

                If Not String.IsNullOrEmpty(sFileToDelete) Then
                    If IO.File.Exists(sFileToDelete) Then
                        Dim oFileInfo As New IO.FileInfo(sFileToDelete)

                        ' Allows up to five attempts, and unlike the directory loop, it also waits
                        ' after the fifth failed attempt.
                        For iLoop = 1 To 5
                            Try
                                oFileInfo.Delete()
                            Catch ex As Exception
                                _logger.Error(ex)
                            End Try

                            If Not oFileInfo.Exists Then
                                Exit For
                            End If

                            Threading.Thread.Sleep(1000)
                        Next
                    End If
                End If



            Next
        Catch ex As Exception
            _logger.AddErrorNumber(Err.Number).Error(ex, Err.Description)
        End Try
    End Sub

    Public Sub PleaseDontDeleteThisFile(sFileNamePath As String)
        Try
            If IsNothing(m_oFilesToDelete) Then
                Return
            End If
            ' Walks backwards so RemoveAt does not shift entries not yet visited, and removes
            ' every case-insensitive match, including duplicates.
            For iFile = m_oFilesToDelete.Count - 1 To 0 Step -1
                If String.Compare(m_oFilesToDelete(iFile), sFileNamePath, True) = 0 Then
                    _logger.Debug("Removed file from Delete queue: " & m_oFilesToDelete(iFile))
                    m_oFilesToDelete.RemoveAt(iFile)
                End If
            Next

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

End Class
