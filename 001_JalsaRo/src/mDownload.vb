''' <summary>
''' Downloads the correct Installation Package
''' </summary>
''' <remarks></remarks>
Friend Module mDownload

    Friend Function DownloadInstallationPackage() As FunctionResult

        'Set the Temp path for the package
        Dim oPackageSave As New System.IO.FileInfo(System.IO.Path.GetTempFileName())
        Dim oResult As FunctionResult = FunctionResult.Failure

        Try

            Using frmDownload As fDownloader = New fDownloader

                frmDownload.FileToDownload = My.FilePaths.mFilePaths.UpdateInstallationPackageWeb
                frmDownload.SaveFile = oPackageSave

                'Allow the user to click on the 'minimize' button
                frmDownload.MinimizeBox = True

                frmDownload.ShowDialog()

                If frmDownload.Cancelled Then : Exit Try : End If

                'If we did not download the file, then someone else must have downloaded it
                'and they will handle the check of the package size.
                If Not frmDownload.SomeoneElseDownloadedTheFile Then

                    Call DeleteFile(My.FilePaths.mFilePaths.UpdateInstallationPackageLocal,
                                    True)

                    Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(oPackageSave.FullName,
                                                                     My.FilePaths.mFilePaths.UpdateInstallationPackageLocal.FullName,
                                                                     Microsoft.VisualBasic.FileIO.UIOption.AllDialogs,
                                                                     Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException)

                End If

            End Using

            'Check the package size
            If mCommon.CheckPackageSize(My.FilePaths.mFilePaths.UpdateInstallationPackageLocal) <> FunctionResult.Success Then : Exit Try : End If

            oResult = FunctionResult.Success

        Catch ex As Exception

            Call ErrorHandler(ex)

        Finally

            'Remove the temporary file if it was not moved into place
            Try
                If System.IO.File.Exists(oPackageSave.FullName) Then System.IO.File.Delete(oPackageSave.FullName)
            Catch
            End Try

        End Try

        WriteDebugInfo(String.Format("DownloadInstallationPackage: {0}",
                                     oResult.ToString()))

        Return oResult

    End Function

    ''' <summary>
    ''' Downloads the File to the specified location
    ''' </summary>
    ''' <returns>FunctionResult.Success if downloaded successfully. Failure otherwise.</returns>
    ''' <remarks>
    ''' This Function will check to see if the file already exists.
    '''  If it does we just exit.
    '''  Otherwise, we download the latest version of the MSI that contains the relevant build number.
    ''' </remarks>
    Friend Function DownloadMSIInstallationPackage() As FunctionResult

        Dim oResult As FunctionResult = FunctionResult.Failure

        Try
            Dim BuildNumber As String = My.ApplicationSettings.mApplicationSettings.UpdateVersion.ToString
            Dim sFileName As String = $"{My.Settings.UpdateBuildsURL}{BuildNumber}/desktopx64.msi"
            Dim sDestination As String = $"{Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)}/{"RenmeNia Installations"}/{BuildNumber}/NordeDorX64.msi"

            'Check to see if the location already has a file
            If Not System.IO.File.Exists(sDestination) Then
                'Download the file
                'Ensure the directory exists before downloading the file
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sDestination))
                Dim oDestination As New System.IO.FileInfo(sDestination)
                'Show Download manager. The download is actually done in the fDownloader class that is created after this
                'is executed.
                Using frmDownload As fDownloader = New fDownloader
                    frmDownload.FileToDownload = New System.Uri(sFileName)
                    frmDownload.SaveFile = oDestination
                    'Allow the user to click on the 'minimize' button
                    frmDownload.MinimizeBox = True
                    frmDownload.ShowDialog()
                    If frmDownload.Cancelled Then : Exit Try : End If

                End Using

            End If

            oResult = FunctionResult.Success

        Catch ex As Exception
            ErrorHandler(ex)
        End Try

        WriteDebugInfo($"DownloadMSIInstallationPackage: {oResult.ToString()}")

        Return oResult

    End Function

End Module
