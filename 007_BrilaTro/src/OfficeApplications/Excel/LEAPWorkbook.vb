' Wraps one Excel workbook under automation control, holding its matter, document and precedent
' identifiers, time-recording stopwatches and lock settings, and drives it through open, update,
' merge, save, save-without-closing, cancel and close. Requests arrive as XElement messages
' (OpenWorkbook, UpdateWorkbook, ReplaceReferences) and replies are built by ExcelXML and written
' to the automation output file. Workbook defined names tie cells to merge fields: AddFieldName
' and DeleteLEAPNameFromRange edit their address lists, while Merge and ToggleFields fill the
' named ranges from the merge file. Each such change is mirrored into the custom XML through
' IExcelCustomXmlService using a GetLeapWorkbookInfo snapshot. Many operations set
' Excel.ActionInProgress while they run and reset it afterwards, but leave
' RequestingMoreInformation in place while a reply is awaited.
Imports System.IO
Imports System.Threading
Imports Aspose.Cells
Imports DocumentFormat.OpenXml.Packaging
Imports ElriZa.Content.Repository
Imports ElriZa.Core
Imports ElriZa.Services
Imports ElriZa.Services.Communication
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Contracts.PipeCommunication
Imports ElriZa.Services.Contracts.Requests
Imports ElriZa.Services.Contracts.Responses
Imports ElriZa.Services.DI
Imports ElriZa.Services.Interfaces
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Robin
Imports ElriZa.Robin.Facade
Imports ElriZa.Robin.ModifyPrecedent

Namespace OfficeApplications.Excel

    Public Class LEAPWorkbook
        ''' <summary>
        ''' Backing stopwatch for TimeEntry. It is started when the workbook is opened or imported
        ''' and stopped on cancel or when a new time entry is saved.
        ''' </summary>
        Private m_oTimeEntry As New Stopwatch

#Region "Properties"

        ''' <summary>
        ''' Runs alongside TimeEntry; each time it is stopped, its elapsed time is appended to
        ''' ActiveTimeFragments as a fragment and the stopwatch is reset.
        ''' </summary>
        Public Property ActiveTimeStopwatch As Stopwatch = New Stopwatch()
        Public Property ActiveTimeFragments As List(Of ActiveTimeFragment) = New List(Of ActiveTimeFragment)()

        ''' <summary>
        ''' Holds the CallBack element from the open request, copied only when the request contains
        ''' one.
        ''' </summary>
        Public Property CallBack As XElement = Nothing
        Public Property ChangeReason As String
        Public Property CloseInProgress As Boolean
        Public Property DeletedDescription As String
        Public Property DisplayValues As Boolean = True
        Public Property ExcelWorkbook As Object
        Public Property FixFields As Boolean
        Public Property ForceRenameWorkbook As Boolean = False
        ''' <summary>
        ''' Set by UpdateWorkbook from the request's Action; any value other than None makes
        ''' UpdateWorkbook protect the active sheet at the end.
        ''' </summary>
        Public Property LockType As LEAPExcelWorkbookLockTypes = LEAPExcelWorkbookLockTypes.None
        Public Property MatterGUID As Guid
        Public Property FolderId As String = String.Empty
        Public Property MergeFilePath As FileInfo
        Public Property MergeInProgress As Boolean
        Public Property Name As String
        Public Property ImportedWorkbook As Boolean
        Public Property IsPrecedent As Boolean
        ''' <summary>
        ''' Set by UpdateWorkbook only when the request carries a non-blank Protect_Password, so an
        ''' earlier password stays in place when later requests omit it.
        ''' </summary>
        Private Property ProtectionPassword As String
        ''' <summary>
        ''' Reloaded on every UpdateWorkbook (False when absent) and cleared after a successful
        ''' name-reference check, so the integrity check does not run twice in one update.
        ''' </summary>
        Private Property RunFieldCheck As Boolean
        Public Property RunNameChange As Boolean
        Public Property Origin As String

        ''' <summary>
        ''' Read-only view of m_oTimeEntry, so callers can start and stop it but cannot replace the
        ''' instance.
        ''' </summary>
        Public ReadOnly Property TimeEntry As Stopwatch
            Get
                Return m_oTimeEntry
            End Get
        End Property

        Public Property UpdateWarning As Boolean = False
        Public Property WindowHandle As IntPtr
        Public Property WorkbookGUID As Guid
        Public Property DocumentGUID As Guid
        Public Property WorkSheetChanged As Boolean
        Public Property DoNotCloseWorkBook As Boolean = False
        Public Property DateOpened As Date? = Nothing
        Public Property TimeElapsedBeforeAddedToLeap As TimeSpan = New TimeSpan()

        Public Property AutoTimeAction As AutoTimeActionType = AutoTimeActionType.Create

        Public Property IsBillable As Boolean = True
        Public Property TimeRecordedMatter As Boolean

        Private ReadOnly _tokenService As ITokenService

        Private ReadOnly _excelCustomXmlService As IExcelCustomXmlService

        ''' <summary>
        ''' Yields Nothing when the token service has no current token.
        ''' </summary>
        Public ReadOnly Property LEAPAuthToken As String
            Get
                Return _tokenService.CurrentToken?.AuthToken
            End Get
        End Property

        Public Property StaffGUID As Guid

        Public Property AdvancedActivityProperties As AutoTimeOverrides

        ''' <summary>
        ''' Measures the spacing between SaveWorkbookWithoutClosing calls; CloseWorkbook resets it.
        ''' </summary>
        Private Property TimeBetweenSaveWithoutClose As New Stopwatch

        Public Property SessionId As String

        Public Property DefaultPersonInstance As String = String.Empty

        Public Property DefaultTableOrder As String = String.Empty
        Public Property DefaultTableId As String = String.Empty
        Public Property TimeTrackerOverride As Boolean = False
        Public Property Region As String = String.Empty
        Public Property UserServer As String = String.Empty
        ''' <summary>
        ''' this property catching information about matter type Id for template state
        ''' </summary>
        ''' <remarks></remarks>
        Public Property MatterTypeId As String = String.Empty

        ''' <summary>
        ''' this property catching information about precedent state
        ''' </summary>
        ''' <remarks></remarks>
        Public Property State As String = String.Empty

        Public Property PrecedentId As String = String.Empty

        Public Property DocumentVersionId As String = String.Empty

        Public Property DocumentCreationDate As Date? = Nothing

        ''' <summary>
        ''' Builds a fresh snapshot handed to the custom XML service. MatterId becomes an empty
        ''' string for Guid.Empty, and Region and UserServer come from application and user settings
        ''' rather than from the Region and UserServer properties. DocumentCreationDate falls back
        ''' to DateOpened and then to the current time.
        ''' </summary>
        Public Function GetLeapWorkbookInfo() As ILeapWorkbookInfo
            Return New LeapWorkbookInfo With {
               .Workbook = ExcelWorkbook,
               .InternalGuid = WorkbookGUID.ToString(),
               .FirmId = My.AutomationSettings.FirmGUID.ToString,
               .MatterId = If(MatterGUID <> Guid.Empty, MatterGUID.ToString(), String.Empty),
               .SessionId = SessionId,
               .DefaultTableId = DefaultTableId,
               .DefaultTableOrder = DefaultTableOrder,
               .DefaultPersonInstance = DefaultPersonInstance,
               .Region = My.AutomationSettings.LEAPServerLocation.ToString().ToLower(),
               .UserServer = My.UserInformation.UserInformation.GetUserServerString(),
               .IsPrecedent = Me.IsPrecedent,
               .MatterTypeId = Me.MatterTypeId,
               .State = Me.State,
               .DocumentId = Me.DocumentGUID.ToString(),
               .DocumentCreationDate = If(Me.DocumentCreationDate, If(Me.DateOpened, Date.Now)),
               .PrecedentId = Me.PrecedentId,
               .DocumentVersionId = Me.DocumentVersionId,
               .Origin = Me.Origin
            }
        End Function

#End Region

        ''' <summary>
        ''' Resolves the token and custom XML services, then applies the Aspose licence on every
        ''' construction, because Aspose.Cells is used to load and save files during open.
        ''' </summary>
        Public Sub New()
            _logger = LoggerFactory.Create("LEAPWorkbook")
            ' Set the License of Aspose.Cells component because we manipulate the xml and load/save document
            _tokenService = ServiceLocator.Resolve(Of ITokenService)()
            _excelCustomXmlService = ServiceLocator.Resolve(Of IExcelCustomXmlService)()

            Dim lic As New License
            lic.SetLicense("Aspose.Total.lic")
        End Sub

        ''' <summary>
        ''' Import path: wraps a workbook already open in Excel for a matter. It assigns a new
        ''' WorkbookGUID, derives the merge file path from it, takes the name from the Excel
        ''' workbook and saves the import; any failure is rethrown wrapped in BrilaTroException.
        ''' </summary>
        Public Sub New(oWorkbook As Object, oMatterGUID As Guid)
            Me.New()

            Try
                WorkbookGUID = Guid.NewGuid
                ExcelWorkbook = oWorkbook
                ImportedWorkbook = True
                MatterGUID = oMatterGUID
                MergeFilePath = My.FilePaths.MergeFile(WorkbookGUID.ToString)
                Name = ExcelWorkbook.Name

                SaveImportedWorkbook()
            Catch ex As System.Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub

#Region "Internal"

        ''' <summary>
        ''' Attaches the active cell to the defined name sNewFieldName. If the name exists, the
        ''' cell's absolute address is appended to its comma-separated list unless the absolute or
        ''' relative form is already listed. Otherwise a new name referring to the cell is created.
        ''' Errors are logged and shown, not thrown.
        ''' </summary>
        Private Sub AddFieldName(ByVal sNewFieldName As String)
            Dim oRange As Object = Nothing
            Dim sFullAddress As New List(Of String)

            Try
                'Check to see if name includes reference to cells (SYZYGY name)
                If sNewFieldName.Contains("\") Then
                    'This is a special LEAP name. Only retrieve the name / text prior to the reference. Do not delete the reference to the name.
                    sNewFieldName = sNewFieldName.Substring(0, sNewFieldName.IndexOf("\")).TrimEnd()
                End If

                ' Only the active cell is used, not the whole selection.
                oRange = Excel.ExcelApplication.ActiveCell
                Dim SelWorksheetName As String = oRange.Worksheet.Name

                ' Sheet names containing spaces are quoted so that the addresses match the form
                ' stored in name values.
                If SelWorksheetName.Contains(" ") Then SelWorksheetName = SelWorksheetName.EncloseInSingleQuotes

                ' This full address should only refer to 1 cell.
                sFullAddress.Add(String.Format("{0}!${1}${2}", SelWorksheetName, ExcelSheetAutomation.ColumnLetter(oRange.Column), oRange.Row))
                ' Both forms are kept because a name may store either one; for a sheet Data and
                ' cell C5 the list holds "Data!$C$5" and "Data!C5".
                sFullAddress.Add(String.Format("{0}!{1}{2}", SelWorksheetName, ExcelSheetAutomation.ColumnLetter(oRange.Column), oRange.Row))

                _logger.Debug($"AddFieldName: {sNewFieldName} to {Join(sFullAddress.ToArray, " or ")}")

                ' This reference address should only refer to 1 cell.
                For iNameIndex As Integer = 1 To ExcelWorkbook.Names.Count
                    ' Names are compared case-insensitively. Substring(1) drops the leading "=",
                    ' so a value "=Data!$A$1,Data!$C$5" splits into two addresses.
                    Dim oName As Object = ExcelWorkbook.Names(iNameIndex)
                    If UCase(oName.Name) = UCase(sNewFieldName) Then
                        Dim sAddressList As List(Of String) = Split(oName.Value.ToString.Substring(1), ",").ToList

                        For Each sTempAddress As String In sFullAddress
                            If sAddressList.Contains(sTempAddress) Then
                                Return 'Name exist for this cell. No need to add reference.
                            End If
                        Next

                        ' Only the absolute form is appended, e.g. "=Data!$A$1" becomes
                        ' "=Data!$A$1,Data!$C$5".
                        sAddressList.Add(sFullAddress.First)
                        oName.Value = String.Format("={0}", Join(sAddressList.ToArray, ","))

                        Return
                    End If
                Next

                'Add new name with reference to the active cell
                ExcelWorkbook.Names.Add(Name:=sNewFieldName, RefersToLocal:=String.Format("={0}", sFullAddress.First))

            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Finally
                oRange = Nothing

            End Try
        End Sub

        ''' <summary>
        ''' Closes through the user's choice: an unchanged workbook goes straight to CancelWorkbook,
        ''' while a changed one prompts Yes/No and either saves and closes or cancels. Any other
        ''' result leaves Failure. Exceptions are rethrown wrapped in BrilaTroException.
        ''' </summary>
        Public Function CloseWorkbook(Optional bWriteFile As Boolean = True) As LEAPFunctionResult
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure
            Try
                Excel.ActionInProgress(True) = ExcelAutomationAction.CancelWorkbook
                ' Defaulting to No means an unchanged workbook is cancelled without a prompt.
                Dim oResults As MsgBoxResult = MsgBoxResult.No

                If WorkSheetChanged Then
                    oResults = PromptUserToSaveChanges(MsgBoxStyle.YesNo)
                End If

                Select Case oResults
                    Case MsgBoxResult.Yes
                        oReturnValue = SaveAndCloseWorkbook()
                    Case MsgBoxResult.No
                        oReturnValue = CancelWorkbook(bWriteFile)
                End Select

            Catch ex As System.Exception
                Throw New BrilaTroException(ex.Message, ex)

            Finally
                Excel.ActionInProgress(True) = ExcelAutomationAction.None
                ' The save-spacing stopwatch is reset whichever branch ran.
                TimeBetweenSaveWithoutClose.Reset()
            End Try

            Return oReturnValue
        End Function

        ''' <summary>
        ''' The buttons parameter is combined with an exclamation icon and the set-foreground flag
        ''' so the question appears above Excel.
        ''' </summary>
        Private Function PromptUserToSaveChanges(Optional oAvailableButtons As MsgBoxStyle = MsgBoxStyle.YesNoCancel) As MsgBoxResult
            Return MsgBox(String.Format("Save changes to '{0}' ?", Name), oAvailableButtons + MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
        End Function

        ''' <summary>
        ''' Ends the editing session without saving content. It stops the time-entry stopwatch and
        ''' records the last active-time fragment before the cancel XML is built, because that XML
        ''' is produced from this object's state. It then closes the workbook and sends the message.
        ''' When the XML cannot be built, it returns Failure without closing.
        ''' </summary>
        Public Function CancelWorkbook(Optional bWriteFile As Boolean = True) As LEAPFunctionResult
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oXML As XElement = Nothing

            Try
                Excel.ActionInProgress(True) = ExcelAutomationAction.CancelWorkbook

                'We have to stop the record of the Time Entry before we save the XML
                TimeEntry.Stop()
                _logger.Debug($"[AUTOTIME] Time Recording STOPPED: {TimeEntry.Elapsed}, Document: {Name}")

                'Add final fragment
                ActiveTimeFragments.Add(New ActiveTimeFragment(DateTime.Now, ActiveTimeStopwatch.Elapsed))
                ' Resetting here keeps the fragment from being counted again if the object stays
                ' in use.
                ActiveTimeStopwatch.Reset()

                oXML = ExcelXML.GetCancelWorkbookXML(Me)
                If IsNothing(oXML) Then Exit Try

                ' 5910 LEAP hides after exit but other Office products do not.  Therefore, added following line
                ExcelWorkbook.Saved = True '7546 added 

                ' 3767 added due to attempting to write custom part on Cancel Workbook without a Matter ID
                Dim sMatterId As String = oXML.Elements(XName.Get("MatterId", "")).Value
                ' A MatterId that is missing, unparseable or Guid.Empty turns off writing the
                ' output file; the workbook is still closed and removed from the collection.
                Dim oMatterId As Guid
                If (Not Guid.TryParse(sMatterId, oMatterId)) Or oMatterId = Guid.Empty Then
                    bWriteFile = False
                End If

                CloseWorkbookAndSendMessage(oXML, bWriteFile)
                oReturnValue = LEAPFunctionResult.Success

            Catch ex As System.Exception
                Throw New BrilaTroException(ex.Message, ex)

            Finally
                Excel.ActionInProgress(True) = ExcelAutomationAction.None

                ' Once no workbooks remain open and the application is still running, the active
                ' document for idle detection is cleared and the toolbox is brought forward.
                If Excel.ExcelApplication.Workbooks.Count = 0 And My.AutomationSettings.ApplicationRunning() Then
                    IdleDetectionServiceManager.Instance.ClearActiveDocument()
                    Tools.Toolbox.BringToFront()
                End If
            End Try

            _logger.Debug($"CancelWorkbook: {oReturnValue}")
            Return oReturnValue
        End Function

        ''' <summary>
        ''' Runs only when the last update asked for a name change (RunNameChange); otherwise it
        ''' reports Success at once. It rewrites the name references and then runs the integrity
        ''' check, passing sFields and bWriteFile through. A MoreInformationRequired or Failure
        ''' result is returned as is.
        ''' </summary>
        Public Function CheckExcelNameReference(Optional ByRef sFields As List(Of String) = Nothing, Optional bWriteFile As Boolean = True) As LEAPFunctionResult
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                If Not RunNameChange Then
                    oReturnValue = LEAPFunctionResult.Success
                    Exit Try
                End If

                Excel_mChangeFieldReference.ChangeExcelNameReference(Me)
                oReturnValue = PerformFieldIntegrityCheck(sFields, bWriteFile)

                If oReturnValue = LEAPFunctionResult.Success Then
                    RunFieldCheck = False
                End If

            Catch ex As System.Exception
                Throw New BrilaTroException(ex.Message, ex)

            End Try

            Return oReturnValue
        End Function

        ''' <summary>
        ''' Gate run before a save. A pending forced rename must succeed first. After that, a
        ''' precedent with UpdateWarning, or an existing non-precedent document when the setting
        ''' asks for a reason on save, must get a change reason from the modify dialog. Cancelling
        ''' either dialog returns Failure, and the caller then abandons the save.
        ''' </summary>
        Private Function CheckPrecedentNeedsFurtherValidation() As LEAPFunctionResult
            Dim oResults As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                If ForceRenameWorkbook Then

                    Select Case ExcelInterfaceToUI.LaunchRenameWorkbook(Me)
                        Case LEAPFunctionResult.Success
                            ' The flag is cleared only after a successful rename, so a cancelled
                            ' rename is asked for again on the next save.
                            ForceRenameWorkbook = False
                        Case Else
                            Exit Try
                    End Select
                End If

                If (IsPrecedent AndAlso UpdateWarning) _
                    OrElse (Not IsPrecedent AndAlso My.ExcelSettings.PromptForReasonOnDocumentSave AndAlso Origin = "Existing") Then

                    Dim _uiApplicationFacadeService As UIApplicationFacadeService = New UIApplicationFacadeService()

                    Dim oinput As ModifyPrecedentInput = New ModifyPrecedentInput()
                    oinput.UpdateWarning = True
                    oinput.WindowTitle = My.AutomationSettings.ApplicationName
                    oinput.IsPrecedent = IsPrecedent
                    Dim oOutput As ModifyPrecedentOutput = _uiApplicationFacadeService.ShowModifyPrecedentDialog(oinput)
                    ' A Nothing result means the dialog was dismissed, so ChangeReason keeps its
                    ' previous value.
                    If oOutput Is Nothing Then Exit Try

                    ChangeReason = oOutput.ChangeReason
                End If

                oResults = LEAPFunctionResult.Success
            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try

            _logger.Debug($"CheckPrecedentNeedsFurtherValidation: {oResults.ToString()}")
            Return oResults
        End Function

        ''' <summary>
        ''' CloseInProgress is set before the close so that AutomationWorkbookClose skips its own
        ''' handling. Events are disabled so that closing does not run the workbook's event
        ''' handlers. The entry is removed from the shared collection by WorkbookGUID even when
        ''' DoNotCloseWorkBook keeps Excel's workbook open.
        ''' </summary>
        Private Sub CloseWorkbookAndSendMessage(oXML As XElement, Optional bWriteFile As Boolean = True)
            CloseInProgress = True
            Excel.ExcelApplication.EnableEvents = False

            If Not DoNotCloseWorkBook Then
                ' Arguments are SaveChanges False and RouteWorkbook False, so content changes are
                ' discarded.
                ExcelWorkbook.Close(False, , False)
            End If

            Dim oLEAPWorkbook = Excel.WorkbookCollection.FirstOrDefault(Function(x) x.WorkbookGUID = Me.WorkbookGUID)
            Excel.WorkbookCollection.Remove(oLEAPWorkbook)

            If bWriteFile Then
                Tools.XML.XML.SaveXML(My.FilePaths.AutomationOutputFileNamePath.FullName, oXML)
            End If

            Excel.ExcelApplication.EnableEvents = True
            Excel.RaiseEventRefreshLEAPToolbar()
        End Sub

        ''' <summary>
        ''' Removes the names covering the selected cells and puts each cell's merge-file value into
        ''' it as plain text, then removes the matching fields from the custom XML.
        ''' </summary>
        Public Sub ConvertFieldsToText() ' In FieldsSubs module
            DeleteLEAPNameFromRange(ExcelAutomationAction.ConvertFieldsToText, False)

            Dim lpLeapWorkbookInfo As LeapWorkbookInfo = GetLeapWorkbookInfo()
            _excelCustomXmlService.DeleteFields(lpLeapWorkbookInfo, False, False)
        End Sub

        ''' <summary>
        ''' Removes the names covering the selected cells and clears those cells, then removes the
        ''' matching fields from the custom XML.
        ''' </summary>
        Public Sub DeleteFields() ' In FieldsSubs module
            DeleteLEAPNameFromRange(ExcelAutomationAction.DeleteFields, True)

            Dim lpLeapWorkbookInfo As LeapWorkbookInfo = GetLeapWorkbookInfo()
            _excelCustomXmlService.DeleteFields(lpLeapWorkbookInfo, False, True)
        End Sub

        ''' <summary>
        ''' Description: Delete the LEAP Name in the Active Cell
        ''' </summary>
        ''' <param name="oActionInProgress"></param>
        ''' <param name="bClearCellValue"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function DeleteLEAPNameFromRange(ByVal oActionInProgress As ExcelAutomationAction, bClearCellValue As Boolean) As LEAPFunctionResult
            ' Walks every cell of the selection and every defined name, dropping each address that
            ' points at that cell. A name whose list becomes empty is deleted; otherwise its value
            ' is rewritten when the list changed. Returns Failure when the workbook properties
            ' check fails or an exception occurs.
            Dim oReturnValue = LEAPFunctionResult.Failure
            Dim oSelection As Object = Nothing
            Dim bConvertFieldsToText As Boolean = False

            Try
                If Not ExcelSheetAutomation.CheckWorkbookProperties(Me) Then Exit Try

                bConvertFieldsToText = (oActionInProgress = ExcelAutomationAction.ConvertFieldsToText)

                ' UpdateWorkbook already owns the action flag during an update, so it is neither
                ' set here nor reset in the Finally.
                If oActionInProgress <> ExcelAutomationAction.UpdateWorkbook Then
                    Excel.ActionInProgress(True) = oActionInProgress
                End If

                oSelection = Excel.ExcelApplication.Selection

                ' Loop thru all the cells in the Selection object
                For iRow As Integer = 1 To oSelection.Rows.Count
                    For iCol As Integer = 1 To oSelection.Columns.Count
                        'Loop thru all of the Names in the workbook
                        For iNameIndex As Integer = ExcelWorkbook.Names.Count To 1 Step -1
                            Dim oNameObject = ExcelWorkbook.Names(iNameIndex)
                            Dim sNameToDelete As String = oNameObject.Name
                            Dim sList As String = oNameObject.Value
                            ' Drops the leading "=" and splits, e.g. "=Data!$C$5,Data!C7" gives
                            ' two addresses.
                            Dim sAddressList As List(Of String) = Split(sList.ToString.Substring(1), ",").ToList

                            ' Addresses are visited backwards so that RemoveAt does not skip the
                            ' following entry.
                            For iAddressIndex As Integer = sAddressList.Count - 1 To 0 Step -1
                                Dim sAddress As String = sAddressList(iAddressIndex)
                                Dim oCell As Object = oSelection.Cells(iRow, iCol)
                                Dim sWorksheetName As String = oCell.Worksheet.Name

                                If sWorksheetName.Contains(" ") Then sWorksheetName = sWorksheetName.EncloseInSingleQuotes

                                'In case the Name was defined with different case. (For example: "Leap!$A$1" instead of "LEAP!$A$1")
                                Dim sFullAddress As String = $"{sWorksheetName}!{oCell.Address}"

                                'In case the Name was defined with or without fix row problem.
                                ' If the name is not defined fixed row and it has only one row, the oNameObject.Address will replace "$17:$17" with "17:17". Before sub replacement, we have to switch the sWorkSheet.Address back to "$17:$17" to make sure they are identical when we do the comparison.
                                Dim oAddressFix As String = $"{sWorksheetName}!{oCell.Address.ToString.Replace("$", "")}"

                                ' A cell C5 on sheet Data matches either "Data!$C$5" or "Data!C5",
                                ' compared case-insensitively.
                                If UCase(sAddress) = UCase(sFullAddress) Or UCase(sAddress) = UCase(oAddressFix) Then
                                    If bClearCellValue Then
                                        oCell.ClearContents
                                    End If

                                    If bConvertFieldsToText Then
                                        ' Reads the merge file for each matched cell; an unknown
                                        ' field writes "*** Unknown ***".
                                        oCell.Value = GetMergeFieldValue(sNameToDelete)
                                    End If

                                    WorkSheetChanged = True
                                    sAddressList.RemoveAt(iAddressIndex)

                                    'If list is empty, delete the name
                                    If sAddressList.Count = 0 Then
                                        oNameObject.Delete()
                                    End If

                                End If
                            Next

                            If sAddressList.Count > 0 Then
                                Dim newValue = $"={Join(sAddressList.ToArray, ",")}"

                                ' Writes back only when the list actually changed, compared
                                ' case-insensitively, so untouched names are not reassigned.
                                If UCase(sList) <> UCase(newValue) Then
                                    oNameObject.Value = newValue
                                End If

                            End If
                        Next
                    Next
                Next

                oReturnValue = LEAPFunctionResult.Success
            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Finally
                oSelection = Nothing

                If Not Excel.ActionInProgress(True) = ExcelAutomationAction.UpdateWorkbook Then
                    Excel.ActionInProgress(True) = ExcelAutomationAction.None
                End If
            End Try

            _logger.Debug($"DeleteLEAPNameFromRange: {oReturnValue}")
            Return oReturnValue
        End Function

        ''' <summary>
        ''' Delegates to the delete dialog, which receives this workbook.
        ''' </summary>
        Public Function DeleteWorkbook() As LEAPFunctionResult
            Return ExcelInterfaceToUI.LaunchDeleteWorkbook(Me)
        End Function

        ''' <summary>
        ''' Delegates to the rename dialog; CheckPrecedentNeedsFurtherValidation calls the same
        ''' dialog when a rename is forced.
        ''' </summary>
        Public Function RenameWorkbook() As LEAPFunctionResult
            Return ExcelInterfaceToUI.LaunchRenameWorkbook(Me)
        End Function

        ''' <summary>
        ''' The worker fills bNameFix with names needing attention. If it reports Success, nothing
        ''' more happens. Otherwise the check-new-fields XML is written to the output file, or when
        ''' bWriteFile is False the list is returned through sFields. The method then sets FixFields
        ''' and RequestingMoreInformation and returns MoreInformationRequired. A failed XML build or
        ''' an exception gives Failure.
        ''' </summary>
        Public Function PerformFieldIntegrityCheck(Optional ByRef sFields As List(Of String) = Nothing, Optional bWriteFile As Boolean = True) As LEAPFunctionResult
            'Added passing of sFields. This was added so the XML is formed into a Private variable and not written to a file
            Dim bNameFix As New List(Of String)
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oXML As XElement = Nothing

            Try
                Dim oResults = ExcelIntegrityCheck.FieldIntegrityCheckWorker(Me, bNameFix)

                If oResults = LEAPFunctionResult.Success Then
                    oReturnValue = LEAPFunctionResult.Success
                    Exit Try
                End If

                oXML = ExcelXML.GetCheckNewFieldsXML(Me, bNameFix)
                If IsNothing(oXML) Then Exit Try

                If bWriteFile Then
                    Tools.XML.XML.SaveXML(My.FilePaths.AutomationOutputFileNamePath.FullName, oXML)
                Else
                    sFields = bNameFix
                End If

                FixFields = True
                Excel.ActionInProgress(True) = ExcelAutomationAction.RequestingMoreInformation
                ' The RequestingMoreInformation state set just above survives UpdateWorkbook's
                ' Finally, which clears the action only in other states.
                oReturnValue = LEAPFunctionResult.MoreInformationRequired

            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return oReturnValue
        End Function

        ''' <summary>
        ''' Fills every named range that has a matching field in the merge file with that field's
        ''' first value, then updates the custom XML to the new cell values. Fields with no matching
        ''' name are skipped. MergeInProgress is true only while this runs, and errors are logged
        ''' and shown.
        ''' </summary>
        Public Sub Merge() ' in MergeSubs module
            Dim oMergeFile As DorvoVio = Nothing

            Try
                MergeInProgress = True
                Call Global_mMiscellaneous.FixMergeFile(MergeFilePath.FullName)
                oMergeFile = New DorvoVio(MergeFilePath.FullName)

                For Each Field In oMergeFile.Fields
                    Dim oName = GetNameObject(Field.FieldName)
                    If oName IsNot Nothing Then
                        ExcelSheetAutomation.InsertDataIntoRange(oName, Field.FieldValues(0))
                    End If
                Next

                'Once the merge is done, let the custom Xml content sync up with the cell values
                Dim lpLeapWorkbookInfo As LeapWorkbookInfo = GetLeapWorkbookInfo()
                _excelCustomXmlService.UpdateFields(lpLeapWorkbookInfo)
            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            Finally
                oMergeFile = Nothing
                MergeInProgress = False

            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing when the workbook has no such name; the lookup's exception is swallowed
        ''' for that purpose.
        ''' </summary>
        Private Function GetNameObject(ByVal fieldName As String) As Object
            Dim result As Object = Nothing

            Try
                result = ExcelWorkbook.Names(fieldName)
            Catch
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Creates a new watcher over the current ExcelWorkbook. It is recreated after open because
        ''' the workbook object changes; save paths create it when it is missing.
        ''' </summary>
        Public Sub InitWorksheetNameChangedService()
            Me._worksheetNameChangedService = New ExcelWorksheetNameChangedService(Me.ExcelWorkbook)
        End Sub

        ''' <summary>
        ''' WithEvents lets the handler at the end of the class receive sheet rename notifications.
        ''' </summary>
        Private WithEvents _worksheetNameChangedService As ExcelWorksheetNameChangedService

        ''' <summary>
        ''' Opens a workbook described by the open request. It waits for the file, copies the
        ''' request values into properties and converts .xlm and legacy formats. It updates the
        ''' custom XML through the Open XML SDK and then opens the file in Excel. After that it tags
        ''' the workbook, registers it and starts time recording. Errors are logged and shown, and
        ''' on failure an opened workbook is closed unsaved.
        ''' </summary>
        Public Function OpenWorkbook(ByVal oXML As XElement) As LEAPFunctionResult ' In Workbook module
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                Excel.StatusBarText = "Waiting for Workbook to become available"

                Dim sFullPath As String = oXML.Elements(XName.Get("Document_Path", "")).Value

                ' Wait for the file to write to disk in the event of a lengthy save
                Dim fileExists = Tools.FileSystem.FileSystem.WaitForFileToBeWrittenToDisk(sFullPath)

                If Not fileExists Then
                    ' Without the file nothing else is read; the exception goes to the Catch,
                    ' which returns Failure.
                    Throw New FileNotFoundException($"The workbook does not exist ({sFullPath})")
                End If

                Excel.ActionInProgress(True) = ExcelAutomationAction.Open

                IsPrecedent = Tools.XML.XML.ReturnValueFromNode(oXML, "Precedent").ToBoolean
                ForceRenameWorkbook = Tools.XML.XML.ReturnValueFromNode(oXML, "ForceRename").ToBoolean
                MatterGUID = Tools.XML.XML.ReturnValueFromNode(oXML, "MatterId").ToGUID
                UpdateWarning = Tools.XML.XML.ReturnValueFromNode(oXML, "Update_Warning").ToBoolean
                WorkbookGUID = Tools.XML.XML.ReturnValueFromNode(oXML, "Code_Document").ToGUID
                DocumentGUID = Tools.XML.XML.ReturnValueFromNode(oXML, "DocumentId").ToGUID
                Origin = Tools.XML.XML.ReturnValueFromNode(oXML, "Origin")
                TimeRecordedMatter = Tools.XML.XML.ReturnValueFromNode(oXML, "TimeRecordedMatter").ToBoolean()
                StaffGUID = Tools.XML.XML.ReturnValueFromNode(oXML, "StaffGuid").ToGUID()
                SessionId = Tools.XML.XML.ReturnValueFromNode(oXML, "JS_SessionId")
                Name = Tools.XML.XML.ReturnValueFromNode(oXML, "Name")
                Me.Region = Tools.XML.XML.ReturnValueFromNode(oXML, "Region")
                Me.UserServer = Tools.XML.XML.ReturnValueFromNode(oXML, "UserServer")
                Me.MatterTypeId = Tools.XML.XML.ReturnValueFromNode(oXML, "MatterTypeId")
                Me.State = Tools.XML.XML.ReturnValueFromNode(oXML, "State")
                Me.PrecedentId = Tools.XML.XML.ReturnValueFromNode(oXML, "PrecedentId")
                Me.DocumentVersionId = Tools.XML.XML.ReturnValueFromNode(oXML, "DocumentVersionId")
                _tokenService.UpdateCurrentToken(Tools.XML.XML.ReturnValueFromNode(oXML, "AuthCode"), Tools.XML.XML.ReturnValueFromNode(oXML, "AuthCodeVerifier"))
                Dim creationDateString = Tools.XML.XML.ReturnValueFromNode(oXML, "DocumentCreationDate")
                ' An unparseable date leaves DocumentCreationDate unchanged rather than failing
                ' the open.
                If Not String.IsNullOrWhiteSpace(creationDateString) Then
                    Dim d As DateTime
                    If DateTime.TryParse(creationDateString, d) Then
                        Me.DocumentCreationDate = d
                    End If
                End If
                ' Until the workbook opens, DateOpened falls back to the creation date; it is
                ' replaced by the current time once Excel has opened the file.
                If Not Me.DateOpened.HasValue Then
                    If Me.DocumentCreationDate.HasValue Then
                        Me.DateOpened = Me.DocumentCreationDate
                    End If
                End If
                Dim defaultTableXml As String = Tools.XML.XML.ReturnValueFromNode(oXML, "DefaultTable")
                ' Expects id;order[;person]. For example "abc;2" sets DefaultTableId abc and
                ' DefaultTableOrder 2 and leaves DefaultPersonInstance as it was. Values without a
                ' semicolon are ignored.
                If Not String.IsNullOrWhiteSpace(defaultTableXml) AndAlso defaultTableXml.Contains(";") Then
                    Dim value = defaultTableXml.Split(";"c)
                    DefaultTableId = value(0)
                    DefaultTableOrder = value(1)
                    ' jgap-340
                    If value.Length >= 3 Then
                        DefaultPersonInstance = value(2)
                    End If
                End If
                ' Precedents are never billable, whatever Billable says.
                If IsPrecedent Then
                    IsBillable = False
                Else
                    IsBillable = Tools.XML.XML.ReturnValueFromNode(oXML, "Billable").ToBoolean()
                End If
                TimeTrackerOverride = Tools.XML.XML.ReturnValueFromNode(oXML, "TimeTrackerOverride").ToBoolean()

                ' An existing document starts as View; the save paths promote View to Modify.
                If Origin = "Existing" Then
                    AutoTimeAction = AutoTimeActionType.View
                Else
                    AutoTimeAction = AutoTimeActionType.Create
                End If

                If Not IsNothing(oXML.Elements(XName.Get("CallBack", "")).FirstOrDefault) Then
                    CallBack = oXML.Elements(XName.Get("CallBack", "")).FirstOrDefault
                End If

                Dim sExtension = Path.GetExtension(sFullPath)
                ' The converted copy is written beside the original, and sFullPath moves to it, so
                ' all later steps open the converted file.
                If ".xlm".Equals(sExtension, StringComparison.InvariantCultureIgnoreCase) Then
                    Rem Convert .xlm to .xmls
                    Dim asposeWorkbook = New Aspose.Cells.Workbook(sFullPath)
                    sFullPath = Path.ChangeExtension(sFullPath, "xlsm")
                    asposeWorkbook.Save(sFullPath, SaveFormat.Xlsm)
                ElseIf ExcelDeclarations.EXCEL_LEGACY_FILE_EXTENSIONS.Any(Function(fileExt) fileExt.Equals(sExtension, StringComparison.InvariantCultureIgnoreCase)) Then
                    Rem convert xls to xlsx
                    Dim asposeWorkbook = New Aspose.Cells.Workbook(sFullPath)
                    sFullPath = Path.ChangeExtension(sFullPath, "xlsx")
                    asposeWorkbook.Save(sFullPath, SaveFormat.Xlsx)
                End If
                ' When a password is given, the file is resaved without it so that the Open XML
                ' SDK can open the package, and the password is applied again after the custom XML
                ' update.
                Dim sPassword As String = AskPasswordIfDocumentEncrypted(sFullPath)
                If Not String.IsNullOrWhiteSpace(sPassword) Then

                    Dim options = New Aspose.Cells.LoadOptions With {.Password = sPassword}
                    ' Drop Password in xlsx
                    Dim asposeWorkbook = New Aspose.Cells.Workbook(sFullPath, options)
                    asposeWorkbook.Settings.Password = String.Empty
                    asposeWorkbook.Save(sFullPath)

                End If
                ' A failure while updating custom XML is shown but does not stop the workbook from
                ' opening.
                Try
                    Using oSpreadsheetDocument = SpreadsheetDocument.Open(sFullPath, True)
                        Dim dataStore As IDataStore = New SpreadsheetDocumentDataStore(oSpreadsheetDocument)
                        _excelCustomXmlService.UpdateTalveRexumentData(GetLeapWorkbookInfo(), dataStore, False, False)
                    End Using
                Catch ex As Exception
                    _logger.Error(ex)
                    ErrorHandlerUtils.ShowUnexpectedError(ex)
                End Try
                ' Write Password in xlsm
                If Not String.IsNullOrWhiteSpace(sPassword) Then

                    Dim asposeWorkbook = New Aspose.Cells.Workbook(sFullPath)
                    asposeWorkbook.Settings.Password = sPassword
                    asposeWorkbook.Save(sFullPath)

                End If
                ' Excel receives the password from the prompt, matching the password reapplied to
                ' the file above.
                ExcelWorkbook = Excel.ExcelApplication.Workbooks.Open(sFullPath, Password:=sPassword)

                If IsNothing(ExcelWorkbook) Then
                    Throw New BrilaTroException("Workbook object is Nothing")
                End If

                DateOpened = DateTime.Now
                InitWorksheetNameChangedService()

                ' The GUID is stored under the defined name LEAPUniqueCode with Visible set to
                ' False; CanWeToggleThisField keeps this name out of ToggleFields.
                ExcelWorkbook.Names.Add("LEAPUniqueCode", WorkbookGUID.ToString, False)

                WindowHandle = Tools.WindowsAPI.GetForegroundWindow()
                Excel.WorkbookCollection.Add(Me)
                Dim ofullname As String = ExcelWorkbook.FullName
                ' If the file was already tracked as an untracked document, its timer is stopped
                ' and its elapsed time carried into TimeElapsedBeforeAddedToLeap. Its final
                ' fragment is recorded, and the record is removed so the time is not counted
                ' twice.
                Dim nonTalveRexument = NonTalveRexumentService.Instance.GetNonTalveRexument(ofullname)
                If Not nonTalveRexument Is Nothing Then
                    nonTalveRexument.TimeEntry.Stop()
                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Non LEAP Document Time Recording STOPPED: {nonTalveRexument.TimeEntry.Elapsed}, Document: {ofullname}")
                    'store time non LEAP doc was open before file was opened in leap to 
                    'pass to AutoTime for time recording at end of first leap activity
                    TimeElapsedBeforeAddedToLeap = nonTalveRexument.TimeEntry.Elapsed
                    'Add final fragment
                    nonTalveRexument.ActiveTimeFragments.Add(New ActiveTimeFragment(DateTime.Now, nonTalveRexument.ActiveTimeStopwatch.Elapsed))
                    nonTalveRexument.ActiveTimeStopwatch.Reset()
                    NonTalveRexumentService.Instance.Remove(ofullname)
                End If

                ' While the computer is locked, both stopwatches stay stopped and time recording
                ' is left to start on unlock.
                If TimeTracking.IsComputerLocked Then
                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff}[AUTOTIME] Computer is LOCKED, do not start time recording: {TimeEntry.Elapsed}, Document: {Name}")
                    TimeTracking.ManualActivateOnComputerUnlock = True
                    IdleDetectionServiceManager.Instance.ClearActiveDocument()
                Else
                    IdleDetectionServiceManager.Instance.SetActiveDocument(True, Me, ofullname)
                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff}[AUTOTIME] Time Recording STARTED: {TimeEntry.Elapsed}, Document: {Name}")
                    TimeEntry.Start()
                    ActiveTimeStopwatch.Start()
                End If

                Excel.RaiseEventUpdateTeamsTabVisibility(Tools.XML.XML.ReturnValueFromNode(oXML, "MicrosoftTeamsEnabled").ToBoolean())
                oReturnValue = LEAPFunctionResult.Success

            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            Finally

                ' Only the Excel workbook is closed here; state already copied into properties is
                ' left as is.
                If oReturnValue = LEAPFunctionResult.Failure AndAlso Not IsNothing(ExcelWorkbook) Then
                    ExcelWorkbook.Close(SaveChanges:=False)
                End If
                Excel.ActionInProgress(True) = ExcelAutomationAction.None
            End Try

            _logger.Debug($"Open: {oReturnValue}")
            Return oReturnValue
        End Function

        ''' <summary>
        ''' Applies an update request. It sets the lock type, merge file, name, password and the
        ''' check flags. Then it runs the name-reference check, optionally moves the active cell to
        ''' a new field name, optionally runs the integrity check, merges values, produces the bulk
        ''' upload workbook and protects the sheet when locked. A MoreInformationRequired result
        ''' ends the update early and is returned to the caller.
        ''' </summary>
        Public Function UpdateWorkbook(oXML As XElement) As LEAPFunctionResult
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                Excel.ActionInProgress(True) = ExcelAutomationAction.UpdateWorkbook

                ' Unlisted actions leave LockType as it was.
                Select Case Tools.Toolbox.ReturnEnum(GetType(ElriZaActions), oXML.Elements(XName.Get("Action", "")).Value)
                    Case ElriZaActions.EditDocument
                        LockType = LEAPExcelWorkbookLockTypes.LockedForEditing

                    Case ElriZaActions.ViewDocument
                        LockType = LEAPExcelWorkbookLockTypes.ViewDocument

                    Case ElriZaActions.DeleteDocument
                        LockType = LEAPExcelWorkbookLockTypes.DeletedDocument
                        DeletedDescription = oXML.Elements(XName.Get("Deleted_Description", "")).Value
                End Select

                ' A missing Merge_File_Path element makes FileInfo throw, so the update ends in
                ' Failure.
                MergeFilePath = New FileInfo(oXML.Elements(XName.Get("Merge_File_Path", "")).Value)

                If Not String.IsNullOrWhiteSpace(oXML.Elements(XName.Get("Name", "")).Value) Then
                    Name = oXML.Elements(XName.Get("Name", "")).Value
                End If

                If Not String.IsNullOrWhiteSpace(oXML.Elements(XName.Get("Protect_Password", "")).Value) Then
                    ProtectionPassword = oXML.Elements(XName.Get("Protect_Password", "")).Value
                End If

                ' A missing element yields Nothing, so both check flags default to False for every
                ' request that omits them.
                If Not String.IsNullOrWhiteSpace(oXML.Elements(XName.Get("Run_Field_Check", "")).Value) Then
                    RunFieldCheck = oXML.Elements(XName.Get("Run_Field_Check", "")).Value.ToBoolean
                Else
                    RunFieldCheck = False
                End If

                If Not String.IsNullOrWhiteSpace(oXML.Elements(XName.Get("Run_Name_Change", "")).Value) Then
                    RunNameChange = oXML.Elements(XName.Get("Run_Name_Change", "")).Value.ToBoolean
                Else
                    RunNameChange = False
                End If

                If Not MergeFilePath.Exists Then
                    Throw New FileNotFoundException($"Unable to locate the data source for this Workbook({MergeFilePath.FullName})")
                End If

                oReturnValue = CheckExcelNameReference()

                If oReturnValue <> LEAPFunctionResult.Success Then Exit Try

                ' Before the new name is added, existing names on the selection are removed and
                ' those cells cleared, so a cell belongs to only one field.
                If oXML.Elements(XName.Get("Insert_Field_Name", "")).Value <> String.Empty Then
                    If DeleteLEAPNameFromRange(ExcelAutomationAction.UpdateWorkbook, True) <> LEAPFunctionResult.Success Then Exit Try
                    AddFieldName(oXML.Elements(XName.Get("Insert_Field_Name", "")).Value)
                End If

                If RunFieldCheck Then
                    oReturnValue = PerformFieldIntegrityCheck()
                    If oReturnValue <> LEAPFunctionResult.Success Then Exit Try
                End If

                ' Merging runs after the name changes so that the new or moved field receives its
                ' value.
                Call Merge()

                LegalAidBulkUpload.ProduceLegalAidBulkUploadWorbook(oXML, Me)

                If LockType <> LEAPExcelWorkbookLockTypes.None Then
                    Call Protect()
                End If

                oReturnValue = LEAPFunctionResult.Success

            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            Finally
                ' A pending request for more information must outlive this call; any other action
                ' is cleared.
                If Excel.ActionInProgress(True) <> ExcelAutomationAction.RequestingMoreInformation Then
                    Excel.ActionInProgress(True) = ExcelAutomationAction.None
                End If
            End Try
            _logger.Debug($"Update: {oReturnValue}")
            Return oReturnValue
        End Function

        ''' <summary>
        ''' Protects only the active sheet, with drawing objects, contents and scenarios locked. It
        ''' does nothing when no password was supplied.
        ''' </summary>
        Public Sub Protect()
            Try
                If String.IsNullOrWhiteSpace(ProtectionPassword) Then Exit Sub
                ExcelWorkbook.ActiveSheet.Protect(ProtectionPassword, True, True, True)
            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try
        End Sub

        ''' <summary>
        ''' Parses the replacement request and builds the reply XML. It then either updates the
        ''' default table settings or rewrites references in the workbook, waiting for the async
        ''' call to finish. The workbook is marked changed, and a rename is forced for the next
        ''' save.
        ''' </summary>
        Public Sub ReplaceReferences(replaceReferenceXml As XElement)
            Dim oXML As XElement = Nothing

            Try

                If Not ExcelSheetAutomation.CheckWorkbookProperties(Me) Then Exit Sub
                Excel.ActionInProgress(True) = ExcelAutomationAction.ReplaceReferences
                Dim replaceService As IReplaceReferenceService = ServiceLocator.Resolve(Of IReplaceReferenceService)()
                Dim replaceInfo As ReplaceReferenceInfo = replaceService.ParseReplacementXml(replaceReferenceXml)
                oXML = ExcelXML.GetReplaceReferencesXML(Me, replaceReferenceXml)

                If IsNothing(oXML) Then Exit Sub

                Dim sValueWithoutReferences As String = "-3"
                ' When the current table id equals this sentinel, only the table id and order are
                ' replaced and the workbook content is not touched.
                If replaceInfo.CurrentTableId = sValueWithoutReferences Then
                    ' Replace in the column lettering related to table order and the table id
                    DefaultTableId = replaceInfo.NewTableId
                    DefaultTableOrder = replaceInfo.NewFileOrder
                Else
                    Dim dataStore As IDataStore = New WordDocumentDataStore(ExcelWorkbook)
                    replaceService.ExcelReplaceReferences(dataStore, Me.LEAPAuthToken, replaceInfo).Wait()
                End If

                WorkSheetChanged = True
                Tools.XML.XML.SaveXML(My.FilePaths.AutomationOutputFileNamePath.FullName, oXML)
                Excel.RaiseEventRequestSent(ExcelAutomationAction.ReplaceReferences)
                ' The next save will open the rename dialog through
                ' CheckPrecedentNeedsFurtherValidation.
                ForceRenameWorkbook = True
                Excel.ActionInProgress(True) = ExcelAutomationAction.RequestingMoreInformation

            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try
        End Sub

        ''' <summary>
        ''' Saves to disk and then closes through CancelWorkbook, which stops time recording, sends
        ''' the cancel message and removes the workbook from the collection. Validation or XML
        ''' failure leaves the workbook open and returns Failure. Exceptions are rethrown wrapped in
        ''' BrilaTroException.
        ''' </summary>
        Public Function SaveAndCloseWorkbook() As LEAPFunctionResult
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oXML As XElement = Nothing

            Try
                If Not ExcelSheetAutomation.CheckWorkbookProperties(Me) Then Exit Try

                If _worksheetNameChangedService Is Nothing Then
                    InitWorksheetNameChangedService()
                End If
                ' Pending sheet renames are detected before the save so that the custom XML
                ' references are updated first.
                _worksheetNameChangedService.DetectSheetNameChange(3)

                Dim oResults = CheckPrecedentNeedsFurtherValidation()
                If oResults <> LEAPFunctionResult.Success Then
                    Exit Try
                End If

                Excel.ActionInProgress(True) = ExcelAutomationAction.SaveWorkbookAndClose

                ' If the names are currently showing in cells, ToggleFields switches back to
                ' merged values so that the file is saved with data rather than placeholders.
                If Not DisplayValues Then ToggleFields()

                ' Events are off only around Save so that the workbook's own save handlers do not
                ' run.
                Excel.ExcelApplication.EnableEvents = False
                ExcelWorkbook.Save()
                Excel.ExcelApplication.EnableEvents = True

                If AutoTimeAction = AutoTimeActionType.View Then
                    AutoTimeAction = AutoTimeActionType.Modify
                End If

                oXML = ExcelXML.GetSaveAndCloseWorkbookXML(Me)
                If IsNothing(oXML) Then Exit Try

                Tools.XML.XML.SaveXML(My.FilePaths.AutomationOutputFileNamePath.FullName, oXML)
                ' Success depends on CancelWorkbook; that method's failure becomes this method's
                ' result.
                oReturnValue = CancelWorkbook()

            Catch ex As System.Exception
                Throw New BrilaTroException(ex.Message, ex)

            Finally
                oXML = Nothing
                Excel.ActionInProgress(True) = ExcelAutomationAction.None
            End Try
            _logger.Debug($"SaveAndCloseWorkbook: {oReturnValue}")
            Return oReturnValue
        End Function

        ''' <summary>
        ''' Stores an imported workbook under OfficeDocuments with a sanitised name, with .xlsx
        ''' added when there is no extension and a numbered suffix from ConstructFileName. It
        ''' creates the data source, runs the integrity check and merge, adds the GUID name and
        ''' saves. It then registers the workbook and starts both stopwatches. Any failure is
        ''' rethrown wrapped in BrilaTroException.
        ''' </summary>
        Private Sub SaveImportedWorkbook()
            Dim oTempFileName As FileInfo = Nothing
            Dim saveMeName As String = ""

            Try

                saveMeName = Tools.FileSystem.FileSystem.RemoveInvalidCharsFromFilename(Name, "_"c)

                'make sure we do have an ext
                If Path.GetExtension(saveMeName) = "" Then
                    saveMeName = saveMeName & ".xlsx"
                End If

                oTempFileName = New FileInfo(Tools.FileSystem.FileSystem.ConstructFileName(My.DirectoryPaths.OfficeDocuments.FullName, Path.GetFileNameWithoutExtension(saveMeName), Path.GetExtension(saveMeName), Tools.FileSystem.FileSystem.FileNameSuffix.Number))
                WindowHandle = Tools.WindowsAPI.GetForegroundWindow()
                Call ExcelMiscellaneous.CreateDataSourceFile(Me)

                Dim dFields As List(Of String) = Nothing
                ' The check result is not used, and dFields stays Nothing because the XML is
                ' written to the output file.
                Call PerformFieldIntegrityCheck(dFields)
                Call Merge()

                ' The GUID name is added before SaveAs so that the stored file carries it.
                ExcelWorkbook.Names.Add("LEAPUniqueCode", WorkbookGUID.ToString, False)
                ExcelWorkbook.SaveAs(oTempFileName.FullName)
                Excel.WorkbookCollection.Add(Me)
                GetElapsedTimeBeforeImported()
                m_oTimeEntry.Start()
                'also start time in Uber Activity
                ActiveTimeStopwatch.Start()
            Catch ex As System.Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Takes over the timing of a previously tracked untracked document with the workbook's
        ''' current FullName. It copies its elapsed time, open date and active-time fragments, sets
        ''' the action to Create and removes the record. When none is found, it only logs.
        ''' </summary>
        Private Sub GetElapsedTimeBeforeImported()
            Dim sFullname As String = ExcelWorkbook.FullName
            Dim oDocument = NonTalveRexumentService.Instance.GetNonTalveRexument(sFullname)

            If oDocument IsNot Nothing Then
                'store time non LEAP  document was open before file was opened in leap to 
                'pass to AutoTime for time recording at end of first leap activity
                TimeElapsedBeforeAddedToLeap = oDocument.TimeEntry.Elapsed
                DateOpened = oDocument.DateOpened
                ActiveTimeFragments = oDocument.ActiveTimeFragments
                AutoTimeAction = AutoTimeActionType.Create

                NonTalveRexumentService.Instance.Remove(sFullname)
                _logger.ForContext("DocumentName", Name).
                         ForContext("DateOpened", DateOpened).
                         ForContext("TimeElapsedBeforeAddedToLEAP", TimeElapsedBeforeAddedToLeap).
                         Debug("Retrieved Non LEAP Document")
            Else
                _logger.ForContext("DocumentName", Name).
                        Debug("Failed to retrieve Non LEAP document")
            End If
        End Sub

        ''' <summary>
        ''' Saves in place and also writes a copy with a GUID file name and the same extension in
        ''' the same folder; the reply XML refers to that copy. Validation or XML failure returns
        ''' Failure, and exceptions are rethrown wrapped in BrilaTroException. The Finally turns
        ''' events and screen updating back on even after an error.
        ''' </summary>
        Public Function SaveWorkbookWithoutClosing() As LEAPFunctionResult
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oXML As XElement = Nothing
            Dim oSaveCopyAsFile As FileInfo = Nothing
            Dim oCurrentFile As FileInfo = Nothing

            Try
                If Not ExcelSheetAutomation.CheckWorkbookProperties(Me) Then Exit Try

                If _worksheetNameChangedService IsNot Nothing Then
                    _worksheetNameChangedService.DetectSheetNameChange(3)
                End If

                Dim oResults = CheckPrecedentNeedsFurtherValidation()
                If oResults <> LEAPFunctionResult.Success Then Exit Try

                ' 7620 : Multiple Save calls too quick can cause file not found exceptions from this point.
                ' Enforce some time between the workbook save calls. 
                If TimeBetweenSaveWithoutClose.IsRunning And TimeBetweenSaveWithoutClose.ElapsedMilliseconds < 4000 Then
                    _logger.Debug("SaveWorkbookWithoutClosing: An attempt to save was made within 4 seconds of previous save, sleeping for 2 seconds")
                    'sleep process for 2 second.
                    Thread.Sleep(2000)
                    'good to save!
                    TimeBetweenSaveWithoutClose.Restart()
                ElseIf TimeBetweenSaveWithoutClose.ElapsedMilliseconds > 4000 Then
                    ' Only reset the Stopwatch if 4 seconds have elapsed 
                    TimeBetweenSaveWithoutClose.Restart()
                Else
                    TimeBetweenSaveWithoutClose.Start()
                End If

                Excel.ActionInProgress(True) = ExcelAutomationAction.SaveWorkbookWithoutClosing
                Excel.ExcelApplication.ScreenUpdating = My.ExcelSettings.ScreenUpdating

                oSaveCopyAsFile = New FileInfo(Global_mMiscellaneous.CombinePath(ExcelWorkbook.Path, $"{Guid.NewGuid.ToString}{Path.GetExtension(ExcelWorkbook.Name)}"))
                oCurrentFile = New FileInfo(ExcelWorkbook.FullName)

                Excel.ExcelApplication.EnableEvents = False
                ExcelWorkbook.Save()
                ExcelWorkbook.SaveCopyAs(oSaveCopyAsFile.FullName)
                Excel.ExcelApplication.EnableEvents = True

                'This pseudo-code should be applicable for all open/save/cancel workbook instance.
                ' 'border case, the imported workbook should close the materialized read and open it again.
                If ImportedWorkbook Then
                    CloseInProgress = True
                    ExcelWorkbook.Close(False, , False)
                    ExcelWorkbook = Excel.ExcelApplication.Workbooks.Open(oCurrentFile.FullName)
                    CloseInProgress = False
                End If

                ExcelWorkbook.Saved = True
                WorkSheetChanged = False

                If AutoTimeAction = AutoTimeActionType.View Then
                    AutoTimeAction = AutoTimeActionType.Modify
                End If

                oXML = ExcelXML.GetSaveWorkbookWithoutClosingXML(Me, oSaveCopyAsFile)
                If IsNothing(oXML) Then Exit Try

                'Write result to output xml.
                Tools.XML.XML.SaveXML(My.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

                ' After the first save of a new or imported workbook, later saves are handled as
                ' edits of an existing document.
                If Origin = "New" OrElse ImportedWorkbook Then
                    'set origin to existing so future saves on this workbook won't interfere with
                    'time entry.
                    'we are saving by different name and then re-opening with new file name.  As such, we can set the origin to existing rather than create another new time entry.
                    Origin = "Existing"
                End If

                oReturnValue = LEAPFunctionResult.Success

            Catch ex As System.Exception
                Throw New BrilaTroException(ex.Message, ex)

            Finally
                oXML = Nothing

                Excel.ExcelApplication.EnableEvents = True
                Excel.ExcelApplication.ScreenUpdating = True
                Excel.ActionInProgress(True) = ExcelAutomationAction.None
            End Try

            _logger.Debug($"SaveWorkbookWithoutClosing: {oReturnValue}")
            Return oReturnValue
        End Function

        ''' <summary>
        ''' Writes an update request for this workbook and raises RequestSent. It leaves the action
        ''' at RequestingMoreInformation until UpdateWorkbook handles the reply. Errors are logged
        ''' and shown.
        ''' </summary>
        Public Sub SendUpdateWorkbookRequest()
            Dim oXML As XElement = Nothing

            Try
                If Not ExcelSheetAutomation.CheckWorkbookProperties(Me) Then Exit Sub

                If _worksheetNameChangedService Is Nothing Then
                    InitWorksheetNameChangedService()
                End If
                _worksheetNameChangedService.DetectSheetNameChange(3)
                Excel.ActionInProgress(True) = ExcelAutomationAction.SendUpdateMessage

                oXML = ExcelXML.GetUpdateWorkbookRequestXML(Me)
                If IsNothing(oXML) Then Exit Sub

                Tools.XML.XML.SaveXML(My.FilePaths.AutomationOutputFileNamePath.FullName, oXML)
                Excel.RaiseEventRequestSent(ExcelAutomationAction.UpdateWorkbook)
                Excel.ActionInProgress(True) = ExcelAutomationAction.RequestingMoreInformation

            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            Finally
                oXML = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Switches the cells between merged values and field names. Turning values on merges again
        ''' from the merge file. Turning them off writes each matching name's own text into its
        ''' range, skipping automation-only names, and then refreshes from the custom XML.
        ''' DisplayValues is flipped before the branch, so it records the new state.
        ''' </summary>
        Public Sub ToggleFields()
            Dim oField As Object
            Dim oMergeFile As DorvoVio

            Try
                ' If the workbook or worksheets have been deleted, then exit.  (Specifically to fix the issue where after Merge fields, AutoTime will change the worksheet name and give an error.)
                If Not ExcelSheetAutomation.CheckWorkbookProperties(Me) Then Exit Sub

                If _worksheetNameChangedService Is Nothing Then
                    InitWorksheetNameChangedService()
                End If
                _worksheetNameChangedService.DetectSheetNameChange(3)

                DisplayValues = Not DisplayValues
                If DisplayValues Then
                    Merge()
                Else
                    'Cell values should be syncing up with the custom xml before replacing them with merge field placeholders
                    Global_mMiscellaneous.FixMergeFile(MergeFilePath.FullName)
                    oMergeFile = New DorvoVio(MergeFilePath.FullName)

                    For Each oMergeField In oMergeFile.Fields
                        oField = GetNameObject(oMergeField.FieldName)
                        If oField IsNot Nothing AndAlso CanWeToggleThisField(oField.Name) Then
                            ExcelSheetAutomation.InsertDataIntoRange(oField, oField.Name)
                        End If
                    Next

                    Dim lpLeapWorkbookInfo As LeapWorkbookInfo = GetLeapWorkbookInfo()
                    _excelCustomXmlService.GetCellValuesFromCustomXml(lpLeapWorkbookInfo, False)
                End If

            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            Finally
                oField = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Examples: LEAPUniqueCode and Sheet1!_FilterDatabase return False, and any other name
        ''' returns True. Comparison is case-insensitive.
        ''' </summary>
        Private Function CanWeToggleThisField(sFieldName As String) As Boolean
            'These fields should stay the way they are, they are for Automation use only.
            If UCase(sFieldName) = UCase("LEAPUniqueCode") Then
                Return False
            ElseIf UCase(sFieldName).Contains(UCase("!_FilterDatabase")) Then
                Return False
            Else
                Return True
            End If
        End Function


        ''' <summary>
        ''' Returns the first value of the merge-file field matching sFieldName case-insensitively.
        ''' It returns "*** Unknown ***" when there is no such field and Nothing when the field has
        ''' no values. It reopens the merge file on every call.
        ''' </summary>
        Private Function GetMergeFieldValue(sFieldName As String) As String
            Dim sFieldValue As String = "*** Unknown ***"

            Try
                Dim oMergeFile As New DorvoVio(MergeFilePath.FullName)
                Dim oResults = oMergeFile.Fields.Where(Function(oRecord) UCase(oRecord.FieldName) = UCase(sFieldName)).FirstOrDefault

                If Not IsNothing(oResults) Then
                    sFieldValue = oResults.FieldValues.FirstOrDefault
                End If

            Catch ex As System.Exception
                Throw New BrilaTroException(ex.Message, ex)

            End Try

            _logger.Debug($"GetFieldValue: {sFieldName} = {sFieldValue}")

            Return sFieldValue
        End Function

        ''' <summary>
        ''' Stops the time entry and sends the new-time-entry XML. On success it brings the toolbox
        ''' forward and saves and closes the workbook, ignoring that result. A send failure or an
        ''' exception shows a message that the time entry could not be created.
        ''' </summary>
        Public Sub SaveNewTimeEntry()
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                If IsNothing(m_oTimeEntry) Then
                    _logger.Debug("TimeEntry object is nothing - cannot perform save")
                    Exit Try
                End If

                m_oTimeEntry.Stop()

                If ExcelXML.SendSaveNewTimeEntryXML(Me) = LEAPFunctionResult.Failure Then Exit Try

                Tools.Toolbox.BringToFront()

                SaveAndCloseWorkbook()
                oReturnValue = LEAPFunctionResult.Success

            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            If oReturnValue = LEAPFunctionResult.Failure Then
                MsgBox($"Could not create time entry for '{Name}'.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            End If

            _logger.Debug($"SaveNewTimeEntry: {oReturnValue}")
        End Sub

        ''' <summary>
        ''' Before sending, a new or changed workbook must be saved: declining or a failed save
        ''' stops here, and a successful save is followed by a 5 s wait. The send request carries
        ''' the document and matter GUIDs over the pipe server, and the status form is hidden on
        ''' every exit.
        ''' </summary>
        Public Sub SendToTeams()
            Try
                If Origin = "New" OrElse WorkSheetChanged Then
                    Dim saveChanges = PromptUserToSaveChanges(MsgBoxStyle.YesNo)
                    If saveChanges <> MsgBoxResult.Yes OrElse (SaveWorkbookWithoutClosing() <> LEAPFunctionResult.Success) Then
                        Return
                    End If
                    Thread.Sleep(5000)

                End If
                Dim pipeClient As ILeapCommunicationService = ServiceLocator.Resolve(Of LeapCommunicationServiceFactory)().Resolve(CommunicationServiceType.PipeCommunicationServer)
                Dim sendDocumentRequest = New TeamsSendDocumentRequest(Me.DocumentGUID, Me.MatterGUID)
                pipeClient.SendMessage(sendDocumentRequest.ToString())
            Catch ex As Exception
                _logger.[Error](ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Finally
                Tools.StatusForm.StatusFormHide()
            End Try
        End Sub

        ''' <summary>
        ''' Delegates the request to ExcelXML with this workbook.
        ''' </summary>
        Public Sub BringMatterToFront()
            ExcelXML.SendBringMatterToFrontRequest(Me)
        End Sub

        ''' <summary>
        ''' Raised by the name-changed service when DetectSheetNameChange finds a renamed sheet, so
        ''' custom XML addresses follow the new sheet name.
        ''' </summary>
        Private Sub _worksheetNameChangedService_WorksheetNameChangedEvent(sender As Object, e As WorksheetNameChangedEventArgs) Handles _worksheetNameChangedService.WorksheetNameChangedEvent
            Dim lpLeapWorkbookInfo As LeapWorkbookInfo = GetLeapWorkbookInfo()
            ' Keeping custom xml up to date with latest cell references
            _excelCustomXmlService.UpdateCellReference(lpLeapWorkbookInfo, e.OldWorksheetName, e.NewWorksheetName)
        End Sub

        ''' <summary>
        ''' Entry point for close events. It returns Failure without acting while this class is
        ''' closing the workbook itself (CloseInProgress), which stops the save prompt from
        ''' reappearing. Otherwise it delegates to CloseWorkbook, and errors are logged and shown
        ''' rather than thrown.
        ''' </summary>
        Public Function AutomationWorkbookClose() As LEAPFunctionResult
            Dim bHideStatusForm As Boolean
            Dim oReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                If CloseInProgress Then Exit Try
                oReturnValue = CloseWorkbook()

            Catch ex As System.Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Finally
                If bHideStatusForm Then
                    Tools.StatusForm.StatusFormHide()
                End If
            End Try

            Return oReturnValue
        End Function

        ''' <summary>
        '''     Return password from MessageWordDocumentProtection if the document is encrypted
        ''' </summary>
        ''' <param name="documentPath"></param>
        ''' <returns></returns>
        Private Function AskPasswordIfDocumentEncrypted(documentPath As String) As String
            ' A file detected as encrypted always prompts for a password.
            If FileFormatUtil.DetectFileFormat(documentPath).IsEncrypted Then
                Return WordDocumentProtection.AskUserForPassword()
            End If

            Dim asposeWorkbook = New Aspose.Cells.Workbook(documentPath)
            Dim sPassword As String = String.Empty
            ' Ask for Password only For other than Open XML
            If asposeWorkbook.Settings.IsProtected AndAlso asposeWorkbook.Settings.ProtectionType <> ProtectionType.Structure Then
                sPassword = WordDocumentProtection.AskUserForPassword()
            End If
            asposeWorkbook.Dispose()
            Return sPassword
        End Function

#End Region

        ''' <summary>
        ''' Assigned in the parameterless constructor, which the import constructor also calls
        ''' first.
        ''' </summary>
        Private ReadOnly _logger As ILogger

    End Class

End Namespace
