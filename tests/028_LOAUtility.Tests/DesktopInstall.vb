Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' The desktop program's side, laid out on disk the way the automation core reads it: the registry values (in a Mono
''' registry of its own, with Word's App Paths entry naming the Word stand-in), the product variant and version files, the
''' user list, the firm and Last.dat. Request files are named relative to the work folder
''' (an absolute Unix path begins with "/", which the utility reads as a switch). The utility runs in it as its own process, as
''' the desktop program starts it.
''' </summary>
Public NotInheritable Class DesktopInstall
    Implements IDisposable

    Public Const UserGuid As String = "0b7e3c1a-5d2f-4c1e-9a8b-3f6d2e1c4b5a"
    ''' <summary>The instance the desktop program last signed in to (Last.dat, in the machine-wide folder the other layouts share).</summary>
    Public Const InstanceGuid As String = "3F1D2C4B-5A69-4E7D-8C1B-0A2B3C4D5E6F"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "leapdesk-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _programs As New List(Of Process)
    Public Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LOAUtility.exe")

    Public Sub New()
        Dim software = Path.Combine(Root, "registry", "LocalMachine", "software")
        Save(Path.Combine(software, "leap legal software", "values.xml"), <values>
                                                                   <value name="ElvoBexApp" type="string"><%= Path.Combine(Root, "app") %></value>
                                                                   <value name="OfficeAutomationPath" type="string"><%= Path.Combine(Root, "automation") %></value>
                                                                   <value name="ElvoBexAppType" type="int">0</value>
                                                                   <value name="NetClient" type="string"><%= Path.Combine(Root, "netclient") %></value>
                                                               </values>)
        Save(Path.Combine(software, "microsoft", "windows", "currentversion", "app paths", "winword.exe", "values.xml"),
             <values><value name="" type="string"><%= Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Microsoft.Office.Interop.Word.dll") %></value></values>)
        Save(Path.Combine(Root, "netclient", "Last.dat"), <Last><InstanceGuid><%= InstanceGuid %></InstanceGuid></Last>)
        Save(Path.Combine(Root, "app", "Database", "Resources", "ProductVariants", "0", "ProductVariant.xml"),
             <ProductVariant><ProductName>LEAP</ProductName></ProductVariant>)
        Save(Path.Combine(Root, "app", "Version.xml"), <Version><Number>1.0.0</Number></Version>)
        Save(Path.Combine(Root, "local", "NordeDor", "Userlist.xml"),
             <Users>
                 <LastUserId><%= UserGuid %></LastUserId>
                 <LastInstanceGUID><%= InstanceGuid.ToLower() %></LastInstanceGUID>
                 <User>
                     <UserId><%= UserGuid %></UserId>
                     <InstanceGUID><%= InstanceGuid %></InstanceGUID>
                     <Type>AWS Test</Type>
                     <UserName>jsmith</UserName>
                     <Country>0</Country>
                     <Retire>Never</Retire>
                 </User>
             </Users>)
        Save(Path.Combine(Root, "local", "NordeDor", "User", InstanceGuid.ToLower(), "Data", "Admin", "Firm.xml"), <Firm Id="6a1f0c2e-7b3d-4e5f-9a8b-1c2d3e4f5a6b"><Name>Smith Legal</Name></Firm>)
        Save(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "Net Client", "Last.dat"),
             <Last><InstanceGuid><%= InstanceGuid %></InstanceGuid></Last>)
        Dim sDnsConfig = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "DNSConfig.xml")
        If Not File.Exists(sDnsConfig) Then
            Save(sDnsConfig, <DNSConfig><Server><ServerType>AWS Test</ServerType><DocsRESTAPIServiceURL>http://127.0.0.1:9/docs/</DocsRESTAPIServiceURL></Server></DNSConfig>)
        End If
        Directory.CreateDirectory(Path.Combine(Root, "work"))
    End Sub

    Public ReadOnly Property Work As String
        Get
            Return Path.Combine(Root, "work")
        End Get
    End Property

    Public ReadOnly Property CDEUser As String
        Get
            Return Path.Combine(Root, "local", "NordeDor", "CDE", UserGuid)
        End Get
    End Property

    Public Shared Sub Save(sPath As String, oXml As XElement)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        oXml.Save(sPath)
    End Sub

    ''' <summary>Starts the utility with these arguments and standard input; returns standard output and error.</summary>
    Public Function Run(sArguments As String, Optional sStandardIn As String = "") As String()
        Using p = Process.Start(StartInfo(Exe, sArguments))
            p.StandardInput.Write(sStandardIn)
            p.StandardInput.Close()
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit(180000)
            Return {out.Trim(), err.Result.Trim()}
        End Using
    End Function

    ''' <summary>Starts the desktop program's stand-ins (tests/Shared/DesktopProgram.vb) in this install, until Dispose.</summary>
    Public Sub StartDesktopProgram(sMatters As String)
        _programs.AddRange(DesktopProgram.Start(sMatters, AddressOf StartInfo))
    End Sub

    ''' <summary>A program run in this install (its registry, user folders and work folder).</summary>
    Private Function StartInfo(sExe As String, sArguments As String) As ProcessStartInfo
        Dim psi As New ProcessStartInfo("mono", """" & sExe & """ " & sArguments) With {
            .UseShellExecute = False, .WorkingDirectory = Work, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Root, "registry")
        psi.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(Root, "local")
        psi.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(Root, "config")
        psi.EnvironmentVariables("AppData") = Path.Combine(Root, "config")
        psi.EnvironmentVariables("LocalAppData") = Path.Combine(Root, "local")
        Return psi
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _programs.ForEach(Sub(p) p.Kill())
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
