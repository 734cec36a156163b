Imports Microsoft.Win32

''' <summary>
''' Tells whether Windows shows applications dark: the user's AppsUseLightTheme setting is 0.
''' Without the setting (older Windows, or no Windows registry at all) the light theme is taken.
''' </summary>
Public Class ThemeWatcher

    Private Const PersonalizeKey As String = "Software\Microsoft\Windows\CurrentVersion\Themes\Personalize"

    Private Shared _onThemeChanged As Action(Of Boolean)
    Private Shared _isDarkMode As Boolean

    ''' <summary>
    ''' Hands the current mode to onThemeChanged at once, then again each time Windows reports a
    ''' changed user preference that switches the mode.
    ''' </summary>
    Public Shared Sub Start(onThemeChanged As Action(Of Boolean))
        If _onThemeChanged Is Nothing Then AddHandler SystemEvents.UserPreferenceChanged, AddressOf OnUserPreferenceChanged
        _onThemeChanged = onThemeChanged
        _isDarkMode = GetIsDarkMode()
        onThemeChanged(_isDarkMode)
    End Sub

    Private Shared Sub OnUserPreferenceChanged(sender As Object, e As UserPreferenceChangedEventArgs)
        Dim isDarkMode As Boolean = GetIsDarkMode()
        If isDarkMode = _isDarkMode Then Return
        _isDarkMode = isDarkMode
        _onThemeChanged(isDarkMode)
    End Sub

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
