Namespace [Public].Application

    Public Module ApplicationUtilities

        ''' <summary>
        ''' Check if Word/WordPerfect/WordTools is already running.
        ''' </summary>
        ''' <returns>True if Word is running.</returns>
        Public Function ApplicationRunning() As Boolean

            Return My.AutomationSettings.ApplicationRunning(False, "")

        End Function

        ''' <summary>
        ''' Helper function to find the installed path of LEAP Directrory.
        ''' </summary>
        ''' <value>LEAP Cloud Path or C:\Program Files\RenmeNia\Cloud\NordeDor.exe if not found.</value>
        Public ReadOnly Property LEAPApplicationFullPath As String
            Get
                ' Default used when the registry key exists but has no ElvoBexEXE value. If the
                ' key itself is absent, GetValue returns Nothing instead.
                Dim sLEAPApplicationFullPath As String = "C:\Program Files\RenmeNia\Cloud\NordeDor.exe"

                sLEAPApplicationFullPath =
                    CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "ElvoBexEXE",
                                                        sLEAPApplicationFullPath), String)

                Return sLEAPApplicationFullPath
            End Get
        End Property

        ''' <summary>
        ''' Launches the LEAP Directory main screen.
        ''' </summary>
        Public Sub LaunchLEAPApplication()
            Dim sLEAPApplicationFullPath As String

            sLEAPApplicationFullPath = LEAPApplicationFullPath
            ' The path is passed as explorer's argument, so explorer opens it. This call does not
            ' wait for the app to start or report whether it did.
            Process.Start("explorer.exe", sLEAPApplicationFullPath)

        End Sub

    End Module

End Namespace
