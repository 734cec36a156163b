''' <summary>
''' The update run that the splash screen starts once it shows
''' </summary>
Friend Module mUpdate

    ''' <summary>
    ''' Downloads the update installer and the MSI of its build, then starts the installer
    ''' </summary>
    ''' <param name="oForm">The splash screen: hidden once the download window takes over</param>
    ''' <remarks>The 2nd and 3rd arguments are the build number (the installer's file version) and the installer's size in bytes (0: not checked)</remarks>
    Friend Sub UpdateMain(oForm As System.Windows.Forms.Form)

        My.ApplicationSettings.mApplicationSettings.UpdateVersion = New Version(My.Application.CommandLineArgs(1))
        My.ApplicationSettings.mApplicationSettings.MSIFileSize = CLng(My.Application.CommandLineArgs(2))

        WriteDebugInfo(String.Format("UpdateMain: {0} v{1} ({2} bytes)",
                                     My.ApplicationSettings.mApplicationSettings.UpdateInstallerFilename,
                                     My.ApplicationSettings.mApplicationSettings.UpdateVersion,
                                     My.ApplicationSettings.mApplicationSettings.MSIFileSize))

        oForm.Hide()

        If DownloadInstallationPackage() <> FunctionResult.Success Then Exit Sub

        If DownloadMSIInstallationPackage() <> FunctionResult.Success Then Exit Sub

        My.ApplicationSettings.mApplicationSettings.ApplicationProcess = Process.Start(My.FilePaths.mFilePaths.UpdateInstallationPackageLocal.FullName)
        My.ApplicationSettings.mApplicationSettings.UpdateInProgress = True

    End Sub

End Module
