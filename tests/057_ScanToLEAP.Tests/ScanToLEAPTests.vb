Imports System.IO
Imports System.Xml.Linq
Imports Xunit

' Runs ScanToLEAP.exe as the scanner software does, with Mono's registry (NetClient folder), Last.dat
' and Userlist.xml seeded in a temporary folder.
Public Class ScanToLEAPTests
    Implements IDisposable

    Private ReadOnly m_sRoot As String = Path.Combine(Path.GetTempPath(), "scantoleap" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim sKey = Path.Combine(m_sRoot, "registry", "LocalMachine", "software", "leap legal software")
        Directory.CreateDirectory(sKey)
        Directory.CreateDirectory(Path.Combine(m_sRoot, "netclient"))
        Directory.CreateDirectory(Path.Combine(m_sRoot, "local", "NordeDor"))
        File.WriteAllText(Path.Combine(sKey, "values.xml"),
            New XElement("values", New XElement("value", New XAttribute("name", "NetClient"), New XAttribute("type", "string"), Path.Combine(m_sRoot, "netclient"))).ToString())
        File.WriteAllText(Path.Combine(m_sRoot, "local", "NordeDor", "Userlist.xml"),
            "<Users><LastUserId>3</LastUserId>" &
            "<User><InstanceGUID>0000aaaa-0000-0000-0000-000000000000</InstanceGUID><UserId>3</UserId></User>" &
            "<User><InstanceGUID>6f1c2a4e-0b7d-4e55-9a61-2c3d4e5f6a7b</InstanceGUID><UserId>42</UserId></User></Users>")
    End Sub

    Private Sub WriteLast(sInstanceGuid As String)
        File.WriteAllText(Path.Combine(m_sRoot, "netclient", "Last.dat"), "<Last><InstanceGuid>" & sInstanceGuid & "</InstanceGuid></Last>")
    End Sub

    Private Function Scan(sFile As String) As String
        Dim oStart As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScanToLEAP.exe") & """ """ & sFile & """")
        oStart.UseShellExecute = False
        oStart.RedirectStandardOutput = True
        oStart.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(m_sRoot, "registry")
        oStart.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(m_sRoot, "local")
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        oStart.EnvironmentVariables("MONO_TRACE_LISTENER") = "Console.Out"
        Using oProcess = Process.Start(oStart)
            Dim sOutput = oProcess.StandardOutput.ReadToEnd()
            Assert.True(oProcess.WaitForExit(60000))
            Return sOutput
        End Using
    End Function

    Private Function UserFolder(sUserId As String) As String
        Return Path.Combine(m_sRoot, "local", "NordeDor", "CDE", sUserId)
    End Function

    <Fact>
    Public Sub Scan_CopiesIntoTheLastUsersCuFolderAndDropsAnImportRequest()
        WriteLast("6F1C2A4E-0B7D-4E55-9A61-2C3D4E5F6A7B")
        Dim sScan = Path.Combine(m_sRoot, "Invoice 2026.pdf")
        File.WriteAllText(sScan, "%PDF-1.4 scanned")

        Assert.Contains("LEAPScan: Success", Scan(sScan))

        Dim oCopy = Directory.GetFiles(Path.Combine(UserFolder("42"), "Cu")).Single()
        Assert.Equal(".pdf", Path.GetExtension(oCopy))
        Assert.Equal("%PDF-1.4 scanned", File.ReadAllText(oCopy))
        Assert.True(File.Exists(sScan))
        Dim xRequest = XElement.Load(Directory.GetFiles(Path.Combine(UserFolder("42"), "Office2LEAP", "Request"), "DocToLeap*.xml").Single())
        Assert.Equal("Import_Scanned_Document", xRequest.Element("Action").Value)
        Assert.Equal(oCopy, xRequest.Element("Saved_Copy_Path").Value)
        Assert.Equal("Invoice 2026", xRequest.Element("Name").Value)
    End Sub

    <Fact>
    Public Sub Scan_WithoutAnInstanceGuidGoesToTheLastUserId_AndAMissingScanWritesNothing()
        WriteLast("")
        Dim sScan = Path.Combine(m_sRoot, "letter.tif")
        File.WriteAllText(sScan, "II*")

        Assert.Contains("LEAPScan: Failure", Scan(Path.Combine(m_sRoot, "missing.tif")))
        Assert.False(Directory.Exists(Path.Combine(m_sRoot, "local", "NordeDor", "CDE")))

        Assert.Contains("LEAPScan: Success", Scan(sScan))
        Assert.Single(Directory.GetFiles(Path.Combine(UserFolder("3"), "Cu"), "*.tif"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_sRoot, True)
    End Sub

End Class
