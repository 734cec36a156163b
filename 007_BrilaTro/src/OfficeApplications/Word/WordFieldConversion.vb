' Handles a request to convert a document's fields to text in a separate Word session.
' PerformConvertFieldsToText waits for the document, optionally sets the auth token, calls
' CreateWordSession to start a hidden Word instance, then opens and prepares the document through
' WordUpdateDocument and WordEmailDocument. CreateWordSession shares its result through
' Word.WordApplication and AutomationSettings.HostApplication. A response XML with the result code
' is saved on every path, and Word is quit afterwards.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports System.Threading
Imports System.Diagnostics
Imports BrilaTro.Tools.FileSystem
Imports BrilaTro.Tools.XML
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI

Namespace OfficeApplications.Word
Public Module WordFieldConversion
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordFieldConversion")

#Region "Properties"

    ''' <summary>
    ''' Holds the winword process id passed to Mailings.SetProcessID.
    ''' </summary>
    Private Property WordProcessID As Integer

#End Region

#Region "Methods"

    Public Function PerformConvertFieldsToText(oXML As XElement, oFile As IO.FileInfo) As String
        ' Stays Failure unless every step succeeds; the Finally block writes it into the response.
        Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        'response to LEAP
        Dim oOutputXML As XElement = <LEAP_Data><Result><%= oResult %></Result></LEAP_Data>
        Dim oOutput As New XElement(oOutputXML)

        Try

            'Sometimes the file has not finished being written to disk by LEAP, so check.
            If Not FileSystem.WaitForFileToBeWrittenToDisk(oXML.<Document_Path>.Value) Then
                ' Goes to the Catch block, so the response is still saved with Failure.
                Throw New IO.FileNotFoundException(String.Format("The file does not exist ({0})", oXML.<Document_Path>.Value))
            End If

            'Set the current token. It is used in this Automation session.
            If oXML.<AuthCode>.Any AndAlso oXML.<AuthCodeVerifier>.Any Then
                ' The token is updated only when both values are present.
                ServiceLocator.Resolve(Of ITokenService)().UpdateCurrentToken(oXML.<AuthCode>.Value, oXML.<AuthCodeVerifier>.Value)
            End If

            ' A fresh GUID gives this session's Word window a unique caption.
            CreateWordSession(Guid.NewGuid.ToString)

            If Word.WordApplication Is Nothing Then
                ' Exit Try skips to Finally without showing an error, leaving the result Failure.
                Exit Try
            End If

            If WordUpdateDocument.EnsureFilesExist(oXML) <> LEAPFunctionResult.Success Then
                Exit Try
            End If
            'Open the LEAP document
            Dim oTalveRexument As New TalveRexument

            'Ensure LEAP document being freshly opened
            If WordUpdateDocument.InitialiseTalveRexumentOnOpen(oTalveRexument, oXML, False, Nothing, False) <> LEAPFunctionResult.Success Then
                Exit Try
            End If

            'Get and save the new temporary file path
            Dim oNewFile As New IO.FileInfo(CombinePath(My.DirectoryPaths.OfficeDocuments.FullName, String.Format("{0}{1}", System.IO.Path.GetFileNameWithoutExtension(oFile.FullName.ToString()), System.IO.Path.GetExtension(oTalveRexument.WordDocument.FullName))))

            ' oNewFile joins oFile's base name with the opened document's extension, e.g. request
            ' "abc.xml" and document "x.docx" give OfficeDocuments\abc.docx.
            If WordEmailDocument.PrepareWordDocument(oTalveRexument, oXML.<Merge_File_Path>.Value, oNewFile.FullName, "", True, False, True, False) _
                <> LEAPFunctionResult.Success Then
                Exit Try
            End If

            ' Document_Path is only added on success, so callers must check Result first.
            oOutput.Add(New XElement("Document_Path", oNewFile.FullName))
            oResult = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        Finally
            ' Runs on every path, so the response file always exists with the final result as an
            ' integer.
            oOutput.<Result>.Value = CInt(oResult)
            Dim FrontEndResponsePath As String = My.FilePaths.FrontEndResponse(IO.Path.GetFileNameWithoutExtension(oFile.FullName.ToString())).ToString
            ' The response file is named after oFile's base name, the same name used for the
            ' prepared document.
            _logger.AddMethodName("PerformConvertFieldsToText").AddXML(oOutput).Debug($"Saving {FrontEndResponsePath}")
            XML.SaveXML(FrontEndResponsePath, oOutput)
            'close word
            If Word.WordApplication IsNot Nothing Then
                ' Quit and clear so the next request creates a new instance.
                Word.WordApplication.Quit
                Word.WordApplication = Nothing
            End If

        End Try

        ' Returns the same XML that was saved to the response file.
        PerformConvertFieldsToText = oOutput.ToString
    End Function

    ''' <summary>
    ''' On failure Word.WordApplication is left Nothing, which the caller checks.
    ''' </summary>
    Private Sub CreateWordSession(Optional sessionId As String = "")
        Dim wdApp As Microsoft.Office.Interop.Word.Application = Nothing
        Dim processes() As Process
        Dim waitCycle As Integer

        Try
            'Call function as adding a doc is going to take a while.
            waitCycle = 0
            'Find winword.exe process ID
            processes = Process.GetProcessesByName("winword")

            'Try create the app object 5 times
            While waitCycle <> 5
                Try
                    ' Up to 5 attempts, one second apart, before giving up.
                    wdApp = New Microsoft.Office.Interop.Word.Application
                    If Not String.IsNullOrWhiteSpace(sessionId) Then
                        ' With a session id the window is shown and captioned while being created;
                        ' it is hidden again after the loop.
                        wdApp.Visible = True
                        wdApp.Caption = $"Field_Conversion_{sessionId}"
                    End If

                Catch ex As Exception
                    _logger.Error(ex, Nothing)

                End Try

                'If the object is created then exit loop
                If Not IsNothing(wdApp) Then Exit While

                Threading.Thread.Sleep(1000)
                waitCycle = waitCycle + 1

            End While

            If wdApp Is Nothing Then
                ' All attempts failed; exceptions were only logged.
                Word.WordApplication = Nothing
                Exit Try
            End If

            wdApp.Visible = False

            'Initialise the Word app object
            Word.WordApplication = wdApp

            'Store process id, if not already stored
            Mailings.SetProcessID(processes, WordProcessID, "winword")

            ' GetAppropateFile reads OfficeVersion from this HostApplication.
            AutomationSettings.HostApplication = New HostApplication(HostApplicationTypes.MicrosoftWord, ActionHandlerType.NordeDor)

        Catch ex As Exception
            _logger.Error(ex, Nothing)

        Finally
            ' Only the local reference is cleared; Word.WordApplication still holds the instance.
            wdApp = Nothing
        End Try
    End Sub

#End Region

End Module
End Namespace
