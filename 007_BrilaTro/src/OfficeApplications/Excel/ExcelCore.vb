' Wraps three entry points that drive the shared Excel application held by Excel: opening a
' workbook described by XML, updating an already open workbook found by its document GUID, and
' opening an attachment file. Each starts with a Failure result and raises it only after every
' step has completed. Exceptions are logged and shown to the user rather than rethrown, so callers
' only ever see a LEAPFunctionResult. Open and update each time themselves with a stopwatch and
' log the outcome together with the elapsed time.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Excel

    Friend Module ExcelCore

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("ExcelCore")

        Public Function OpenExcelDocument(oXML As XElement) As LEAPFunctionResult

            Dim oWorkbook As LEAPWorkbook = New LEAPWorkbook
            Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim opBenchmark As Stopwatch = Stopwatch.StartNew

            Try
                ' Waits for the shared Excel application before the busy check; if another action
                ' is in progress, the method returns Busy without creating or touching any
                ' workbook.
                ExcelApplicationUtil.WaitForExcelApplication(Excel.ExcelApplication, 10000)
                If Excel.ActionInProgress(True) Then
                    oResult = LEAPFunctionResult.Busy
                    Exit Try
                End If

                ' Screen updating follows the settings only for the length of the open; the
                ' Finally block always sets it back to True, so a failed open never leaves Excel
                ' with screen updating switched off.
                Excel.ExcelApplication.ScreenUpdating = My.ExcelSettings.ScreenUpdating
                If oWorkbook.OpenWorkbook(oXML) <> LEAPFunctionResult.Success Then Exit Try

                oResult = LEAPFunctionResult.Success
            Catch ex As Exception

                ' A COM exception carrying the APPLICATION_BUSY code is treated as an expected
                ' state. It is logged at debug level, reported as ExcelIsBusy, and the same XML is
                ' passed to the toolbar recovery event. Any other exception shows the
                ' unexpected-error dialog and keeps the Failure result.
                If TypeOf (ex) Is Runtime.InteropServices.COMException AndAlso
                       CType(ex, Runtime.InteropServices.COMException).ErrorCode = APPLICATION_BUSY Then
                    _logger.Debug(ex, Nothing)
                    oResult = LEAPFunctionResult.ExcelIsBusy
                    Excel.RaiseEventShowToolbarRecovery(oXML)
                Else
                    _logger.Error(ex, Nothing)
                    ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
                End If
            Finally
                oWorkbook = Nothing
                Excel.ExcelApplication.ScreenUpdating = True
            End Try

            If opBenchmark.IsRunning Then opBenchmark.Stop()
            _logger.Debug($"OpenExcelDocument: {oResult} ({opBenchmark.Elapsed})")

            Return oResult

        End Function

        Public Function UpdateExcelDocument(oXML As XElement) As LEAPFunctionResult

            Dim oResult As LEAPFunctionResult
            Dim oWorkbook As LEAPWorkbook = Nothing
            Dim opBenchmark As Stopwatch = Stopwatch.StartNew

            oResult = LEAPFunctionResult.Failure

            Try
                If Excel.ActionInProgress(True) And (Excel.ActionInProgress(True) <> ExcelAutomationAction.RequestingMoreInformation) Then
                    oResult = LEAPFunctionResult.Busy
                    Exit Try
                End If

                ' The Code_Document element is parsed as a GUID to find the open workbook; if no
                ' match is found, the method exits with Failure before any update is attempted.
                If ExcelMiscellaneous.GetExcelWorkbookFromCollection(oXML.Elements("Code_Document").Value.ToGUID, oWorkbook) <> LEAPFunctionResult.Success Then Exit Try

                oResult = oWorkbook.UpdateWorkbook(oXML)

                ' MoreInformationRequired is reported to the caller as Success, so an update that
                ' leaves the workbook waiting for further input still counts as completed.
                If oResult = LEAPFunctionResult.MoreInformationRequired Then
                    oResult = LEAPFunctionResult.Success
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oWorkbook = Nothing
            End Try

            If opBenchmark.IsRunning Then opBenchmark.Stop()
            _logger.Debug($"UpdateExcelDocument: {oResult} ({opBenchmark.Elapsed})")

            Return oResult

        End Function

        Public Function OpenAttachment(oXMLFile As XElement) As LEAPFunctionResult

            Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                ' A missing file at Current_Path returns Failure quietly, with no error dialog.
                If Not System.IO.File.Exists(oXMLFile.Elements("Current_Path").Value) Then Exit Try
                Excel.ExcelApplication.Workbooks.Open(oXMLFile.Elements("Current_Path").Value)
                ' Billable attachment data is read from the same XML only after Excel has opened
                ' the file.
                AutotimeAttachment.GetBillableAttachmentDataFromXML(oXMLFile)
                oResult = LEAPFunctionResult.Success
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            Return oResult

        End Function

    End Module

End Namespace
