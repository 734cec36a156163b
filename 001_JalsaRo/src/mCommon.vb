Imports System.ComponentModel
Imports System.Management
Imports System.Reflection

''' <summary>
''' A module to handle Common processes that are used throughout the application
''' </summary>
''' <remarks></remarks>
Friend Module mCommon

    ''' <summary>
    ''' Checks to see if the package downloaded matches the file size
    ''' </summary>
    ''' <param name="oFile">A File on the local computer</param>
    ''' <returns>FunctionResult</returns>
    ''' <remarks></remarks>
    Public Function CheckPackageSize(oFile As Object) As FunctionResult

        Dim oResult As FunctionResult = FunctionResult.Success

        Try

            WriteDebugInfo(String.Format("MSI File Size: {0}",
                                         My.ApplicationSettings.mApplicationSettings.MSIFileSize))

            If My.ApplicationSettings.mApplicationSettings.MSIFileSize = 0 Then

                Exit Try

            End If

            If Not oFile.Length = My.ApplicationSettings.mApplicationSettings.MSIFileSize Then

                oResult = FunctionResult.Failure

                Exit Try

            End If

        Catch ex As Exception

            Throw New RenriFenException(ex.Message,
                                            ex)

        End Try

        WriteDebugInfo(String.Format("CheckPackageSize: {0}",
                                     oResult.ToString()))

        Return oResult

    End Function

    ''' <summary>
    ''' Combines 2 path components into a single path
    ''' </summary>
    ''' <param name="sPathA"></param>
    ''' <param name="sPathB"></param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function CombinePath(sPathA As String,
                                sPathB As String) As String

        Return Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(sPathA,
                                                                   sPathB)

    End Function

    ''' <summary>
    ''' Deletes a File on the local computer
    ''' </summary>
    ''' <param name="oFileToDelete">The File to be deleted</param>
    ''' <remarks></remarks>
    Public Sub DeleteFile(oFileToDelete As System.IO.FileInfo,
                          bWait As Boolean)

        If bWait Then

            Call mCommon.DeleteFileWorker(oFileToDelete)

        Else

            Dim thD As New System.Threading.ParameterizedThreadStart(AddressOf mCommon.DeleteFileWorker)

            Dim thT As New System.Threading.Thread(thD)

            thT.Name = "DeleteFile"

            thT.Start(oFileToDelete)

        End If

    End Sub

    ''' <summary>
    ''' Deletes a File on the local computer
    ''' </summary>
    ''' <param name="oFileToDelete">The File to be deleted</param>
    ''' <remarks></remarks>
    Public Sub DeleteFileWorker(oFileToDelete As System.IO.FileInfo)

        Dim dtTimeout As Date = DateAdd(DateInterval.Second,
                                        30,
                                        Now())

        Try

            If IsNothing(oFileToDelete) Then

                Exit Try

            End If

            oFileToDelete.Refresh()

            Do While oFileToDelete.Exists

                If Now() > dtTimeout Then

                    WriteDebugInfo(String.Format("Delete File Timed Out: {0}",
                                                  oFileToDelete.FullName))

                    Exit Sub

                End If

                Try

                    oFileToDelete.Delete()

                    Exit Do

                Catch ex As Exception

                    WriteDebugInfo(String.Format("Attempting to delete: {0} ({1})",
                                                 oFileToDelete.FullName,
                                                 DateDiff(DateInterval.Second,
                                                          Now(),
                                                          dtTimeout)))

                    Threading.Thread.Sleep(1000)

                End Try

                oFileToDelete.Refresh()

            Loop

            WriteDebugInfo(String.Format("File Deleted: {0}",
                                         oFileToDelete.FullName))

        Catch ex As Exception

            Call ErrorHandler(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Is the process running?
    ''' </summary>
    ''' <param name="sEXEName">The process name</param>
    ''' <param name="bShowOtherUsers">Should multiple users be queried?</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>This function checks for the current user values and multiple users</remarks>
    Public Function IsApplicationRunning(sEXEName As String,
                                         Optional bShowOtherUsers As Boolean = False) As Boolean

        Dim sProcessName As String = String.Empty
        Dim processList As IEnumerable(Of Process) = Nothing
        Dim bResult As Boolean = False
        Dim listProcessUsers As New List(Of String)

        Try

            processList = Process.GetProcessesByName(sEXEName.Replace(".exe", ""))

            If IsNothing(processList) OrElse
                processList.Count = 0 Then

                Exit Try

            End If

            If bShowOtherUsers = True Then

                'Fetch the owner of each process running in another session
                For Each oProcess In processList.Where(Function(oRecord) oRecord.SessionId <> Process.GetCurrentProcess.SessionId)

                    listProcessUsers.Add(String.Format("- {0}",
                                                       ReturnProcessOwner(oProcess.Id)))

                Next

                If listProcessUsers.Count > 0 Then

                    Dim sMessage As String = String.Format(My.Resources.MessageOtherUsersRunningProcess,
                                                           My.ApplicationSettings.mApplicationSettings.ApplicationName,
                                                           Join(listProcessUsers.ToArray, vbNewLine))

                    WriteDebugInfo(sMessage)

                    MsgBox(sMessage,
                           MsgBoxStyle.Exclamation,
                           My.ApplicationSettings.mApplicationSettings.ApplicationName)

                    bResult = True

                    Exit Try

                End If

            End If

            'Then current user values
            bResult = Not IsNothing(processList.Where(Function(oRecord) oRecord.SessionId = Process.GetCurrentProcess.SessionId).FirstOrDefault)

        Catch ex As Exception

            Call ErrorHandler(ex)

        End Try

        WriteDebugInfo(String.Format("IsApplicationRunning: {0} - {1}",
                                     sEXEName,
                                     bResult.ToString))

        Return bResult

    End Function

    Public Function MakeFolderFormat(sPath As String) As String

        Return IIf(sPath.EndsWith("\"),
                       sPath,
                       sPath & "\")

    End Function

    Public Function MakeFolderFormat(oURL As System.Uri) As System.Uri

        Return IIf(Not (oURL.AbsoluteUri.EndsWith("/")),
                          New System.Uri(oURL.AbsoluteUri & "/"),
                          oURL)

    End Function

    ''' <summary>
    ''' Return the Enum Value based on its String value
    ''' </summary>
    ''' <param name="oEnum">The Enum to check</param>
    ''' <param name="sDescription">The Description (Name) of the Enum</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Function ReturnEnum(oEnum As Type,
                               sDescription As String) As Integer

        Dim iEnumValue As Integer = Nothing

        Try

            For Each valueEnum In [Enum].GetValues(oEnum)

                If String.Compare(sDescription,
                                  ReturnEnumDescription(valueEnum),
                                  True) = 0 Then

                    iEnumValue = valueEnum

                    Exit For

                End If

            Next

        Catch ex As Exception

            Call ErrorHandler(ex)

        End Try

        Return iEnumValue

    End Function


    ''' <summary>
    ''' Return the Enum Value's Description
    ''' </summary>
    ''' <param name="oEnum">The Enum to check</param>
    ''' <returns>String</returns>
    ''' <remarks>If the Enum has no Description, then the Value is returned.</remarks>
    Public Function ReturnEnumDescription(oEnum As System.Enum) As String

        Dim sResult As String = oEnum.ToString()
        Dim oAttributes As Object = Nothing
        Dim oMemberInfo As MemberInfo() = Nothing

        Try

            oMemberInfo = oEnum.GetType().GetMember(oEnum.ToString())

            If oMemberInfo.Length = 0 Then : Exit Try : End If

            oAttributes = oMemberInfo(0).GetCustomAttributes(GetType(DescriptionAttribute),
                                                             False)

            If oAttributes.Length = 0 Then : Exit Try : End If

            sResult = oAttributes(0).Description

        Catch ex As Exception

            Call ErrorHandler(ex)

        End Try

        oAttributes = Nothing
        oMemberInfo = Nothing

        Return sResult

    End Function

    ''' <summary>
    ''' Returns the File Version (based on assembly version) from the given File.
    ''' </summary>
    ''' <param name="oFileToCheck">The File to check</param>
    ''' <returns>Version</returns>
    ''' <remarks>Sometimes MSI install is still in progress as a background process when the launcher is started again</remarks>
    Public Function ReturnFileVersion(oFileToCheck As System.IO.FileInfo) As Version

        Dim dtTimeout As Date = Now()
        Dim oFileVersionInfo As FileVersionInfo = Nothing
        Dim oResult As Version = New Version("0.0.0.0")

        Try

            If IsNothing(oFileToCheck) Then

                Throw New ApplicationException("Unable to check the file version as the File Object is Nothing")

            End If

            'A work around to a threaded issue where the Desktop EXE file is updated yet the Launcher is not quick enough to checked the latest build date.
            Do

                Try

                    oFileVersionInfo = FileVersionInfo.GetVersionInfo(oFileToCheck.FullName)

                    If Not String.IsNullOrEmpty(oFileVersionInfo.FileVersion) Then : Exit Do : End If

                Catch eInner As Exception

                End Try

                Threading.Thread.Sleep(500)

            Loop While DateAdd(DateInterval.Second,
                               30,
                               dtTimeout) > Now() 'Allow up to 30 seconds for a file to be verified.

            If IsNothing(oFileVersionInfo) OrElse String.IsNullOrEmpty(oFileVersionInfo.FileVersion) Then : Exit Try : End If

            oResult = New Version(oFileVersionInfo.FileVersion)

        Catch ex As Exception

            Throw New RenriFenException(ex.Message,
                                            ex)

        End Try

        oFileVersionInfo = Nothing

        WriteDebugInfo(String.Format("Return File Version: {0} ({1})",
                                      oResult.ToString(),
                                      oFileToCheck.FullName))

        Return oResult

    End Function

    ''' <summary>
    ''' Returns the users that have a process open (based on Process Id)
    ''' </summary>
    ''' <param name="iProcessId">The System Process Id</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    ''' <history>
    '''     Corrected Memory leak
    ''' </history>
    Private Function ReturnProcessOwner(iProcessId As Integer) As String

        Dim oSearcher As System.Management.ManagementObjectSearcher = Nothing
        Dim sOwner As String = "Unknown"
        Dim sQuery As String = String.Format("SELECT * FROM Win32_Process WHERE ProcessID = '{0}'", iProcessId)

        Try

            oSearcher = New ManagementObjectSearcher(sQuery)

            For Each oMO As System.Management.ManagementObject In oSearcher.Get

                Dim args(1) As String

                oMO.InvokeMethod("GetOwner", args)

                If Not (IsNothing(args)) AndAlso Not String.IsNullOrEmpty(args(0)) Then

                    sOwner = args(0)

                    Exit For

                End If

            Next

        Catch exInner As Exception

            WriteDebugInfo(exInner.ToString)

        End Try

        'Then dispose of the objects.
        If Not IsNothing(oSearcher) Then : oSearcher.Dispose() : oSearcher = Nothing : End If

        Return sOwner

    End Function

    ''' <summary>
    ''' Translates the Network Size to Byte Format
    ''' </summary>
    ''' <param name="lBytes">The size of the file</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function TranslateSizeBytes(lBytes As Long) As String

        Dim sResult As String = lBytes.ToString & " Bytes"

        Try

            If lBytes >= 1099511627776 Then 'Terabyte

                sResult = String.Concat(FormatNumber((lBytes / 1099511627776), 2), " TB")

            ElseIf lBytes >= 1073741824 Then 'Gigabyte

                sResult = String.Concat(FormatNumber((lBytes / 1073741824), 2), " GB")

            ElseIf lBytes >= 1048576 Then 'Megabyte

                sResult = String.Concat(FormatNumber((lBytes / 1048576), 2), " MB")

            ElseIf lBytes >= 1024 Then 'Kilobyte

                sResult = String.Concat(FormatNumber((lBytes / 1024), 2), " KB")

            End If

        Catch ex As Exception

            Call ErrorHandler(ex)

        End Try

        Return sResult

    End Function

End Module
