Option Explicit On
Option Infer On
Option Strict On

Imports System.IO
Imports System.Xml.Linq

Namespace My.DirectoryPaths

    Friend Module mDirectoryPaths

        ''' <summary>
        ''' ReadOnly path to Network Client Folder 
        ''' </summary>
        ''' <value>FSInfo for NetClient Path</value>
        ''' <returns>FSInfo</returns>
        ''' <remarks>This path is stored in the Registry</remarks>
        Public ReadOnly Property NetClient As DirectoryInfo
            Get
                ' Nothing when the registry value is missing or empty; otherwise the folder is
                ' created if it does not exist.
                Return mTools.ReturnPathFromRegistry("NetClient", "Server Communication Component")
            End Get
        End Property

        ''' <summary>
        ''' Return the path to the Application Data Path
        ''' </summary>
        ''' <returns>FileItem</returns>
        ''' <remarks>This path returns the "NordeDor" sub-folder in the user's Local Application Data folder</remarks>
        Public ReadOnly Property ApplicationData As DirectoryInfo
            Get
                Return mTools.EnsureDirectoryExists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "NordeDor"))
            End Get
        End Property

        ''' <summary>
        ''' Retrieve the current User
        ''' </summary>
        ''' <returns>FSInfo of the Current User from the Profiles Folder</returns>
        Public ReadOnly Property CDEUser As DirectoryInfo
            Get

                Dim sToken As XName, oPath As DirectoryInfo = Nothing, xUserName As XElement = Nothing

                ' Empty namespace, so only unqualified UserId elements match.
                sToken = XNamespace.Get(String.Empty).GetName("UserId")

                Try
                    xUserName = mTools.ReturnUserXML()

                    ' No matching user record leaves the property returning Nothing.
                    If IsNothing(xUserName) Then Exit Try

                    ' Example: UserId 42 gives <LocalAppData>\NordeDor\CDE\42, created if
                    ' missing. Evaluated on every read, so the user lookup reruns each time.
                    oPath = mTools.EnsureDirectoryExists(Path.Combine(ApplicationData.FullName, String.Concat("CDE\", xUserName.Elements(sToken).Value.ToString)))

                Catch ex As Exception
                    ' Errors are shown to the user and the property returns Nothing.
                    mTools.ErrorHandler(ex)
                End Try

                xUserName = Nothing

                Return oPath

            End Get
        End Property

    End Module
End Namespace
