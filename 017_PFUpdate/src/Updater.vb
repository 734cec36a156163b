Imports System.Runtime.InteropServices

''' <summary>
''' Exposes two COM-callable functions that return False on failure: GetUpdate downloads a file to a
''' local path unless Filler processes appear to be running, and NavigateToURL opens an absolute
''' http or https address through the shell.
''' </summary>
<ComClass(), ComVisible(True)> _
Public Class Updater

    <DispId(1)> _
    <ComVisible(True)> _
    Public Function GetUpdate(ByVal sUpdateURL As String, ByVal sLocation As String, ByVal sLocalPath As String) As Boolean
        On Error GoTo end1
        ' must make sure no instances of Filler are running anywhere else
        If IsFillerProcessRunningElsewhere() Then
            Return False
        End If

        ' Overwrite is True, so any existing file is replaced; a timeout or download error jumps
        ' to end1.
        My.Computer.Network.DownloadFile(sUpdateURL & sLocation, sLocalPath, "", "", False, 100000, True)
        ' An empty file also returns False.
        If FileLen(sLocalPath) > 0 Then
            Return True
        End If
end1:
        Return False
    End Function

    <DispId(2)> _
    <ComVisible(True)> _
    Public Function NavigateToURL(ByVal sURL As String) As Boolean
        Dim startInfo As ProcessStartInfo
        Dim oTarget As Uri = Nothing
        On Error GoTo end1
        ' Relative or malformed strings and schemes such as file or mailto are rejected before
        ' anything is launched.
        If Not Uri.TryCreate(sURL, UriKind.Absolute, oTarget) OrElse _
        Not (oTarget.Scheme = Uri.UriSchemeHttp OrElse oTarget.Scheme = Uri.UriSchemeHttps) Then
            Return False
        End If
        startInfo = New ProcessStartInfo(oTarget.AbsoluteUri)
        startInfo.WindowStyle = ProcessWindowStyle.Normal
        Process.Start(startInfo)
        Return True
end1:
        MsgBox(Err.Description)
        Return False
    End Function

    Private Declare Function ShowWindow Lib "user32" (ByVal handle As IntPtr, ByVal nCmdShow As Integer) As Integer

    Private Function IsFillerProcessRunningElsewhere() As Boolean
        Dim item As System.Diagnostics.Process
        Dim iCounter As Integer
        Dim bReturnValue As Boolean
        bReturnValue = False
        iCounter = 0
        For Each item In Process.GetProcesses
            ' Name matching is a case-insensitive substring test; names containing VSHOST are
            ' skipped.
            If (item.ProcessName.ToUpper.Contains("FILLER") AndAlso _
            Not item.ProcessName.ToUpper.Contains("VSHOST")) Then
                iCounter = iCounter + 1
                If iCounter > 1 Then
                    bReturnValue = True
                    Exit For
                End If
            End If

        Next
        Return bReturnValue
    End Function
    
End Class
