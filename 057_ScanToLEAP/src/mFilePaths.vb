Option Explicit On
Option Infer On
Option Strict On

Imports System.IO
Imports System.Windows.Forms

Friend Module mFilePaths

    ''' <summary>
    ''' Set by HandleScanSnapFile; LEAPFile and WriteLEAPXML read it, so it must be set first.
    ''' </summary>
    Public Property ScanSnapFile As FileInfo

    ''' <summary>
    ''' Full Path to LEAP File 
    ''' </summary>
    ''' <value>New File in the Cu Folder of the Current User's Profile named with a GUID</value>
    ''' <returns>FileInfo</returns>
    ''' <remarks>Output file for the User to retrieve for Processing</remarks>
    Public ReadOnly Property LEAPFile As FileInfo
        Get
            ' Each read yields a new GUID name keeping the scan's extension, e.g. Invoice.pdf
            ' gives <guid>.pdf in <CDEUser>\Cu.
            Return New FileInfo(Path.Combine(mTools.EnsureDirectoryExists(Path.Combine(My.DirectoryPaths.CDEUser.FullName, "Cu")).ToString, Guid.NewGuid.ToString & ScanSnapFile.Extension))
        End Get
    End Property

    ''' <summary>
    ''' ReadOnly Path for the Last.dat File
    ''' </summary>
    ''' <returns>FileInfo</returns>
    ''' <remarks>Used for Default User Determination</remarks>
    Public ReadOnly Property Last As FileInfo
        Get
            ' Also loaded as XML by ReturnUserXML; its absence makes HandleScanSnapFile ask
            ' the user to start the application.
            Return New FileInfo(Path.Combine(My.DirectoryPaths.NetClient.FullName, "Last.dat"))
        End Get
    End Property

    ''' <summary>
    ''' ReadOnly; The full path to the UserList.xml File
    ''' </summary>
    Public ReadOnly Property UserListXML As FileInfo
        Get
            Return New FileInfo(Path.Combine(My.DirectoryPaths.ApplicationData.FullName, "Userlist.xml"))
        End Get
    End Property
End Module
