Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Word with the add-in started, once for all tests (VSTO's Globals take one add-in per process), on a desktop
''' install made under a temporary folder (LeapInstance, with Word's App Paths entry) and what the add-in reads
''' beside it: program data, a matter (with its data for the calculation engine), the firm and two template add-ins in
''' Word's Startup folder; the desktop program's stand-ins (tests/Shared/DesktopProgram.vb) answer the sign-in and
''' one-time-code requests.
''' </summary>
Public Class WordAddInFixture
    Implements IDisposable

    Public Const UserGuid As String = LeapInstance.UserId
    Public ReadOnly Instance As New LeapInstance("winword.exe", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Microsoft.Office.Interop.Word.dll"))
    Public ReadOnly Root As String = Instance.Root
    Public ReadOnly Host As JaltaNixHost.WordHost

    Public Sub New()
        Environment.SetEnvironmentVariable("ProgramData", Path.Combine(Root, "programdata"))
        Directory.CreateDirectory(Path.Combine(Root, "programdata", "RenmeNia", "Cloud"))
        Dim data = Path.Combine(Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data")
        LeapInstance.Save(Path.Combine(data, "Matters", "7a1b2c3d-0000-4000-8000-000000000042.xml"), <Matter><Financial><TimeRecordedMatter>false</TimeRecordedMatter></Financial></Matter>)
        LeapInstance.Save(Path.Combine(data, "Matters", "MatterList.xml"), <Matters><Matter guid="7a1b2c3d-0000-4000-8000-000000000042"><FileNumber>2026/0042</FileNumber><DeleteCode>0</DeleteCode></Matter></Matters>)
        LeapInstance.Save(Path.Combine(data, "Admin", "Firm.xml"), <Firm Id="6a1f0c2e-7b3d-4e5f-9a8b-1c2d3e4f5a6b"><ByLawyers>true</ByLawyers></Firm>)
        File.WriteAllText(Path.Combine(Root, "7a1b2c3d-0000-4000-8000-000000000042.json"), "{ ""client"": { ""name"": ""Jane Citizen"" } }")
        _desktopPrograms = DesktopProgram.Start(Root)
        Dim startup = Path.Combine(Root, "config", "Microsoft", "Word", "STARTUP")
        Directory.CreateDirectory(startup)
        For Each template In {"LEAP03AUTOMATION.dotm", "Letterhead.dotm"}
            File.WriteAllText(Path.Combine(startup, template), "")
        Next
        Host = New JaltaNixHost.WordHost()
        ' The desktop program runs (the add-in looks for its process by name).
        File.Copy("/bin/sleep", Path.Combine(Root, "brilalio"))
        _desktop = Process.Start(Path.Combine(Root, "brilalio"), "600")
    End Sub

    Private ReadOnly _desktop As Process
    Private ReadOnly _desktopPrograms As List(Of Process)

    Public ReadOnly Property LEAP2Office As String
        Get
            Return Path.GetDirectoryName(Instance.RequestsToOffice)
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
        LeapInstance.Save(Path.Combine(LEAP2Office, "Request", request & ".xml"),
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
        LeapInstance.Save(file, <document><text>Dear Client Name,&#13;Your matter Matter Number.&#13;</text>
                        <field start="5" end="16" locked="false"> MERGEFIELD ClientName </field>
                        <field start="30" end="43" locked="false"> MERGEFIELD MatterNumber </field></document>)
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Shutdown()
        _desktop.Kill()
        _desktopPrograms.ForEach(Sub(p) p.Kill())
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
