Imports BrilaTro.LEAPWorkbook
Imports ElriZa.Content.Utilities
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.DI
Imports ElriZa.Services.Interfaces
Imports ElriZa.Services.Logging
Imports Microsoft.Office.Interop.Excel

Namespace OfficeApplications.Excel
    Public Module ExcelMiscellaneous

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("ExcelMiscellaneous")

        ' Constant value for the dialog exception
        Private Const MODAL_EXCEPTION_MESSAGE As String = "Exception from HRESULT: 0x800AC472"

        ''' <summary>
        ''' Appends two placeholder fields, each holding "**Missing Field**", to the merge file and
        ''' saves it.
        ''' </summary>
        Friend Sub CreateDataSourceFile(oLEAPWorkbook As LEAPWorkbook)
            Using oMergeFile As New DorvoVio(oLEAPWorkbook.MergeFilePath)
                For lIndex As Integer = 1 To 2 'two fields to save as one
                    Dim oNewField As New DorvoVio.LEAPMergeField
                    oNewField.FieldName = "LEAPUtilityField" & lIndex
                    oNewField.FieldValues.Add("**Missing Field**")
                    oMergeFile.Fields.Add(oNewField)
                Next

                _logger.Debug($"Saving Datasource: {oLEAPWorkbook.MergeFilePath.FullName}")
                oMergeFile.Save(True)
            End Using
        End Sub

        'Get the current Excel workbook object from the WorkbookCollection
        Public Function GetExcelWorkbookFromCollection(oWorkbookGUID As System.Guid, ByRef oReturnedWorkbook As LEAPWorkbook) As LEAPFunctionResult
            Dim returnVal As LEAPFunctionResult = LEAPFunctionResult.Failure
            Try
                'Get Workbook's ID into a guid for searching the collection
                If oWorkbookGUID = Nothing Then oWorkbookGUID = GetWorkbookGUID()

                If oWorkbookGUID = Nothing Then Return returnVal

                ' If several tracked workbooks share the id, the first one in the collection is
                ' returned.
                Dim returnedWorkbook As LEAPWorkbook = WorkbookCollection.FirstOrDefault(Function(x) (x.WorkbookGUID = oWorkbookGUID))

                If returnedWorkbook Is Nothing Then
                    _logger.Debug($"The collection doesn't contain the GUID '{oWorkbookGUID}'")
                    Return returnVal
                End If

                ' oReturnedWorkbook is assigned only on Success. On Failure it keeps the caller's
                ' value.
                oReturnedWorkbook = returnedWorkbook
                returnVal = LEAPFunctionResult.Success
            Catch ex As Exception
                _logger.Error(ex)
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try

            Return returnVal
        End Function

        Friend Function GetExcelWorkbookFromCollection(ByRef oReturnedWorkbook As LEAPWorkbook, workbook As Object) As LEAPFunctionResult
            Dim returnVal As LEAPFunctionResult = LEAPFunctionResult.Failure
            Try
                'Get Workbook's ID into a guid for searching the collection
                Dim oWorkbookGUID As Guid = GetWorkbookGUID(workbook, True)
                If oWorkbookGUID = Guid.Empty Then Return returnVal
                returnVal = GetExcelWorkbookFromCollection(oWorkbookGUID, oReturnedWorkbook)
            Catch ex As Exception
                _logger.Error(ex)
                ' Due to an API failure, getting the Workbook's unique name is not possible while a modal dialog is open.
                ' Grabbing the auto-launched workbook object from the collection determines if there were modal windows open during launch.
                If ex.Message = MODAL_EXCEPTION_MESSAGE Then
                    returnVal = FindLeapWorkBookByFullName(oReturnedWorkbook, workbook)
                End If
            End Try

            Return returnVal
        End Function

        ''' <summary>
        ''' FullName is compared with "=", so it must match exactly, path included.
        ''' </summary>
        Private Function FindLeapWorkBookByFullName(ByRef oReturnedWorkbook As LEAPWorkbook, workbook As Object)
            Dim returnVal As LEAPFunctionResult = LEAPFunctionResult.Failure
            ' Go through the list of workbooks, to find the one in which the full name matches the one that was passed through the method
            oReturnedWorkbook = WorkbookCollection.FirstOrDefault(Function(x) (x.ExcelWorkbook.FullName = workbook.FullName))
            ' Unlike the GUID lookup, a miss here sets oReturnedWorkbook to Nothing.
            If oReturnedWorkbook IsNot Nothing Then
                Return LEAPFunctionResult.Success
            End If
            Return returnVal
        End Function

        Private Function GetWorkbookGUID() As Guid
            ' Without an Excel application there is no active workbook to read, so the result is
            ' empty.
            If ExcelApplication Is Nothing Then Return Guid.Empty
            Return GetWorkbookGUID(ExcelApplication.ActiveWorkbook, False)
        End Function

        Private Function GetWorkbookGUID(workbook As Object, throwErrorWhenAModalDialogOpen As Boolean) As Guid
            GetWorkbookGUID = Nothing
            Try
                If Not workbook Is Nothing Then
                    ' Value is the name's RefersTo text. Substring(2, Length - 3) removes the
                    ' leading '="' and the trailing quote, so '="1234"' (7 chars) yields "1234". A
                    ' value shorter than 3 characters throws, is logged, and gives Guid.Empty.
                    Dim sLeapWbId As String = CStr(workbook.Names("LEAPUniqueCode").Value)
                    sLeapWbId = sLeapWbId.Substring(2, sLeapWbId.Length - 3)
                    ' Text that is not a GUID leaves the result as Guid.Empty.
                    If sLeapWbId.IsGUID Then GetWorkbookGUID = sLeapWbId.ToGUID
                End If
            Catch ex As Exception
                ' Due to an API failure, getting the Workbook's unique name is not possible while a modal dialog is open.
                If throwErrorWhenAModalDialogOpen = True AndAlso ex.Message = MODAL_EXCEPTION_MESSAGE Then Throw
                'Workbook has no valid UniqueCode Name
                _logger.Error(ex)
            End Try
        End Function

        Public Function GetGeneralSettings() As AutomationGeneralSettings
            Return ServiceLocator.Resolve(Of IAutomationSettingsService)().GetGeneralSettings()
        End Function
    End Module
End Namespace
