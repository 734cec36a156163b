Imports Microsoft.Win32

''' <summary>
''' Tells whether Windows shows applications dark: the user's AppsUseLightTheme setting is 0.
''' Without the setting (older Windows, or no Windows registry at all) the light theme is taken.
''' </summary>
Public Class ThemeWatcher

    Private Const PersonalizeKey As String = "Software\Microsoft\Windows\CurrentVersion\Themes\Personalize"

    Public Shared Function GetIsDarkMode() As Boolean
        Try
            Using oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(PersonalizeKey)
                Dim oValue As Object = oKey?.GetValue("AppsUseLightTheme")
                Return oValue IsNot Nothing AndAlso CInt(oValue) = 0
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
