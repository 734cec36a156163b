' Hands out the user CDE and content-app XML directories from My.DirectoryPaths, and lets callers
' ask the registered ILeapPathService to reload its paths.
Imports System.IO
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI

Namespace [Public].DirectoryPaths

    Public Module PublicDirectoryPaths

        Public ReadOnly Property DirectoryPathUserCDE As DirectoryInfo
            Get
                Return My.DirectoryPaths.CDEUser
            End Get
        End Property

        Public ReadOnly Property ContentAppXmlPath As DirectoryInfo
            Get
                Return My.DirectoryPaths.ContentAppXmlPath
            End Get
        End Property

        Public Sub RefreshLeapServicePathReferences()
            ' When no service provider has been set up yet, the refresh is skipped, so calling
            ' this before service registration does nothing.
            If ServiceLocator.ServiceProvider IsNot Nothing Then
                ServiceLocator.Resolve(Of ILeapPathService).RefreshPaths()
            End If
        End Sub
    End Module

End Namespace
