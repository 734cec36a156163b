Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' Starts the desktop program's stand-ins that the jobs wait on: the desktop program (sign-in code and one-time-code
''' secret; its sign-in service at DNSConfig.xml's LEAP365LoginURL, on a free port) and its calculation engine over the
''' matters (&lt;matter id&gt;.json) in the folder given. startInfo makes a program's start (mono, the program, its arguments)
''' in the install's environment, standard input and output redirected (none: this process's environment); the caller
''' kills the programs returned.
''' </summary>
Public Module DesktopProgram

    Public Function Start(sMatters As String, Optional startInfo As Func(Of String, String, ProcessStartInfo) = Nothing) As List(Of Process)
        If startInfo Is Nothing Then startInfo = Function(exe, arguments) New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {
                                                     .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Dim oPort As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oPort.Start()
        Dim sDnsConfig = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "DNSConfig.xml")
        Dim oDnsConfig = XElement.Load(sDnsConfig)
        oDnsConfig.<Server>.First(Function(s) s.<ServerType>.Value = "AWS Test").SetElementValue("LEAP365LoginURL", $"http://127.0.0.1:{CType(oPort.LocalEndpoint, Net.IPEndPoint).Port}/")
        oPort.Stop()
        oDnsConfig.Save(sDnsConfig)
        Dim programs As New List(Of Process)
        For Each sProgram In {"NordeDor.exe", "LocalCalcEngine.exe --pipe LEAP2CALC --matters """ & sMatters & """"}
            Dim sExe = sProgram.Split(" "c)(0)
            Dim p = Process.Start(startInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sExe), sProgram.Substring(sExe.Length)))
            programs.Add(p)
            p.StandardOutput.ReadLine()   ' ready
        Next
        Return programs
    End Function

End Module
