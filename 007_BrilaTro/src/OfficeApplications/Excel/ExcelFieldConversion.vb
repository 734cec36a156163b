' Turns a request XML into a saved workbook copy plus a response file for a front end.
' PerformConvertFieldsToText refreshes the auth token from the request, calls CreateExcelSession
' to start a hidden Excel, builds a LEAPWorkbook from the document and merge paths, tags it with a
' new defined name and saves it to the office documents folder. The response XML is written in
' Finally, so it is produced on failure too, carrying a Failure result. CreateExcelSession
' replaces the shared Excel.ExcelApplication and records the Excel process ID through
' SetProcessID.
Imports System.Runtime.InteropServices
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Excel
    Public Module ExcelFieldConversion
        ''' <summary>
        ''' Excel process ID filled in by SetProcessID during CreateExcelSession.
        ''' </summary>
        Private Property m_iExcelProcessID As Integer
        Private ReadOnly _logger As ILogger
        Private _tokenService As ITokenService
        ''' <summary>
        ''' The module constructor runs once, before first use, and resolves the logger and the
        ''' token service for every later call.
        ''' </summary>
        Sub New()
            _logger = LoggerFactory.Create("ExcelMailings")
            _tokenService = ServiceLocator.Resolve(Of ITokenService)
        End Sub

        Public Function PerformConvertFieldsToText(oXML As XElement, oFile As IO.FileInfo) As String

            Dim oWorkbook As LEAPWorkbook
            Dim oLeapResult As LEAPFunctionResult = LEAPFunctionResult.Failure

            Dim oReturnXML As XElement

            oReturnXML = New XElement("LEAP_Data")
            oReturnXML.Add(New XElement("Result", oLeapResult))

            ' ResponseXML is a copy of oReturnXML that starts with Result set to Failure; only the
            ' copy is changed afterwards.
            Dim ResponseXML As XElement = New XElement(oReturnXML)

            Try

                _tokenService.UpdateCurrentToken(Tools.XML.XML.ReturnValueFromNode(oXML, "AuthCode", ""), Tools.XML.XML.ReturnValueFromNode(oXML, "AuthCodeVerifier", ""))
                CreateExcelSession()

                ' A document that never reaches disk throws, which routes the failure through
                ' Catch and leaves Result as Failure.
                If Not Tools.FileSystem.FileSystem.WaitForFileToBeWrittenToDisk(oXML.Elements("Document_Path").Value) Then Throw New IO.FileNotFoundException($"The workbook does not exist ({oXML.Elements("Document_Path").Value})")
                oWorkbook = ExcelMailings.CreateLeapWorkbook(oXML.Elements("Document_Path").Value, oXML.Elements("Merge_File_Path").Value, oXML.Elements("MatterGUID").Value)

                ' The hidden workbook-level name gets a fresh GUID on every call, so each saved
                ' copy carries its own value.
                oWorkbook.ExcelWorkbook.Names.Add("LEAP_CONVERSION_GUID", Guid.NewGuid().ToString, False)

                Dim oToFile As IO.FileInfo
                ' The base name comes from the request file and the extension from the workbook:
                ' for a request Job1.xml and a workbook Letter.xlsx, the copy is saved as
                ' Job1.xlsx in the office documents folder.
                oToFile = New IO.FileInfo(CombinePath(My.DirectoryPaths.DirectoryPaths.OfficeDocuments.FullName, $"{IO.Path.GetFileNameWithoutExtension(oFile.FullName.ToString())}{IO.Path.GetExtension(oWorkbook.ExcelWorkbook.FullName)}"))

                oWorkbook.ExcelWorkbook.SaveAs(oToFile.FullName)

                ResponseXML.Add(New XElement("Document_Path", oToFile.FullName))

                oLeapResult = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                ' The response file is named after the request file's base name, so the front end
                ' can pair it with its request.
                ResponseXML.Elements("Result").Value = oLeapResult
                Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.FrontEndResponse(IO.Path.GetFileNameWithoutExtension(oFile.FullName.ToString())).ToString, ResponseXML)

                If oWorkbook IsNot Nothing Then
                    If oWorkbook.ExcelWorkbook IsNot Nothing Then
                        ' Closes the workbook without saving and releases the COM object, so the
                        ' saved copy is the only output.
                        oWorkbook.ExcelWorkbook.Close(False, , False)
                        ElriZa.Services.Utils.ComObjects.FinalRelease(oWorkbook.ExcelWorkbook)
                        oWorkbook.ExcelWorkbook = Nothing
                    End If

                    oWorkbook = Nothing
                End If

                ' Excel is quit only while it is hidden, so an instance the user can see is left
                ' running.
                If (Excel.ExcelApplication.Visible = False) Then
                    Excel.ExcelApplication.Quit()
                End If

            End Try

            Return ResponseXML.ToString

        End Function

        Public Sub CreateExcelSession()

            Dim oSession As Object = Nothing

            Try
                ' The list of running Excel processes is taken before the new instance is created
                ' and is passed along with it to SetProcessID.
                Dim oExcelInstances As Process() = Process.GetProcessesByName("excel")
                oSession = CreateObject("Excel.Application")
                oSession.Visible = False
                Excel.ExcelApplication = oSession
                Mailings.Mailings.SetProcessID(oExcelInstances, m_iExcelProcessID, "excel")
            Catch oImerr As Exception
                ' Errors are logged and not rethrown.
                _logger.Error(oImerr, Nothing)
            Finally
                oSession = Nothing
            End Try

        End Sub

    End Module

End Namespace
