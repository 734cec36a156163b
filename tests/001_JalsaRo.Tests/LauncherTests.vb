Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Linq
Imports Xunit

' Starts JalsaRo.exe as the product's shortcut does (needs a display: xvfb-run), from a copy with its own
' ProductVariant.xml and its updates-host setting pointed at a file server on 127.0.0.1 that the test runs.
Public Class LauncherTests
    Implements IDisposable

    Private ReadOnly m_sRoot As String = Path.Combine(Path.GetTempPath(), "jalsaro" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_oFiles As New Dictionary(Of String, Byte())
    Private ReadOnly m_oListener As New HttpListener()
    Private ReadOnly m_sBaseUrl As String
    Private ReadOnly m_abInstaller As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestInstaller.exe"))
    Private ReadOnly m_abMsi As Byte() = Text.Encoding.ASCII.GetBytes(New String("M"c, 200000))

    Public Sub New()
        Dim sApp = Path.Combine(m_sRoot, "app")
        Directory.CreateDirectory(Path.Combine(sApp, "ProductVariants", "0"))
        For Each sFile In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(sFile, Path.Combine(sApp, Path.GetFileName(sFile)))
        Next
        File.WriteAllText(Path.Combine(sApp, "ProductVariants", "0", "ProductVariant.xml"), "<ProductVariant><ProductName>LEAP</ProductName></ProductVariant>")

        Dim oProbe As New TcpListener(IPAddress.Loopback, 0)
        oProbe.Start()
        m_sBaseUrl = String.Format("http://127.0.0.1:{0}/", CType(oProbe.LocalEndpoint, IPEndPoint).Port)
        oProbe.Stop()

        Dim xConfig = XDocument.Load(Path.Combine(sApp, "JalsaRo.exe.config"))
        xConfig.Descendants("setting").Single(Function(x) x.Attribute("name").Value = "UpdateBuildsURL").Element("value").Value = m_sBaseUrl & "builds/"
        xConfig.Save(Path.Combine(sApp, "JalsaRo.exe.config"))

        m_oFiles("/updates/LEAPSetup.exe") = m_abInstaller
        m_oFiles("/builds/2.5.0.77/desktopx64.msi") = m_abMsi
        m_oListener.Prefixes.Add(m_sBaseUrl)
        m_oListener.Start()
        Dim oServe As New Thread(AddressOf Serve) With {.IsBackground = True}
        oServe.Start()
    End Sub

    Private Sub Serve()
        While m_oListener.IsListening
            Try
                Dim oContext = m_oListener.GetContext()
                Dim abBody As Byte() = Nothing
                If m_oFiles.TryGetValue(oContext.Request.Url.AbsolutePath, abBody) Then
                    oContext.Response.ContentLength64 = abBody.Length
                    oContext.Response.OutputStream.Write(abBody, 0, abBody.Length)
                Else
                    oContext.Response.StatusCode = 404
                End If
                oContext.Response.Close()
            Catch
                Exit While
            End Try
        End While
    End Sub

    Private Function Launch(ParamArray asArgs As String()) As String
        Dim oStart As New ProcessStartInfo("mono", """" & Path.Combine(m_sRoot, "app", "JalsaRo.exe") & """ " & String.Join(" ", asArgs))
        oStart.UseShellExecute = False
        oStart.RedirectStandardOutput = True
        oStart.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(m_sRoot, "home")
        oStart.EnvironmentVariables("MONO_TRACE_LISTENER") = "Console.Out"
        Using oProcess = Process.Start(oStart)
            Dim sOutput = oProcess.StandardOutput.ReadToEndAsync()
            Assert.True(oProcess.WaitForExit(90000), "the launcher did not end")
            Return sOutput.Result
        End Using
    End Function

    Private ReadOnly Property Installations As String
        Get
            Return Path.Combine(m_sRoot, "home", "RenmeNia Installations")
        End Get
    End Property

    <Fact>
    Public Sub Update_DownloadsTheInstallerAndTheMsiOfItsBuildThenStartsTheInstaller()
        Dim sOutput = Launch(m_sBaseUrl & "Updates/LEAPSetup.exe", "2.5.0.77", m_abInstaller.Length.ToString, "au")

        Assert.Contains("Update in Progress: True", sOutput)
        Assert.Equal(m_abInstaller, File.ReadAllBytes(Path.Combine(Installations, "LEAPSetup.exe")))
        Assert.Equal(m_abMsi, File.ReadAllBytes(Path.Combine(Installations, "2.5.0.77", "NordeDorX64.msi")))
        Dim sRan = Path.Combine(Installations, "LEAPSetup.ran")
        For i = 1 To 100
            If File.Exists(sRan) Then Exit For
            Thread.Sleep(100)
        Next
        Assert.True(File.Exists(sRan), "the installer was not started")
    End Sub

    <Fact>
    Public Sub Update_StopsWithoutArguments_AndOnAPackageOfTheWrongSize()
        Dim sOutput = Launch()
        Assert.Contains("CommandLineArgs: NOTHING", sOutput)
        Assert.DoesNotContain("STARTING", sOutput)

        sOutput = Launch(m_sBaseUrl & "updates/LEAPSetup.exe", "2.5.0.77", (m_abInstaller.Length + 1).ToString, "au")
        Assert.Contains("CheckPackageSize: Failure", sOutput)
        Assert.Contains("Update in Progress: False", sOutput)
        Assert.False(Directory.Exists(Path.Combine(Installations, "2.5.0.77")))
        Assert.False(File.Exists(Path.Combine(Installations, "LEAPSetup.ran")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oListener.Close()
        Directory.Delete(m_sRoot, True)
    End Sub

End Class
