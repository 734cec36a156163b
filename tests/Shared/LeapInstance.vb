Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Win32

''' <summary>
''' A desktop install made on disk where the automation reads it: the registry values (Mono's registry under
''' MONO_REGISTRY_PATH), the user list and Last.dat, the product variant and the user's instance folder, under one
''' temporary root (the shared program data folder is Mono's, under /usr/share). Office's App Paths entry names the
''' stand-in assembly that takes the place of its program (Word's or Excel's add-in tests).
''' </summary>
Public Class LeapInstance

    ' The same instance as the Outlook add-in's tests: Last.dat in the shared program data folder names it for all.
    Public Const InstanceGuid As String = "3f1d2c4b-5a69-4e7d-8c1b-0a2b3c4d5e6f"
    Public Const UserId As String = "8c7d6e5f-4a3b-4c2d-9e1f-0a1b2c3d4e5f"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "leapinstance-" & Guid.NewGuid().ToString("N"))

    Public Sub New(officeProgram As String, officeAssembly As String)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "local"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"))
        Environment.SetEnvironmentVariable("AppData", Path.Combine(Root, "config"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))

        Dim application = Directory.CreateDirectory(Path.Combine(Root, "app")).FullName
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "ElvoBexAppType", 0)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "ElvoBexApp", application)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "OfficeAutomationPath", Directory.CreateDirectory(Path.Combine(Root, "automation")).FullName)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & officeProgram, "", officeAssembly)
        Save(Path.Combine(application, "Version.xml"), New XElement("Version", New XElement("Number", "1.0.0")))
        Save(Path.Combine(application, "Database", "Resources", "ProductVariants", "0", "ProductVariant.xml"),
             New XElement("ProductVariant", New XElement("ProductName", "LEAP")))
        Save(Path.Combine(Root, "local", "NordeDor", "Userlist.xml"),
             New XElement("Users", New XElement("LastUserId", UserId), New XElement("LastInstanceGUID", InstanceGuid),
                          New XElement("User", New XElement("UserId", UserId), New XElement("InstanceGUID", InstanceGuid),
                                       New XElement("Type", "AWS Test"), New XElement("UserName", "jsmith"), New XElement("Country", "0"),
                                       New XElement("Retire", "Never"))))
        Dim last = New XElement("Last", New XElement("InstanceGuid", InstanceGuid.ToUpper()))
        Save(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "Net Client", "Last.dat"), last)
        Save(Path.Combine(Root, "netclient", "Last.dat"), last)
        ' The servers' addresses, shared by every install on the machine: a server of this machine when none is set.
        Dim dnsConfig = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "DNSConfig.xml")
        If Not File.Exists(dnsConfig) Then
            Save(dnsConfig, <DNSConfig><Server><ServerType>AWS Test</ServerType><DocsRESTAPIServiceURL>http://127.0.0.1:5001</DocsRESTAPIServiceURL></Server></DNSConfig>)
        End If
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "NetClient", Path.Combine(Root, "netclient"))
    End Sub

    ''' <summary>The folder the automation watches for the desktop program's requests.</summary>
    Public ReadOnly Property RequestsToOffice As String
        Get
            Return Path.Combine(Root, "local", "NordeDor", "CDE", UserId, "LEAP2Office", "Request")
        End Get
    End Property

    ''' <summary>The folder the automation writes its own requests to the desktop program in.</summary>
    Public ReadOnly Property RequestsToDesktop As String
        Get
            Return Path.Combine(Root, "local", "NordeDor", "CDE", UserId, "Office2LEAP", "Request")
        End Get
    End Property

    Public Shared Sub Save(file As String, xml As XElement)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        xml.Save(file)
    End Sub

End Class
