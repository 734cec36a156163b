' Wraps a running Process with what a tree view needs to show it for closing: a display name, its
' visible titled top-level windows, and icons keyed by text. The constructor works in a fixed
' order. It stores the process, then determines its bitness, which ExePath and DisplayText depend
' on. Next it enumerates every top-level window and keeps those owned by the process. Last it
' gathers icons, which needs both ExePath and the filled Windows map. ToTreeNode then builds a
' root node with one child per window, using the same text keys as ImageList for the image keys.
Imports System.Drawing
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.Tools

Namespace Classes.General
    Public Class ProcessToClose
        Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of ProcessToClose)()
#Region "Member Variables"

        Private _Is64BitProcess As Boolean

        Private _Process As Process

        ''' <summary>
        ''' Keyed by DisplayText for the process icon and by window title for each window icon.
        ''' </summary>
        Private _ImageList As New Dictionary(Of String, Image)
        ''' <summary>
        ''' Maps window handle to window title, only for visible windows with non-empty titles owned
        ''' by Process.
        ''' </summary>
        Private _Windows As New Dictionary(Of IntPtr, String)

#End Region

#Region "Public Methods and Properties"
        ''' <summary>
        ''' When the process is not flagged as 64-bit, it uses the executable's file description.
        ''' Any exception while reading MainModule is swallowed, and the process name is returned
        ''' instead.
        ''' </summary>
        Public ReadOnly Property DisplayText() As Object
            Get
                Dim ExeName As String = Process.ProcessName
                Try
                    If Not Is64BitProcess Then
                        ExeName = Process.MainModule.FileVersionInfo.FileDescription
                    End If
                Catch
                End Try
                Return ExeName
            End Get
        End Property



        ''' <summary>
        ''' Unlike DisplayText this has no Try, so a failure reading MainModule propagates to the
        ''' caller, including the constructor through GetAssociatedImages. For 64-bit processes this
        ''' returns only the process name.
        ''' </summary>
        Public ReadOnly Property ExePath() As String
            Get
                Dim ExeName As String = Process.ProcessName
                If Not Is64BitProcess Then
                    ExeName = Process.MainModule.FileName
                End If
                Return ExeName
            End Get
        End Property


        Private Property Is64BitProcess() As Boolean
            Get
                Return _Is64BitProcess
            End Get
            Set(ByVal Value As Boolean)
                _Is64BitProcess = Value
            End Set
        End Property


        ''' <summary>
        ''' The managed Process object
        ''' </summary>
        Public Property Process() As Process
            Get
                Return _Process
            End Get
            Set(ByVal Value As Process)
                _Process = Value
            End Set
        End Property

        Public Property ImageList() As Dictionary(Of String, Image)
            Get
                Return _ImageList
            End Get
            Set(ByVal Value As Dictionary(Of String, Image))
                _ImageList = Value
            End Set
        End Property


        Public Property Windows() As Dictionary(Of IntPtr, String)
            Get
                Return _Windows
            End Get
            Set(ByVal Value As Dictionary(Of IntPtr, String))
                _Windows = Value
            End Set
        End Property

        ''' <summary>
        ''' Creates a new ProcessToClose object that contains additional information on the Process in question. 
        ''' </summary>
        ''' <param name="oProcess">The managed Process object.  This preserves us from having to build a copy 
        ''' of the System.Diagnostics.Process class in case we need to pass it around in the future.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal oProcess As Process)
            Process = oProcess
            DetermineIf64BitProcess()
            ' EnumWindows calls enumWindowsInternal once per top-level window; the 0 lParam is not
            ' used by the callback. This must run before GetAssociatedImages, which iterates
            ' Windows.
            WindowsAPI.WindowsAPI.EnumWindows(AddressOf enumWindowsInternal, 0)
            GetAssociatedImages()
        End Sub

        ''' <summary>
        ''' The flag starts False and stays False on a 32-bit OS. On a 64-bit OS, IsWow64Process
        ''' reports True for a 32-bit process, so the flag becomes Not isWow64. Any exception, such
        ''' as from reading Process.Handle, is logged and leaves the flag False, so the process is
        ''' then treated as 32-bit.
        ''' </summary>
        Private Sub DetermineIf64BitProcess()
            Dim isWow64 As Boolean = True
            Try
                Is64BitProcess = False
                '//If I am on a 32Bit OS...then control is passed back directly to caller
                If My.SystemInformation.mSystemInformation.OSArchitecture = OSArchitecture.X86 Then
                    Exit Sub
                End If
                '//ELSE: we need to detemine if this process is 64 or 32 bit
                '//Pass the current process "Handle" into the IsWow64Process() API and 
                '//determine the current processes bit attribute
                If Not WindowsAPI.WindowsAPI.IsWow64Process(Process.Handle, isWow64) Then
                    ' Turns the last Win32 error into an exception so the Catch below logs it.
                    Throw Runtime.InteropServices.Marshal.GetExceptionForHR(Runtime.InteropServices.Marshal.GetHRForLastWin32Error)
                End If
                Is64BitProcess = Not isWow64
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Always returns True, so enumeration continues past skipped windows and errors. Windows
        ''' that are hidden, have empty titles or belong to other processes are skipped. Exceptions
        ''' are logged and shown to the user for that window only.
        ''' </summary>
        Private Function enumWindowsInternal(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean
            Try

                If Not WindowsAPI.WindowsAPI.IsWindowVisible(hWnd) Then Return True

                Dim length As Integer = WindowsAPI.WindowsAPI.GetWindowTextLength(hWnd)

                If length = 0 Then Return True

                Dim WindowProcessId As UInteger

                WindowsAPI.WindowsAPI.GetWindowThreadProcessId(hWnd, WindowProcessId)

                If WindowProcessId <> Process.Id Then Return True

                ' The buffer holds length characters, and length + 1 is passed to GetWindowText to
                ' leave room for the terminating null. Despite the variable name, it receives the
                ' window title.
                Dim className As New System.Text.StringBuilder(length)
                '        hWnd,windowName     ,nMaxCount
                WindowsAPI.WindowsAPI.GetWindowText(hWnd, className, length + 1)

                Windows.Add(hWnd, className.ToString)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
            Return True
        End Function


        Private Sub GetAssociatedImages()
            ' Tries three icon sources in turn: the executable file, the main window, then the
            ' executable's resources. processImage can still be Nothing after all three, and it is
            ' stored as is.
            Dim processImage As Image = WindowsAPI.WindowsAPI.GetFileExecutableIcon(ExePath)
            If IsNothing(processImage) Then
                processImage = WindowsAPI.WindowsAPI.GetWindowIcon(Process.MainWindowHandle)
            End If
            If IsNothing(processImage) Then
                processImage = WindowsAPI.WindowsAPI.GetFileExecutableIconFromResources(ExePath)
            End If
            ImageList.Add(CStr(DisplayText), processImage)
            'Interrogate for child images of each window
            For Each keyPair As KeyValuePair(Of IntPtr, String) In Windows
                Dim img As Image = WindowsAPI.WindowsAPI.GetWindowIcon(keyPair.Key)
                If IsNothing(img) Then
                    img = processImage
                End If
                ' Windows with the same title, or a title equal to DisplayText, share the icon
                ' stored first under that key.
                If Not ImageList.ContainsKey(keyPair.Value) Then
                    ImageList.Add(keyPair.Value, img)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The root node's Tag holds the process Id as an Integer, and each child's Tag holds its
        ''' window handle as an IntPtr, so callers can tell the node kinds apart by Tag type.
        ''' </summary>
        Public Function ToTreeNode() As System.Windows.Forms.TreeNode
            Dim node As New System.Windows.Forms.TreeNode
            With node
                .Text = CStr(DisplayText)
                .ImageKey = CStr(DisplayText)
                .SelectedImageKey = .ImageKey
                .Tag = Process.Id

                For Each keyPair As KeyValuePair(Of IntPtr, String) In Windows
                    Dim childNode As New System.Windows.Forms.TreeNode
                    childNode.Text = keyPair.Value
                    childNode.ImageKey = keyPair.Value
                    childNode.SelectedImageKey = keyPair.Value
                    childNode.Tag = keyPair.Key
                    .Nodes.Add(childNode)
                    childNode = Nothing
                Next

                ' Expands the root so its window children are visible as soon as the node is
                ' shown.
                .ExpandAll()
            End With

            Return node
        End Function
#End Region
    End Class
End Namespace
