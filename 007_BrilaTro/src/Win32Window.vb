Imports System.Runtime.InteropServices

''' <summary>
''' An Office window (an Outlook explorer or inspector) as the owner of a dialog: Office windows
''' give their handle through IOleWindow.
''' </summary>
Public Class Win32Window
    Implements IWin32Window

    <ComImport, Guid("00000114-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IOleWindow
        Sub GetWindow(ByRef phwnd As IntPtr)
        Sub ContextSensitiveHelp(<MarshalAs(UnmanagedType.Bool)> fEnterMode As Boolean)
    End Interface

    Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle

    Public Sub New(ByVal oOfficeWindow As Object)
        Dim oOleWindow = TryCast(oOfficeWindow, IOleWindow)
        If oOleWindow IsNot Nothing Then
            oOleWindow.GetWindow(Handle)
        Else
            Handle = Process.GetCurrentProcess().MainWindowHandle
        End If
    End Sub

End Class
