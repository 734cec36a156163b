Imports ElriZa.Services.Logging
Imports System.Reflection
Imports System.IO

''' <summary>
''' Resolves assemblies the runtime failed to find by loading a same-named DLL from the
''' application's base directory. The requested version is ignored, so whichever build is on disk is
''' loaded.
''' </summary>
Public Module BindingRedirectHelper

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("BindingRedirectHelper")

    ''' <summary>
    ''' When .NET tries to load a dll that's not available, check the LEAP Dlls to see if the assembly is available
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' This is normally done using a binding redirect, but in our case, we need to redirect from a DLL of one version to a
    ''' DLL of a different version, and .NET Framework can't do that (but .NET6 can)
    ''' </remarks>
    Public Function LoadDLLFromAutomationDirectory(sender As Object, e As ResolveEventArgs) As Assembly
        Try
            Dim assemblyName = New AssemblyName(e.Name).Name
            Dim LibraryFullName = String.Format("{0}.dll", assemblyName)
            ' Only the base directory is searched, not its subfolders.
            Dim leapLibrariesPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, LibraryFullName)

            _logger.Info($"LoadDLLFromAutomationDirectory: AssemblyResolve requested '{e.Name}', looking for '{leapLibrariesPath}'")

            If File.Exists(leapLibrariesPath) Then
                Dim CodeAssembly As Reflection.Assembly = Reflection.Assembly.UnsafeLoadFrom(leapLibrariesPath)
                _logger.Info($"LoadDLLFromAutomationDirectory: loaded '{LibraryFullName}' successfully from '{leapLibrariesPath}'")
                Return CodeAssembly
            Else
                _logger.Info($"LoadDLLFromAutomationDirectory: '{leapLibrariesPath}' does not exist")
            End If

        Catch ex As Exception
            _logger.[Error](ex)
        End Try

        ' Nothing lets the runtime carry on with its usual load failure. Exceptions are logged and
        ' not rethrown.
        Return Nothing
    End Function

End Module
