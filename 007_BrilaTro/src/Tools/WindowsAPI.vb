Imports System.Runtime.InteropServices
Imports System.Text

Namespace Tools.WindowsAPI

    ''' <summary>
    ''' The window functions of Windows (user32, kernel32, shell32) that the add-ins call, and the
    ''' helpers built on them to bring a host program's window forward.
    ''' </summary>
    Public Module WindowsAPI

        Public Enum ShowWindowCommands
            Hide = 0
            Normal = 1 : SW_SHOWNORMAL = 1
            ShowMinimized = 2 : SW_SHOWMINIMIZED = 2
            Maximize = 3 : SW_SHOWMAXIMIZED = 3
            ShowNoActivate = 4
            Show = 5 : SW_SHOW = 5
            Minimize = 6 : SW_MINIMIZE = 6
            Restore = 9 : SW_RESTORE = 9
        End Enum

        Public Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean

        <DllImport("user32.dll")> Public Function GetForegroundWindow() As IntPtr
        End Function
        <DllImport("user32.dll")> Public Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
        End Function
        <DllImport("user32.dll")> Public Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As ShowWindowCommands) As Boolean
        End Function
        <DllImport("user32.dll")> Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
        End Function
        <DllImport("user32.dll")> Public Function EnumWindows(ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Integer) As Boolean
        End Function
        <DllImport("user32.dll")> Public Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
        End Function
        <DllImport("user32.dll", CharSet:=CharSet.Auto)> Public Function GetWindowTextLength(ByVal hWnd As IntPtr) As Integer
        End Function
        <DllImport("user32.dll", CharSet:=CharSet.Auto)> Public Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
        End Function
        <DllImport("user32.dll")> Public Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger
        End Function
        <DllImport("kernel32.dll", SetLastError:=True)> Public Function IsWow64Process(ByVal hProcess As IntPtr, ByRef wow64Process As Boolean) As Boolean
        End Function

        ''' <summary>Shows the main window of the process in the given state and brings it forward.</summary>
        Public Function ChangeApplicationWindow(ByVal iProcessId As Integer, ByVal eState As ShowWindowCommands) As Boolean
            Dim hWnd As IntPtr = Process.GetProcessById(iProcessId).MainWindowHandle
            If hWnd = IntPtr.Zero Then Return False
            ShowWindow(hWnd, eState)
            Return SetForegroundWindow(hWnd)
        End Function

        ''' <summary>The same for the first running process of that name ("winword" or "winword.exe").</summary>
        Public Function ChangeApplicationWindow(ByVal sProcessName As String, ByVal eState As ShowWindowCommands) As Boolean
            Dim iProcessId As Integer = Toolbox.GetProcessID(sProcessName)
            Return iProcessId <> -1 AndAlso ChangeApplicationWindow(iProcessId, eState)
        End Function

        Public Function BringWindowToFront(ByVal hWnd As IntPtr) As Boolean
            If hWnd = IntPtr.Zero Then Return False
            Return SetForegroundWindow(hWnd)
        End Function

        ''' <summary>Centres the form on the host program's main window, or on the screen without one.</summary>
        Public Sub CentreFormInHost(ByVal oForm As Form)
            Dim oHost As Process = Process.GetCurrentProcess()
            Dim oArea As Rectangle = Screen.FromControl(oForm).WorkingArea
            If oHost.MainWindowHandle <> IntPtr.Zero AndAlso oHost.MainWindowHandle <> oForm.Handle Then
                oArea = Screen.FromHandle(oHost.MainWindowHandle).WorkingArea
            End If
            oForm.StartPosition = FormStartPosition.Manual
            oForm.Location = New Point(oArea.Left + (oArea.Width - oForm.Width) \ 2, oArea.Top + (oArea.Height - oForm.Height) \ 2)
        End Sub

        Public Sub CentreFormInLEAP(ByVal oForm As Form)
            CentreFormInHost(oForm)
        End Sub

        ''' <summary>The icon Windows shows for the program file, or Nothing.</summary>
        Public Function GetFileExecutableIcon(ByVal sExePath As String) As Image
            Try
                If String.IsNullOrEmpty(sExePath) OrElse Not IO.File.Exists(sExePath) Then Return Nothing
                Return Icon.ExtractAssociatedIcon(sExePath).ToBitmap()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function GetFileExecutableIconFromResources(ByVal sExePath As String) As Image
            Return GetFileExecutableIcon(sExePath)
        End Function

        ''' <summary>The icon of a window (WM_GETICON), or Nothing where it has none.</summary>
        Public Function GetWindowIcon(ByVal hWnd As IntPtr) As Image
            Try
                Dim hIcon As IntPtr = SendMessage(hWnd, &H7F, 1, 0)
                If hIcon = IntPtr.Zero Then Return Nothing
                Return Icon.FromHandle(hIcon).ToBitmap()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Module

End Namespace
