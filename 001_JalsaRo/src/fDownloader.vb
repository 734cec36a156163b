Imports System
Imports System.IO
Imports System.Net
Public Class fDownloader

    Private Delegate Sub ChangeTextsSafe(ByVal lLength As Long, ByVal lDownloaded As Long, ByVal dPercent As Integer)
    Private Delegate Sub DownloadCompleteSafe(ByVal bCancel As Boolean)

    Private WithEvents m_oFSW As FileSystemWatcher = Nothing
    Public Property Cancelled As Boolean = False
    Public Property FileToDownload As Uri = Nothing
    Public Property SaveFile As FileInfo = Nothing
    Public Property SomeoneElseDownloadedTheFile As Boolean = False

    Private Sub fDownloader_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try


            pbProgress.Value = 0
            lblStatus.Text = ""

            pbImage.Image = My.ApplicationSettings.mApplicationSettings.ApplicationSplashScreen
            Icon = My.ApplicationSettings.mApplicationSettings.ProductIcon

            Text = "Downloading " + My.ApplicationSettings.mApplicationSettings.ApplicationName

            Width = My.ApplicationSettings.mApplicationSettings.ApplicationSplashScreen.Width + 24
            Height = My.ApplicationSettings.mApplicationSettings.ApplicationSplashScreen.Height + 120

            Left = (My.Computer.Screen.WorkingArea.Width - Width) / 2
            Top = (My.Computer.Screen.WorkingArea.Height - Height) / 2

            If Not String.IsNullOrEmpty(My.ApplicationSettings.mApplicationSettings.CommunityLink_Display) Then

                lblCommunityLink.Visible = True
                lblCommunityLink.Text = My.ApplicationSettings.mApplicationSettings.CommunityLink_Display
                lblCommunityLink.Parent = pbImage
                lblCommunityLink.Top = 192
                lblCommunityLink.Left = (My.ApplicationSettings.mApplicationSettings.ApplicationSplashScreen.Width - lblCommunityLink.Width) / 2


                If My.ApplicationSettings.mApplicationSettings.ApplicationName.Equals("LEAP Conveyancer") Then
                    lblCommunityLink.ForeColor = System.Drawing.Color.FromArgb(26, 75, 148)
                    pbProgress.ForeColor = System.Drawing.Color.FromArgb(26, 75, 148)
                ElseIf My.ApplicationSettings.mApplicationSettings.ApplicationName.Equals("Valdalor") Then
                    lblCommunityLink.ForeColor = System.Drawing.Color.FromArgb(88, 168, 220)
                    pbProgress.ForeColor = System.Drawing.Color.FromArgb(26, 75, 148)
                ElseIf My.ApplicationSettings.mApplicationSettings.ApplicationName.Equals("LEAP") Then
                    pbProgress.ForeColor = System.Drawing.Color.FromArgb(26, 75, 148)
                    lblCommunityLink.ForeColor = System.Drawing.Color.FromArgb(246, 145, 57)
                End If

            End If

            Refresh()
        Catch ex As Exception
            ErrorHandler(ex, True)
        End Try
    End Sub

    Private Sub fDownloader_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        If IsNothing(FileToDownload) Then
            Throw New ApplicationException("The file to download is unknown")
        End If

        If IsNothing(SaveFile) Then
            Throw New ApplicationException("The location to save the file is unknown")
        End If

        m_oFSW = New FileSystemWatcher(My.FilePaths.mFilePaths.UpdateInstallationPackageLocal.Directory.FullName, My.FilePaths.mFilePaths.UpdateInstallationPackageLocal.Name)
        m_oFSW.EnableRaisingEvents = True

        oWorker.RunWorkerAsync(FileToDownload.AbsoluteUri)

    End Sub
    '~fDownloader_Shown


    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Close()
    End Sub

    Private Sub fDownloader_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If m_oFSW IsNot Nothing Then
            m_oFSW.EnableRaisingEvents = False
            m_oFSW.Dispose()
        End If
    End Sub

    Private Sub DownloadComplete(ByVal bCancel As Boolean)
        lblStatus.Text = IIf(bCancel, "Cancelled", "Complete")
        pbProgress.Value = 0

        Refresh()

        Cancelled = bCancel
        Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        oWorker.CancelAsync()

    End Sub

    Private Sub ChangeTexts(ByVal lLength As Long, ByVal lDownloaded As Long, ByVal dPercent As Integer)

        lblStatus.Text = String.Format("Downloading {0} of {1} ({2})", TranslateSizeBytes(lDownloaded), TranslateSizeBytes(lLength), dPercent.ToString & "%")
        pbProgress.Value = dPercent

    End Sub

    Private Sub oWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles oWorker.DoWork

        ' bytes already downloaded
        Dim lBytesDownloaded As Long = 0

        ' setup the Delegates for updating the GUI asap.
        Dim cts As ChangeTextsSafe = AddressOf ChangeTexts
        Dim dcs As DownloadCompleteSafe = AddressOf DownloadComplete

        ' file size in bytes
        Dim lBytesTotal As Long = 0

        Dim oResponse As HttpWebResponse
        Try

            Dim oRequest As HttpWebRequest = WebRequest.Create(e.Argument)

            'default to the system proxy.
            oRequest.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials

            'sends the request to the server and receives a response back

            'find out the length of the file we are downloading. to use in our progress report
            'And get a handle on the Stream for reading in the file we are downloading
            oResponse = oRequest.GetResponse

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical + vbSystemModal, My.Application.Info.Title)
            Dim safe As DownloadCompleteSafe = AddressOf DownloadComplete
            Invoke(safe, True)

            Exit Sub
        End Try
        ' file size in bytes
        lBytesTotal = oResponse.ContentLength
        Invoke(cts, lBytesTotal, 0, 0)

        Try
        Using writeStream As FileStream = New FileStream(SaveFile.FullName, FileMode.Create)

            ' calculate speed
            Dim stWatch As Stopwatch = New Stopwatch
            ' calculate time left 
            Dim timeLeftStopwatch As Stopwatch = New Stopwatch
            Dim count As Integer = 0

            Do
                If oWorker.CancellationPending Then
                    Exit Do
                End If

                stWatch.Start()

                'We will read the stream in as chunks instead of one at a time as the download process was too slow.
                Dim bytes(4095) As Byte

                'Read an read a buffer worth of the resource.
                Dim read = oResponse.GetResponseStream.Read(bytes, 0, 4096)

                'Increment the # of bytes downloaded
                lBytesDownloaded = lBytesDownloaded + read

                Try
                    Invoke(cts, lBytesTotal, lBytesDownloaded, CInt(lBytesDownloaded * 100 / lBytesTotal))
                Catch ex As Exception
                    Dim Caught As Exception = ex

                End Try

                'Are we done?
                If read = 0 Then
                    'We have finished, so get out of this jelly fish!
                    Exit Do
                End If

                'If this is a binary file like an mp3, a stream writer will corupt the file.  Avoid it.
                writeStream.Write(bytes, 0, read)

                stWatch.Stop()
                count += 1
                stWatch.Stop()
                If timeLeftStopwatch.ElapsedMilliseconds >= 500 Then
                    count = 0
                    timeLeftStopwatch.Reset()
                End If
                timeLeftStopwatch.Start()
            Loop

            oResponse.GetResponseStream.Close()
            writeStream.Close()
        End Using
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical + vbSystemModal, My.Application.Info.Title)
            Invoke(dcs, True)
            Exit Sub
        Finally
            oResponse.Close()
        End Try

        If oWorker.CancellationPending And Not SomeoneElseDownloadedTheFile Then

            ' this means that the user clicked cancel
            WriteDebugInfo("The user cancelled the download")

            'we need to delete the file that we started to download
            DeleteFile(SaveFile, False)

            Invoke(dcs, True)
        Else
            Invoke(dcs, False)
        End If

    End Sub
    '~oWorker_DoWork

    Private Sub m_oFSW_Changed(sender As Object, e As FileSystemEventArgs) Handles m_oFSW.Changed, m_oFSW.Created, m_oFSW.Renamed
        Try

            If Not My.FilePaths.mFilePaths.UpdateInstallationPackageLocal.Exists Then Exit Sub

            'check to make sure that we are able to exclusive lock the file, as we are still saving in to.
            Using FS As New IO.FileStream(My.FilePaths.mFilePaths.UpdateInstallationPackageLocal.FullName, IO.FileMode.Open, IO.FileAccess.ReadWrite)
                Dim bLock As Boolean = False
                Try
                    FS.Lock(0, FS.Length)
                    bLock = True
                    FS.Unlock(0, FS.Length)
                Catch ex As Exception
                    WriteDebugInfo(ex.Message)
                End Try
                If Not bLock Then
                    WriteDebugInfo("We are unable to lock the file, lets keep downloading")
                    Exit Sub
                End If
            End Using

            If ReturnFileVersion(My.FilePaths.mFilePaths.UpdateInstallationPackageLocal) <> My.ApplicationSettings.mApplicationSettings.UpdateVersion Then
                WriteDebugInfo("The update installation package exists in the local directory, but it is not the same version as we are downloading. ")
                WriteDebugInfo("We are going to keep downloading the file and then copy it to the directory")

                'we need to delete the file that we started to download
                DeleteFile(My.FilePaths.mFilePaths.UpdateInstallationPackageLocal, False)

                Exit Sub
            End If

            ' otherwise we will get here

            SomeoneElseDownloadedTheFile = True

            ' tell the worker to cancel
            oWorker.CancelAsync()

        Catch ex As Exception
            WriteDebugInfo(ex.ToString)
        End Try
    End Sub

    Private Sub pbImage_Click(sender As Object, e As EventArgs) Handles pbImage.Click, lblCommunityLink.Click
        Try
            System.Diagnostics.Process.Start(My.ApplicationSettings.mApplicationSettings.CommunityLink_Display)
        Catch ex As Exception

        End Try

    End Sub

End Class
