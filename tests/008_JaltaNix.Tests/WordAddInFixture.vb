Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Word with the add-in started, once for all tests (VSTO's Globals take one add-in per process), on a desktop
''' install made under a temporary folder: user list, last instance (through Mono's registry), instance folder and
''' the automation settings file.
''' </summary>
Public Class WordAddInFixture
    Implements IDisposable

    Public ReadOnly InstanceGuid As String = "5c1e1d7e-0b8a-4f6e-9d3c-2a7b8e0f1a11"
    Public Const UserGuid As String = "0b6f2a4e-3c1d-4e5f-8a9b-1c2d3e4f5a6b"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "wordaddin-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Host As JaltaNixHost.WordHost
    Private ReadOnly DnsConfig As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "DNSConfig.xml")
    Private ReadOnly _wroteDnsConfig As Boolean

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "local"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Environment.SetEnvironmentVariable("ProgramData", Path.Combine(Root, "programdata"))
        Directory.CreateDirectory(Path.Combine(Root, "programdata", "RenmeNia", "Cloud"))
        ' The desktop program's last instance sits in the machine-wide data folder, which other programs' runs share:
        ' the user is made for the instance it names, and it is written only when missing.
        Dim lastDat = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "Net Client", "Last.dat")
        If File.Exists(lastDat) Then
            InstanceGuid = XElement.Load(lastDat).<InstanceGuid>.Value.ToLower()
        Else
            Write(lastDat, <Last><InstanceGuid><%= InstanceGuid.ToUpper() %></InstanceGuid></Last>)
        End If
        ' The cloud address list shares that folder: written only when missing, removed only by the run that wrote it.
        If Not File.Exists(DnsConfig) Then
            Write(DnsConfig, <DNSConfig><Server><ServerType>AWS Test</ServerType><DocsRESTAPIServiceURL>http://127.0.0.1:5001</DocsRESTAPIServiceURL></Server></DNSConfig>)
            _wroteDnsConfig = True
        End If
        Dim nordeDor = Path.Combine(Root, "local", "NordeDor")
        Write(Path.Combine(nordeDor, "Userlist.xml"), <Users><LastUserId><%= UserGuid %></LastUserId><LastInstanceGUID><%= InstanceGuid %></LastInstanceGUID>
                                                          <User><UserId><%= UserGuid %></UserId><InstanceGUID><%= InstanceGuid %></InstanceGUID><Type>AWS Test</Type>
                                                              <UserName>jsmith</UserName><Country>0</Country><Retire>Never</Retire></User></Users>)
        Dim netClient = Path.Combine(Root, "netclient")
        Write(Path.Combine(netClient, "Last.dat"), <Last><InstanceGuid><%= InstanceGuid.ToUpper() %></InstanceGuid></Last>)
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Northwind Practice Systems", "NetClient", netClient)
        Write(Path.Combine(nordeDor, "User", InstanceGuid, "Data", "Matters", "7a1b2c3d-0000-4000-8000-000000000042.xml"), <Matter><Financial><TimeRecordedMatter>false</TimeRecordedMatter></Financial></Matter>)
        Write(Path.Combine(nordeDor, "User", InstanceGuid, "Data", "Matters", "MatterList.xml"), <Matters><Matter guid="7a1b2c3d-0000-4000-8000-000000000042"><FileNumber>2026/0042</FileNumber><DeleteCode>0</DeleteCode></Matter></Matters>)
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\winword.exe", "", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Microsoft.Office.Interop.Word.dll"))
        Write(Path.Combine(nordeDor, "User", InstanceGuid, "Data", "Admin", "Firm.xml"), <Firm Id="6a1f0c2e-7b3d-4e5f-9a8b-1c2d3e4f5a6b"><ByLawyers>true</ByLawyers></Firm>)
        Write(Path.Combine(Root, "config", "Northwind Practice Systems", "AutomationSettings.xml"),
              <AutomationSettings><Word><ShadeContentControlFields>false</ShadeContentControlFields></Word></AutomationSettings>)
        Environment.SetEnvironmentVariable("AppData", Path.Combine(Root, "config"))
        Write(Path.Combine(Root, "app", "Version.xml"), <Version><Number>1.0.0</Number></Version>)
        Write(Path.Combine(Root, "app", "Database", "Resources", "ProductVariants", "0", "ProductVariant.xml"), <ProductVariant><ProductName>LEAP</ProductName></ProductVariant>)
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WelteNix", "ElvoBexApp", Path.Combine(Root, "app"))
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WelteNix", "OfficeAutomationPath", Path.Combine(Root, "automation"))
        Host = New JaltaNixHost.WordHost()
        ' The desktop program runs (the add-in looks for its process by name).
        File.Copy("/bin/sleep", Path.Combine(Root, "brilalio"))
        _desktop = Process.Start(Path.Combine(Root, "brilalio"), "600")
    End Sub

    Private ReadOnly _desktop As Process

    Public ReadOnly Property LEAP2Office As String
        Get
            Return Path.Combine(Root, "local", "NordeDor", "CDE", UserGuid, "LEAP2Office")
        End Get
    End Property

    ''' <summary>The desktop program's part: a matter document with its merge file, opened and updated by a request to
    ''' this Word (named with its process id). Returns the response; the document is Word's active one.</summary>
    Public Function OpenMatterDocument(name As String, ByRef document As Microsoft.Office.Interop.Word.Document, Optional documentExists As Boolean = True,
                                       Optional action As String = "OPEN_AND_UPDATE_DOCUMENT", Optional client As String = "Jane Citizen") As XElement
        Dim file = Path.Combine(Root, name & ".doc")
        If documentExists AndAlso Not IO.File.Exists(file) Then MakeDocument(name & ".doc")
        Dim mergeFile = Path.Combine(Root, name & ".mrg")
        IO.File.WriteAllText(mergeFile, """ClientName""" & vbTab & """MatterNumber""" & vbCrLf & """" & client & """" & vbTab & """2026/0042""" & vbCrLf)
        Dim request = Process.GetCurrentProcess().Id & "_" & Guid.NewGuid().ToString()
        Write(Path.Combine(LEAP2Office, "Request", request & ".xml"),
              <LEAP_Data><Action><%= action %></Action><Document_Path><%= file %></Document_Path><Merge_File_Path><%= mergeFile %></Merge_File_Path>
                  <MatterId>7a1b2c3d-0000-4000-8000-000000000042</MatterId><Code_Document><%= Guid.NewGuid() %></Code_Document><Name><%= name %></Name></LEAP_Data>)
        Dim response = Path.Combine(LEAP2Office, "Response", request & ".xml")
        Dim until = DateTime.Now.AddSeconds(30)
        While Not IO.File.Exists(response) AndAlso DateTime.Now < until
            Threading.Thread.Sleep(200)
        End While
        Threading.Thread.Sleep(500)
        If documentExists Then document = Host.Application.ActiveDocument
        Return XElement.Load(response)
    End Function

    ''' <summary>A document the user made: text with two merge fields (the Word stand-in's file format).</summary>
    Public Function MakeDocument(name As String) As String
        Dim file = Path.Combine(Root, name)
        Write(file, <document><text>Dear Client Name,&#13;Your matter Matter Number.&#13;</text>
                        <field start="5" end="16" locked="false"> MERGEFIELD ClientName </field>
                        <field start="30" end="43" locked="false"> MERGEFIELD MatterNumber </field></document>)
        Return file
    End Function

    Private Shared Sub Write(file As String, xml As XElement)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        xml.Save(file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Shutdown()
        _desktop.Kill()
        If _wroteDnsConfig Then File.Delete(DnsConfig)
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

<CollectionDefinition("word")>
Public Class WordCollection
    Implements ICollectionFixture(Of WordAddInFixture)
End Class
