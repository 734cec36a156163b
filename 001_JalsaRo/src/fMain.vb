''' <summary>
''' Displays a form the size of the configured splash image, centred on the screen's working area,
''' then, once shown, passes itself to UpdateMain and closes after the update or its error handling.
''' </summary>
Public NotInheritable Class fMain

    Private Sub fSplash_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        Refresh()
    End Sub

    Private Sub fSplash_Load(sender As Object, e As EventArgs) Handles Me.Load
        WriteDebugInfo("STARTING")

        ' set the image
        pbImage.Image = My.ApplicationSettings.mApplicationSettings.ApplicationSplashScreen

        ' set the form width & height
        Width = My.ApplicationSettings.mApplicationSettings.ApplicationSplashScreen.Width
        Height = My.ApplicationSettings.mApplicationSettings.ApplicationSplashScreen.Height

        ' Halving the spare space centres the form, e.g. a 1920-pixel working area and a 600-pixel
        ' image give Left = 660.
        Left = (My.Computer.Screen.WorkingArea.Width - Width) / 2
        Top = (My.Computer.Screen.WorkingArea.Height - Height) / 2
    End Sub

    Private Sub fMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Running this from Shown rather than Load means the splash image is already on screen
            ' while UpdateMain works.
            UpdateMain(Me)
            WriteDebugInfo(String.Format("Update in Progress: {0}", My.ApplicationSettings.mApplicationSettings.UpdateInProgress.ToString))

            If My.ApplicationSettings.mApplicationSettings.UpdateInProgress Then

            End If
        Catch ex As Exception
            ErrorHandler(ex, True)
        End Try

        Close()
    End Sub

End Class
