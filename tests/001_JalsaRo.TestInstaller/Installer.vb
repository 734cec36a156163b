' Stand-in for the update installer: writes <its own name>.ran beside itself and ends.
Module Installer
    Sub Main()
        Dim sSelf As String = Reflection.Assembly.GetExecutingAssembly().Location
        IO.File.WriteAllText(IO.Path.ChangeExtension(sSelf, ".ran"), sSelf)
    End Sub
End Module
