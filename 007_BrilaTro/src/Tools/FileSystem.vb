Imports System.IO
Imports System.Threading

Namespace Tools.FileSystem

    ''' <summary>
    ''' File names and files as the requests and answers exchanged with LEAP need them.
    ''' </summary>
    Public Module FileSystem

        ''' <summary>How ConstructFileName keeps a new name apart from existing files.</summary>
        Public Enum FileNameSuffix
            ''' <summary>" (1)", " (2)", ... only where the plain name is taken.</summary>
            Number
            ''' <summary>"_yyyyMMddHHmmssfff" always, for messages written one after another.</summary>
            DateTime
        End Enum

        Private ReadOnly InvalidFileNameChars As Char() = ("""<>|:*?\/" & New String(Enumerable.Range(0, 32).Select(Function(i) ChrW(i)).ToArray())).ToCharArray()
        Private ReadOnly ReservedNames As String() = {"CON", "PRN", "AUX", "NUL", "COM1", "COM2", "COM3", "COM4", "COM5", "COM6", "COM7", "COM8", "COM9", "LPT1", "LPT2", "LPT3", "LPT4", "LPT5", "LPT6", "LPT7", "LPT8", "LPT9"}

        ''' <summary>
        ''' A full path in sDirectory for sName (which may already end in it) with sExtension (".docx" or "docx") that no file holds yet.
        ''' </summary>
        Public Function ConstructFileName(ByVal sDirectory As String, ByVal sName As String, ByVal sExtension As String, ByVal eSuffix As FileNameSuffix) As String
            If Not String.IsNullOrEmpty(sExtension) AndAlso Not sExtension.StartsWith(".") Then sExtension = "." & sExtension
            If Not String.IsNullOrEmpty(sExtension) AndAlso sName.EndsWith(sExtension, StringComparison.OrdinalIgnoreCase) Then sName = sName.Substring(0, sName.Length - sExtension.Length)
            If eSuffix = FileNameSuffix.DateTime Then sName &= "_" & Date.Now.ToString("yyyyMMddHHmmssfff")
            Dim sPath As String = Path.Combine(sDirectory, sName & sExtension)
            Dim iNumber As Integer = 1
            While File.Exists(sPath)
                sPath = Path.Combine(sDirectory, $"{sName} ({iNumber}){sExtension}")
                iNumber += 1
            End While
            Return sPath
        End Function

        ''' <summary>Each character Windows allows in no file name becomes cReplacement.</summary>
        Public Function RemoveInvalidCharsFromFilename(ByVal sFileName As String, ByVal cReplacement As Char) As String
            If String.IsNullOrEmpty(sFileName) Then Return sFileName
            Return New String(sFileName.Select(Function(c) If(InvalidFileNameChars.Contains(c), cReplacement, c)).ToArray())
        End Function

        ''' <summary>A device name such as CON or LPT1, with or without an extension.</summary>
        Public Function IsFileNameAReservedWord(ByVal sFileName As String) As Boolean
            If String.IsNullOrEmpty(sFileName) Then Return False
            Dim sName As String = sFileName.Split("."c)(0).Trim()
            Return ReservedNames.Contains(sName.ToUpperInvariant())
        End Function

        ''' <summary>A name that is not blank, holds no invalid character and is no device name.</summary>
        Public Function ValidateFileName(ByVal sFileName As String) As Boolean
            If String.IsNullOrWhiteSpace(sFileName) Then Return False
            If sFileName.IndexOfAny(InvalidFileNameChars) >= 0 Then Return False
            Return Not IsFileNameAReservedWord(sFileName)
        End Function

        ''' <summary>Shortens sName so that the whole path stays within iMaxLength characters.</summary>
        Public Sub HandleLongNames(ByVal sDirectory As String, ByRef sName As String, ByVal sExtension As String, ByVal iMaxLength As Integer)
            Dim iRoom As Integer = iMaxLength - (sDirectory.TrimEnd("\"c, "/"c).Length + 1 + sExtension.Length)
            If sName.Length > iRoom Then sName = sName.Substring(0, Math.Max(iRoom, 1))
        End Sub

        ''' <summary>
        ''' True once the file exists and can be opened alone, that is, once its writer has let go of it;
        ''' False when that has not happened within iTimeoutMilliseconds.
        ''' </summary>
        Public Function WaitForFileToBeWrittenToDisk(ByVal sFilePath As String, Optional ByVal iTimeoutMilliseconds As Integer = 10000) As Boolean
            Dim oStopwatch As Stopwatch = Stopwatch.StartNew()
            Do
                If File.Exists(sFilePath) Then
                    Try
                        Using oStream As New FileStream(sFilePath, FileMode.Open, FileAccess.Read, FileShare.None)
                            Return True
                        End Using
                    Catch ex As IOException
                    End Try
                End If
                If oStopwatch.ElapsedMilliseconds > iTimeoutMilliseconds Then Return False
                Thread.Sleep(100)
            Loop
        End Function

        Public Function ReadAllLines(ByVal sFilePath As String, ByVal bRemoveBlankLines As Boolean) As String()
            Dim sLines As String() = File.ReadAllLines(sFilePath, Text.Encoding.Default)
            If bRemoveBlankLines Then sLines = sLines.Where(Function(s) s.Trim() <> String.Empty).ToArray()
            Return sLines
        End Function

        Public Sub WriteTextFile(ByVal sFilePath As String, ByVal sText As String, ByVal bAppend As Boolean)
            If bAppend Then
                File.AppendAllText(sFilePath, sText, Text.Encoding.Default)
            Else
                File.WriteAllText(sFilePath, sText, Text.Encoding.Default)
            End If
        End Sub

        ''' <summary>The icon of an executable or library file, or Nothing where it has none.</summary>
        Friend Function GetFileExeDllIcon(ByVal sFilePath As String, ByVal eSize As ReturnIconSize, ByVal iIndex As Integer) As Image
            Try
                If Not File.Exists(sFilePath) Then Return Nothing
                Using oIcon As Icon = Icon.ExtractAssociatedIcon(sFilePath)
                    Dim iSize As Integer = If(eSize = ReturnIconSize.SmallIcons, 16, 32)
                    Return New Bitmap(oIcon.ToBitmap(), iSize, iSize)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The icon shown for files of this extension; the shell's own icons are not to be had here, so all share the system's document icon.</summary>
        Friend Function GetFileExtensionIcon(ByVal sExtension As String, ByVal eSize As ReturnIconSize) As Image
            Dim iSize As Integer = If(eSize = ReturnIconSize.SmallIcons, 16, 32)
            Return New Bitmap(SystemIcons.Application.ToBitmap(), iSize, iSize)
        End Function

        ''' <summary>Whether a process of this name shows a main window.</summary>
        Public Function IsApplicationVisible(ByVal sProcessName As String) As Boolean
            Return Process.GetProcessesByName(sProcessName).Any(Function(p) p.MainWindowHandle <> IntPtr.Zero)
        End Function

        Public Function RegisterFile(ByVal oFile As FileInfo) As LEAPFunctionResult
            Return RunRegsvr32($"/s ""{oFile.FullName}""")
        End Function

        Public Function UnRegisterFile(ByVal oFile As FileInfo) As LEAPFunctionResult
            Return RunRegsvr32($"/u /s ""{oFile.FullName}""")
        End Function

        Private Function RunRegsvr32(ByVal sArguments As String) As LEAPFunctionResult
            Try
                Using oProcess As Process = Process.Start(New ProcessStartInfo("regsvr32", sArguments) With {.UseShellExecute = False, .CreateNoWindow = True})
                    oProcess.WaitForExit()
                    Return If(oProcess.ExitCode = 0, LEAPFunctionResult.Success, LEAPFunctionResult.Failure)
                End Using
            Catch ex As Exception
                Return LEAPFunctionResult.Failure
            End Try
        End Function

    End Module

End Namespace
