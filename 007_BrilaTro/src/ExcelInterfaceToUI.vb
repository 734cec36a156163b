' Two shared entry points let the user rename or delete an Excel workbook through dialogs from a
' UI facade service. Each sets the shared Excel.ActionInProgress flag to its action and puts it
' back to None in a Finally block, so other automation can see that an action is running. Rename
' checks the name the user enters, builds a file path in the workbook's folder and saves the
' workbook there with Excel events switched off. Delete asks for a reason, builds the delete XML,
' closes the workbook, drops it from the tracked collection and writes the XML to the automation
' output file.
Imports ElriZa.Services.Extensions
Imports ElriZa.Services.Logging
Imports ElriZa.Robin.Facade
Imports ElriZa.Robin.DeleteDocument
Imports ElriZa.Robin.RenameDocument
Imports BrilaTro.OfficeApplications.Excel
Imports BrilaTro.[Public]

''' <summary>
''' This component is used to communication between Excel Objects and the eForm UI
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class ExcelInterfaceToUI
#Region "Variables"

    Private Shared ReadOnly _logger As ILogger = LoggerFactory.Create("ExcelInterfaceToUI")
#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Launch the Rename Document Dialog box.
    ''' </summary>
    ''' <returns> BrilaTro enumeration for success or failure.</returns>
    ''' <remarks></remarks>
    Public Shared Function LaunchRenameWorkbook(ByVal leapWorkbook As LEAPWorkbook) As LEAPFunctionResult

        LaunchRenameWorkbook = LEAPFunctionResult.Failure
        Dim sSaveFileName As String

        ' This exit sits before the Try, so the Finally block does not run and the action already
        ' in progress keeps its flag.
        If Excel.ActionInProgress(True) <> ExcelAutomationAction.None Then Exit Function

        Try

            'Do the default Document properties conform to the properties for the intended action?
            If leapWorkbook Is Nothing Or ExcelSheetAutomation.CheckWorkbookProperties(leapWorkbook) = False Then
                ' This exit is inside the Try, so the Finally block still resets the flag to None.
                Exit Function
            End If

            Excel.ActionInProgress(True) = ExcelAutomationAction.RenameWorkbook

            Dim oUIApplicationFacadeService As UIApplicationFacadeService = New UIApplicationFacadeService
            Dim oRenameDocumentInput As New RenameDocumentInput With {.DocumentName = leapWorkbook.Name, .Description = "Rename",
                                                                       .WindowIcon = My.AutomationSettings.ApplicationIcon,
                                                                       .WindowTitle = My.AutomationSettings.ApplicationName}


            Dim oRenameDocumentOutput As RenameDocumentOutput = oUIApplicationFacadeService.ShowRenameDocumentDialog(oRenameDocumentInput)

            ' When the dialog returns Nothing, nothing is renamed and the result stays Failure.
            If oRenameDocumentOutput IsNot Nothing Then
                If oRenameDocumentOutput.NewDocumentName.ContainsIllegalCharacters Then
                    MessageBox.Show("Document Name contains illegal characters", PublicInformation.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return LEAPFunctionResult.Failure
                End If
                ' The workbook keeps its current extension. For example, "Book.xlsm" gives
                ' ".xlsm", and a FullName with no extension falls back to ".xlsx".
                Dim sFileExtension As String = IO.Path.GetExtension(leapWorkbook.ExcelWorkbook.FullName)
                If String.IsNullOrEmpty(sFileExtension) Then
                    sFileExtension = ".xlsx"
                End If
                ' The name changes before SaveAs runs. If SaveAs throws, leapWorkbook.Name gets
                ' its previous name back.
                Dim sPreviousName As String = leapWorkbook.Name
                leapWorkbook.Name = oRenameDocumentOutput.NewDocumentName
                ' The target path is built from the workbook's current folder, the new name and
                ' the extension, with the Number suffix option.
                sSaveFileName = Tools.FileSystem.FileSystem.ConstructFileName(leapWorkbook.ExcelWorkbook.Path, leapWorkbook.Name, sFileExtension, Tools.FileSystem.FileSystem.FileNameSuffix.Number)

                ' Events are switched off so SaveAs does not fire Excel event handlers. The inner
                ' Finally switches them back on even when SaveAs throws.
                Excel.ExcelApplication.EnableEvents = False
                Try
                    leapWorkbook.ExcelWorkbook.SaveAs(sSaveFileName)
                Catch
                    leapWorkbook.Name = sPreviousName
                    ' The rethrown error reaches the outer Catch, which logs it and leaves the
                    ' result as Failure.
                    Throw
                Finally
                    Excel.ExcelApplication.EnableEvents = True
                End Try
                LaunchRenameWorkbook = LEAPFunctionResult.Success
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        Finally
            Excel.ActionInProgress(True) = ExcelAutomationAction.None
        End Try
    End Function

    ''' <summary>
    ''' Delete the Document if the User selects Delete and that it is an existing LEAP document. Called from the Document Options Form if the User selects
    ''' </summary>
    ''' <param name="leapWorkbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LaunchDeleteWorkbook(ByVal leapWorkbook As LEAPWorkbook) As LEAPFunctionResult

        LaunchDeleteWorkbook = LEAPFunctionResult.Failure
        Dim oLEAPXML As XElement = Nothing

        Try
            ' The flag is set before any check, so every early exit below still resets it in the
            ' Finally block.
            Excel.ActionInProgress(True) = ExcelAutomationAction.DeleteWorkbook

            'Do the default Document properties conform to the properties for the intended action?
            If ExcelSheetAutomation.CheckWorkbookProperties(leapWorkbook) = False Then Exit Function

            Dim uiApplicationFacadeService As New UIApplicationFacadeService
            Dim oInput As New DeleteDocumentInput() With {.DocumentType = DocumentType.Workbook}
            Dim oOutput As DeleteDocumentOutput = uiApplicationFacadeService.ShowDeleteDocumentDialog(oInput)

            If oOutput Is Nothing Then
                Exit Function
            End If

            oLEAPXML = ExcelXML.GetDeleteDocumentXML(leapWorkbook, oOutput.DeleteReason)

            If IsNothing(oLEAPXML) Then
                Exit Function
            End If

            ' The workbook is marked as closing before Close runs and before it is removed from
            ' tracking.
            leapWorkbook.CloseInProgress = True

            Excel.ExcelApplication.EnableEvents = False
            Try
                ' The first argument, False, discards unsaved changes. When DoNotCloseWorkBook is
                ' set, the Excel workbook stays open but is still removed from the collection
                ' below.
                If leapWorkbook.DoNotCloseWorkBook = False Then leapWorkbook.ExcelWorkbook.Close(False, , False)

                ' The tracked entry is found by its WorkbookGUID.
                Dim WorkbookToRemove = Excel.WorkbookCollection.FirstOrDefault(Function(x) x.WorkbookGUID = leapWorkbook.WorkbookGUID)
                Excel.WorkbookCollection.Remove(WorkbookToRemove)

                ' The delete XML is written only after the workbook has been closed and untracked.
                Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oLEAPXML)
            Finally
                Excel.ExcelApplication.EnableEvents = True
            End Try

            Excel.RaiseEventRefreshLEAPToolbar()

            LaunchDeleteWorkbook = LEAPFunctionResult.Success

        Catch ex As Exception
            ' Errors are rethrown with the original exception as the inner one. The Finally block
            ' still runs, but the debug log below is skipped.
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            oLEAPXML = Nothing
            Excel.ActionInProgress(True) = ExcelAutomationAction.None
        End Try

        ' This logs Success or Failure for every path that does not throw, early exits included.
        _logger.Debug($"DeleteWorkbook: {LaunchDeleteWorkbook}")
    End Function

#End Region

End Class
