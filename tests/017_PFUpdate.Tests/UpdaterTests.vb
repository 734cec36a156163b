Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' The outside program's use of the COM class Updater: created by name and called late-bound, as COM
' would, against a file server on 127.0.0.1 that this test starts and stops.
Public Class UpdaterTests

    Private Shared Function StartServer(files As Dictionary(Of String, Byte()), ByRef baseUrl As String) As HttpListener
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        baseUrl = String.Format("http://127.0.0.1:{0}/", CType(probe.LocalEndpoint, IPEndPoint).Port)
        probe.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add(baseUrl)
        listener.Start()
        Dim serve As New Thread(
            Sub()
                While listener.IsListening
                    Try
                        Dim ctx = listener.GetContext()
                        Dim body As Byte() = Nothing
                        If files.TryGetValue(ctx.Request.Url.AbsolutePath, body) Then
                            ctx.Response.ContentLength64 = body.Length
                            ctx.Response.OutputStream.Write(body, 0, body.Length)
                        Else
                            ctx.Response.StatusCode = 404
                        End If
                        ctx.Response.Close()
                    Catch
                        Exit While
                    End Try
                End While
            End Sub)
        serve.IsBackground = True
        serve.Start()
        Return listener
    End Function

    <Fact>
    Public Sub GetUpdate_DownloadsTheFileAndRefusesMissingOrEmptyOnes()
        Dim files As New Dictionary(Of String, Byte()) From {
            {"/filler/update.dat", Text.Encoding.ASCII.GetBytes("version 2")},
            {"/filler/empty.dat", New Byte() {}}}
        Dim baseUrl As String = Nothing
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "pfupdate" & Guid.NewGuid().ToString("N")))
        Using server = StartServer(files, baseUrl)
            Dim updater As Object = CreateObject("PFUpdate.Updater")
            Dim target = Path.Combine(dir.FullName, "update.dat")
            File.WriteAllText(target, "version 1")

            ' GetUpdate's process scan gives up (False) when a process exits while it is read, and other
            ' test hosts start and stop meanwhile: the call is tried up to three times.
            Dim downloaded As Boolean = False
            For attempt As Integer = 1 To 3
                downloaded = updater.GetUpdate(baseUrl, "filler/update.dat", target)
                If downloaded Then Exit For
            Next
            Assert.True(downloaded)
            Assert.Equal("version 2", File.ReadAllText(target))

            Assert.False(updater.GetUpdate(baseUrl, "filler/missing.dat", Path.Combine(dir.FullName, "missing.dat")))
            Assert.False(updater.GetUpdate(baseUrl, "filler/empty.dat", Path.Combine(dir.FullName, "empty.dat")))
        End Using
        dir.Delete(True)
    End Sub

    <Theory>
    <InlineData("ftp://127.0.0.1/filler/update.dat")>
    <InlineData("filler/update.dat")>
    Public Sub NavigateToURL_OpensNothingButHttpLinks(url As String)
        Dim updater As Object = CreateObject("PFUpdate.Updater")
        Assert.False(updater.NavigateToURL(url))
    End Sub

End Class
