Option Explicit On
Option Infer On
Option Strict On

Imports System.IO
Imports System.Xml.Linq

Friend Module mTools

    Friend Const REG_PATH_LEAP_LOCAL_MACHINE As String = "HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software"

    ''' <summary>
    ''' Determines the Path from the Registry
    ''' </summary>
    ''' <param name="sKey">Registry value name</param>
    ''' <param name="sPathName">Description of the path for the log</param>
    ''' <returns>Ensured FSInfo Path</returns>
    ''' <remarks>If not found returns Nothing</remarks>
    Public Function ReturnPathFromRegistry(ByVal sKey As String, ByVal sPathName As String) As DirectoryInfo

        Dim sPath As String = String.Empty, oPath As DirectoryInfo = Nothing

        ' The String.Empty default comes back when the value is missing, Nothing when the key
        ' itself is missing; both count as empty below.
        sPath = CStr(My.Computer.Registry.GetValue(REG_PATH_LEAP_LOCAL_MACHINE, sKey, sPath))

        If String.IsNullOrEmpty(sPath) Then WriteDebugInfo(String.Format("The path to the {0} directory was not found.", sPathName))

        ' An empty path yields Nothing rather than a DirectoryInfo.
        Return EnsureDirectoryExists(sPath)

    End Function

    ''' <summary>
    ''' Ensures Directory Exists
    ''' </summary>
    ''' <param name="sPath">Directory path</param>
    ''' <returns>FSInfo Path</returns>
    ''' <remarks>Create a new directory if it doesn't exist</remarks>
    Friend Function EnsureDirectoryExists(ByVal sPath As String) As DirectoryInfo

        Dim oPath As DirectoryInfo = Nothing

        Try
            ' Returns Nothing for an empty path or when creation fails; failures also show a
            ' message box.
            If String.IsNullOrEmpty(sPath) Then Exit Try

            oPath = New DirectoryInfo(sPath)

            ' Create also builds any missing parent folders.
            If Not oPath.Exists Then oPath.Create()
        Catch ex As Exception
            ErrorHandler(ex)
        End Try

        Return oPath
    End Function

    ''' <summary>
    ''' Retrieve User XML File (Default or User Selected)
    ''' </summary>
    ''' <returns>Retrieved XML Record</returns>
    Public Function ReturnUserXML() As XElement

        Dim xDocumentToLoad As XElement = Nothing, xRecordFound As XElement = Nothing, xUserList As XElement = Nothing
        Dim sLastInstanceID As String = String.Empty

        ' Casing differs: Last.dat uses InstanceGuid, user records use InstanceGUID, and XML
        ' names are case-sensitive.
        Dim usInstanceGuid As XName = XNamespace.Get(String.Empty).GetName("InstanceGuid"), usRecordInstanceGUID As XName = XNamespace.Get(String.Empty).GetName("InstanceGUID")
        Dim usLastUserId As XName = XNamespace.Get(String.Empty).GetName("LastUserId"), usUserId As XName = XNamespace.Get(String.Empty).GetName("UserId")

        Try

            ' Both files must load; either failing returns Nothing.
            If LoadXMLFile(xDocumentToLoad, mFilePaths.Last.FullName) <> LEAPFunctionResult.Success Then Exit Try

            If LoadXMLFile(xUserList, mFilePaths.UserListXML.FullName) <> LEAPFunctionResult.Success Then Exit Try

            ' Both sides are lower-cased so the GUID match ignores case. A missing or empty
            ' InstanceGuid falls back to LastUserId.
            sLastInstanceID = LCase(xDocumentToLoad.Elements(usInstanceGuid).Value)

            If Not String.IsNullOrEmpty(sLastInstanceID) Then

                xRecordFound = xUserList.Elements().FirstOrDefault(Function(oRecord) LCase(oRecord.Elements(usRecordInstanceGUID).Value) = sLastInstanceID)

                If IsNothing(xRecordFound) Then
                    WriteDebugInfo(String.Format("Unable to find a User with the Instance ID: {0}", sLastInstanceID))
                    Exit Try
                End If

            Else

                ' LastUserId is a direct child of the user list root, not of Last.dat.
                Dim sLastUserID As String = LCase(xUserList.Elements(usLastUserId).Value)

                ' An empty id is traced and returns Nothing without searching.
                If String.IsNullOrEmpty(sLastUserID) Then
                    WriteDebugInfo("Unable to identify the User ID")
                    Exit Try
                End If

                xRecordFound = xUserList.Elements().FirstOrDefault(Function(oRecord) LCase(oRecord.Elements(usUserId).Value) = sLastUserID)

                ' No match returns Nothing after tracing.
                If IsNothing(xRecordFound) Then WriteDebugInfo(String.Format("Unable to find a User with the ID: {0}", sLastUserID))

            End If

        Catch ex As Exception
            ' Rethrown to the caller; CDEUser catches and reports it.
            Throw
        End Try

        xUserList = Nothing

        Return xRecordFound

    End Function

    ''' <summary>
    ''' Loads the XML File
    ''' </summary>
    ''' <param name="oXML">Loaded XML</param>
    ''' <param name="sPath">Path of the XML File</param>
    ''' <returns>oXML, Result Enumeration</returns>
    Public Function LoadXMLFile(ByRef oXML As XElement, ByVal sPath As String) As LEAPFunctionResult

        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim i As Integer

        Try

            ' Caught below: message box and Failure, with no retry.
            If Not File.Exists(sPath) Then Throw New FileNotFoundException(String.Format("File not found: {0}", sPath))

            ' Up to five attempts while the file is locked or unreadable, waiting 100, 200,
            ' 300, 400 and 500 ms, so at most 1.5 s in total.
            For i = 1 To 5
                Try
                    oXML = XElement.Load(sPath)
                    Exit For
                Catch io As IOException
                    WriteDebugInfo(String.Format("LoadXMLFile Error: {0}", io.Message))
                    WriteDebugInfo("LoadXMLFile: Trying again")
                    Threading.Thread.Sleep(i * 100)
                Catch ex As Exception
                    ' Non-IO errors, such as malformed XML, end the retries at once.
                    Throw
                End Try
            Next

            ' Exit For leaves i between 1 and 5; after five failed attempts the loop ends with
            ' i = 6.
            If i <= 5 Then eResult = LEAPFunctionResult.Success

        Catch ex As Exception
            ErrorHandler(ex)
        End Try

        Return eResult
    End Function

    ''' <summary>
    ''' Determine A unique Index Number for a Dated Folder
    ''' </summary>
    ''' <param name="oDirectoryToCheck">Parent Directory</param>
    ''' <returns>Valid FSInfo Path</returns>
    Public Function DetermineUniqueFolderIndex(ByVal oDirectoryToCheck As DirectoryInfo) As DirectoryInfo

        Dim oResult As DirectoryInfo = Nothing

        Try

            If Not oDirectoryToCheck.Exists Then oDirectoryToCheck.Create()

            While True

                ' Folder named with a 21-digit timestamp; if taken, waits 250 ms and tries a
                ' later stamp. The loop ends only once a folder is created or an error occurs.
                oResult = New DirectoryInfo(Path.Combine(oDirectoryToCheck.FullName, Now.ToString("yyyyMMddHHmmssfffffff")))

                If Not oResult.Exists Then
                    oResult.Create()
                    Exit While
                Else
                    Threading.Thread.Sleep(250)
                End If
            End While

        Catch ex As Exception
            ErrorHandler(ex)
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Retrieve the SysInteg Command
    ''' </summary>
    ''' <param name="sCommand">First Command Line Argument</param>
    ''' <returns>Success or Failure</returns>
    Public Function GetCommandLine(ByRef sCommand As String) As LEAPFunctionResult

        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try

            ' No argument returns Failure without a message.
            If My.Application.CommandLineArgs.Count = 0 Then Exit Try

            ' Only the first argument is used; a path with spaces must arrive quoted to stay
            ' one argument.
            sCommand = My.Application.CommandLineArgs.Item(0)

            WriteDebugInfo("CommandLineArgs: " & sCommand)

            eResult = LEAPFunctionResult.Success

        Catch ex As Exception
            ErrorHandler(ex)
        End Try

        Return eResult

    End Function

    ''' <summary>
    ''' Error Handler that produces a message for the User
    ''' </summary>
    ''' <param name="oException">Exception to report</param>
    ''' <param name="oMsgBoxStyle">Style of the Message Box</param>
    ''' <remarks>Also includes MessageBox and will display an additional message if the CTRL Key is held down</remarks>
    Public Sub ErrorHandler(ByVal oException As Exception, Optional ByVal oMsgBoxStyle As MsgBoxStyle = MsgBoxStyle.Critical)

        ' The full exception goes to the trace; the box shows only Message.
        WriteDebugInfo(oException.ToString)

        MsgBox(oException.Message, CType(oMsgBoxStyle + MsgBoxStyle.MsgBoxSetForeground, MsgBoxStyle), My.Application.Info.ProductName)

        ' Holding Ctrl when the first box closes shows the full exception text.
        If My.Computer.Keyboard.CtrlKeyDown Then MsgBox(oException.ToString, CType(oMsgBoxStyle + MsgBoxStyle.MsgBoxSetForeground, MsgBoxStyle), My.Application.Info.ProductName)

    End Sub

    ''' <summary>
    ''' For Debugging purposes only
    ''' </summary>
    ''' <param name="sMessage">Message to trace</param>
    ''' <remarks>Permits Tracing directly to the Visual Studio Debug Window during development</remarks>
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub WriteDebugInfo(ByVal sMessage As String)

        ' Trace failures are swallowed so logging cannot end the program.
        Try
            ' AutoFlush so lines are written even if the process ends right after.
            Trace.AutoFlush = True
            Trace.WriteLine(sMessage)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Saves the passed XElement to the Specified Path
    ''' </summary>
    ''' <param name="sFileNamePath">Target File Path</param>
    ''' <param name="oXMLFile">XML to save</param>
    ''' <returns>Enum indicating Success or Failure</returns>
    ''' <remarks>Produces a file based upon the passed XElement</remarks>
    Public Function SaveXML(ByVal sFileNamePath As String, ByRef oXMLFile As XElement) As LEAPFunctionResult

        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try

            WriteDebugInfo("SaveXML: " & sFileNamePath)
            WriteDebugInfo(oXMLFile.ToString)

            ' Overwrites an existing file at the path.
            oXMLFile.Save(sFileNamePath)
            eResult = LEAPFunctionResult.Success

        Catch ex As Exception
            ErrorHandler(ex)
        End Try

        Return eResult
    End Function

    ''' <summary>
    ''' Failure is -1 and Success 0, so an unset result reads as Success; every result variable
    ''' starts at Failure for that reason.
    ''' </summary>
    Public Enum LEAPFunctionResult
        Failure = -1
        Success

    End Enum

End Module
