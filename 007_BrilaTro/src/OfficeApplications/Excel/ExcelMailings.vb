Imports System.IO
Imports BrilaTro.Mailings
Imports BrilaTro.Tools.FileSystem
Imports BrilaTro.Tools.XML
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils.ErrorHandlerUtils
Imports ElriZa.Utilities.Extensions

Namespace OfficeApplications.Excel
    Public Module ExcelMailings

        Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(ExcelMailings))


        ''' <summary>
        ''' This is module-level, so the PID recorded in CreateExcelSession is still available when
        ''' InitialiseMailingWorkbook reports it.
        ''' </summary>
        Private Property m_iExcelProcessID As Int32

        '----------------------------------------------------
        '   Prepare the Workbook for Mailing
        '----------------------------------------------------
        Public Function PrepareExcelMailing(ByVal oXML As XElement, ByVal oFile As FileInfo) As String

            Dim m_eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oResponseXML As XElement


            oResponseXML = New XElement("LEAP_Data", New XElement("Result", m_eResult))

            ' The XElement constructor makes a deep copy, and that copy is what gets filled in and
            ' returned.
            Dim oReturnXML As XElement = New XElement(oResponseXML)

            Try

                '-------------------------------------------------
                '   Now instantiate an Excel Workbook object
                '-------------------------------------------------
                Call WriteIntaliseMailingInstanceXML(oXML)

                Dim oPreviousSession As Object = Excel.ExcelApplication

                Call CreateExcelSession()

                ' On failure the response is not saved, but it is still returned with Result set
                ' to Failure. A session started by this call is quit so that it does not linger.
                If InitialiseMailingWorkbook(oXML, oReturnXML) = LEAPFunctionResult.Failure Then
                    If Not IsNothing(Excel.ExcelApplication) AndAlso Not Excel.ExcelApplication Is oPreviousSession Then
                        Excel.ExcelApplication.DisplayAlerts = False
                        Excel.ExcelApplication.Quit()
                    End If
                    Exit Try
                End If

                '----------------------------------------------------------------------------------------------------
                '   Will save the returned XML now as it is needed for a callback after Excel finishes running a 
                '   macro that may make changes to the Workbook
                '----------------------------------------------------------------------------------------------------
                Call SaveXML(My.FilePaths.FrontEndResponse(Path.GetFileNameWithoutExtension(oFile.FullName.ToString)).ToString, oReturnXML)

            Catch ex As Exception

                _logger.Error(ex)

                Call ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return oReturnXML.ToString

        End Function

        '------------------------------------------------------
        '   Create an Excel Session that the Mailing will be run
        '   against. This is a Global Session
        '------------------------------------------------------
        Private Sub CreateExcelSession()

            Dim oMailingObject As Object = Nothing

            Try

                ' This snapshot is taken before CreateObject starts a new Excel, so it lists only
                ' the Excel processes that already existed. Moving it after CreateObject would
                ' include the new instance.
                Dim excels As Process() = Process.GetProcessesByName("excel")

                '-------------------------------------------------
                '   Now instantiate an Excel Workbook object
                '-------------------------------------------------
                oMailingObject = CreateObject("Excel.Application")

                oMailingObject.Visible = False

                Excel.ExcelApplication = oMailingObject

                '-----------------------------------------
                '   Now set the process ID 
                '-----------------------------------------
                Call Mailings.SetProcessID(excels, m_iExcelProcessID, "excel")

            Catch ex As Exception

                ' Errors are only logged here, so PrepareExcelMailing goes on to
                ' InitialiseMailingWorkbook even if Excel failed to start.
                _logger.Error(ex)

            Finally

                ' Only the local reference is released; Excel.ExcelApplication keeps the running
                ' instance.
                oMailingObject = Nothing

            End Try

        End Sub

        '----------------------------------------------------
        '   Load the Workbook to have Data applied to it
        '----------------------------------------------------
        Public Function InitialiseMailingWorkbook(ByVal oXML As XElement, ByRef oReturnXML As XElement) As LEAPFunctionResult

            Dim m_oLEAPWorkbook As LEAPWorkbook
            Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                ' A False result throws, the Catch below reports it, and the result stays Failure.
                If Not FileSystem.WaitForFileToBeWrittenToDisk(oXML.<Document_Path>.Value) Then
                    Throw New FileNotFoundException($"The workbook does not exist ({oXML.<Document_Path>.Value})")
                End If

                m_oLEAPWorkbook = CreateLeapWorkbook(oXML.<Document_Path>.Value, oXML.<Merge_File_Path>.Value)

                Dim missingFields = CheckMissingFields(m_oLEAPWorkbook)

                ' CheckMissingFields returns Nothing unless the name check failed, so
                ' Missing_Fields appears only when fields are missing.
                If Not missingFields Is Nothing Then
                    oReturnXML.Add(missingFields)
                End If

                Dim oGuid As Guid = oXML.<Mailing_GUID>.Value.ToGUID
                ' The mailing GUID is stored as a workbook name so that GetWorkBookByMailingGUID
                ' can find this workbook again in later calls by scanning the names.
                m_oLEAPWorkbook.ExcelWorkbook.Names.Add("LEAP_Mailing_GUID", oGuid.ToString, False)

                oReturnXML.Add(New XElement("Mailing_GUID", oXML.<Mailing_GUID>.Value.ToString))

                '----------------------------------------------------------------------------------------------------
                '   Assign the Excel Process ID to the XML response as it will be needed to kill the process if
                '   it becomes frozen / non-responsive (should Excel generate an error which it can't recover from)
                '----------------------------------------------------------------------------------------------------
                oReturnXML.Add(New XElement("PID", m_iExcelProcessID))

                eResult = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex)

                Call ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            Finally

                ' This runs in Finally, so the caller's Result element is updated on success and
                ' on every failure path.
                oReturnXML.<Result>.Value = CStr(eResult)

            End Try

            Return eResult

        End Function

        '-------------------------------------------------------------------------------
        '   Function that will create a new LEAP WorkBook object, assigns the
        '   CurrentWorkbook which will be the main workbook on which the
        '   functions in this class will work with
        '-------------------------------------------------------------------------------
        Public Function CreateLeapWorkbook(ByVal documentPath As String, ByVal mergeFilePath As String, Optional ByVal matterGuid As String = "") As LEAPWorkbook

            CreateLeapWorkbook = New LEAPWorkbook

            With CreateLeapWorkbook

                .ExcelWorkbook = Excel.ExcelApplication.Workbooks.Open(documentPath)

                '-----------------------------------------------------------
                '   Setting this property to TRUE in the Mailing process
                '   as there the MailingGUID which is the same as the 
                '   MatterGUID will get passed.
                '   For GET requests, this property will be set to FALSE
                '   as all lookups will be done against the FileNumber
                '-----------------------------------------------------------
                If Not String.IsNullOrWhiteSpace(matterGuid) Then
                    ' New Guid throws a FormatException when the text is not a GUID.
                    .MatterGUID = New Guid(matterGuid)
                End If

                .MergeFilePath = New FileInfo(mergeFilePath)

                ' The data source is checked after the workbook opens but before Merge, so a
                ' missing file stops the merge.
                If Not .MergeFilePath.Exists Then
                    Throw New FileNotFoundException($"Unable to locate the data source for this Workbook({.MergeFilePath.FullName})")
                End If

                .RunNameChange = True

                .Merge()

            End With

        End Function

        Private Function CheckMissingFields(ByVal oLEAPWorkbook As LEAPWorkbook) As XElement

            Dim missingFieldsList As List(Of String) = New List(Of String)
            Dim checkExcelWorkbookName As LEAPFunctionResult
            Dim missingFields As XElement = Nothing

            checkExcelWorkbookName = oLEAPWorkbook.CheckExcelNameReference(missingFieldsList, False)

            If checkExcelWorkbookName = LEAPFunctionResult.Failure Then
                missingFields = New XElement("Missing_Fields", "")
                missingFields = New XElement(missingFields)

                For Each field In missingFieldsList
                    Dim Text As String = String.Empty
                    For Each c As Char In field
                        ' Only printable ASCII (32 to 126) is kept, so control characters that XML
                        ' 1.0 cannot hold are dropped; for example, "Client" followed by a
                        ' carriage return becomes "Client".
                        If (AscW(c) >= 32 And AscW(c) <= 126) Then
                            Text += c
                        End If
                    Next
                    missingFields.Add(New XElement("Field_Name", Text))
                Next
            End If

            Return missingFields

        End Function

        '-------------------------------------------------------------------------------------------
        '   Will get a pointer 
        '-------------------------------------------------------------------------------------------
        Private Function GetWorkBookByMailingGUID(ByRef oLEAPWorkbook As LEAPWorkbook, _
                                                  ByVal oXML As XElement) As LEAPFunctionResult

            Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim blnExitLoop As Boolean = False

            Try

                For Each LeapWb In Excel.ExcelApplication.Workbooks

                    oLEAPWorkbook.ExcelWorkbook = LeapWb

                    For Each oName In oLEAPWorkbook.ExcelWorkbook.Names

                        Dim strCustomDataName As String = oName.Value

                        '----------------------------------------------------------------------------------------------------------
                        '   We need to remove the first two characters which are an equals sign and then a single apostrophe
                        '   This will only occur on Excel objects that are Workbooks
                        '   However Ranges will contain just the equals sign
                        '----------------------------------------------------------------------------------------------------------
                        If strCustomDataName.Length < 3 Then
                            Continue For
                        End If

                        strCustomDataName = strCustomDataName.Substring(2, strCustomDataName.Length - 3)

                        ' A workbook matches when its trimmed name value is a GUID that the mailing
                        ' GUID text contains. The first workbook with any such name wins.
                        Dim oNameGuid As Guid
                        If Guid.TryParse(strCustomDataName, oNameGuid) AndAlso (oXML.<Mailing_GUID>.Value.Contains(strCustomDataName)) Then
                            blnExitLoop = True
                            Exit For
                        End If
                    Next

                    '---------------------------------------------------------------------------------------------
                    '   If we have found our workbook then we can exit this loop
                    '   but before we exit off this For / Each, lets make sure we set the LeapWorkbook object
                    '   back to Nothing
                    '---------------------------------------------------------------------------------------------
                    If blnExitLoop Then
                        Exit For
                    Else
                        ' Clearing the reference on a miss lets the IsNothing test below tell a
                        ' match from a loop that ran out of workbooks.
                        oLEAPWorkbook.ExcelWorkbook = Nothing
                    End If

                Next

                If Not IsNothing(oLEAPWorkbook.ExcelWorkbook) Then
                    eResult = LEAPFunctionResult.Success
                End If

            Catch ex As Exception

                _logger.Error(ex)

                Call ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return eResult

        End Function

        '--------------------------------------------------------------------------------------------------
        '   Will have a Mailing Applied its Data and the Workbook will then be saved out and reopened
        '   this is to ensure that any calculations / name references are updated
        '--------------------------------------------------------------------------------------------------
        Public Function ProcessExcelMailing(ByVal oXML As XElement) As String

            Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim m_oLEAPWorkbook As New LEAPWorkbook

            '-----------------------------------------------------------------------------
            '   Declare a copy of our LEAPWorkbook Object and set it before
            '   the generation of the XML below.
            '-----------------------------------------------------------------------------

            Dim oResponseXML As XElement
            oResponseXML = New XElement("LEAP_Data", New XElement("Result", eResult))
            Dim oReturnXML As XElement = New XElement(oResponseXML)

            Try

                _logger.Debug($"Get workbook")

                If GetWorkBookByMailingGUID(m_oLEAPWorkbook, oXML) = LEAPFunctionResult.Failure Then
                    _logger.Debug($"FAILED")
                    Exit Try
                End If


                '----------------------------------------------------------------------------
                '   Set up the directory and filename for where the original copy
                '   will be opened and saved as a read-only named
                '----------------------------------------------------------------------------
                Dim strFileName As String
                Dim originalFile As FileInfo
                Dim resultDirectory As FileInfo = New FileInfo(m_oLEAPWorkbook.ExcelWorkbook.FullName)

                ' The copy keeps the original extension under a new GUID name in the same folder;
                ' for example, a .xlsm file gives "<new GUID>.xlsm".
                strFileName = resultDirectory.Extension


                '----------------------------------------------------------------------------
                '   Need to handle Workbook Merge unsaved documents
                '----------------------------------------------------------------------------
                If String.IsNullOrEmpty(strFileName) Then
                    ' A workbook that has never been saved has no extension in FullName, so the
                    ' copy defaults to .xlsx.
                    strFileName = ".xlsx"
                End If

                originalFile = New FileInfo(Global_mMiscellaneous.CombinePath(resultDirectory.Directory.FullName, Guid.NewGuid.ToString + strFileName))

                '----------------------------------------------------------------------------
                '   Assign the Mail Merge Data Source File Path
                '----------------------------------------------------------------------------
                m_oLEAPWorkbook.MergeFilePath = New FileInfo(oXML.<Merge_File_Path>.Value)

                '----------------------------------------------------------------------------
                '   Perform the Merge on the Workbook
                '----------------------------------------------------------------------------
                m_oLEAPWorkbook.Merge()

                ' When the Print node is absent, it defaults to "False" and nothing is printed.
                If ReturnValueFromNode(oXML, "Print", "False").ToBoolean Then
                    m_oLEAPWorkbook.ExcelWorkbook.PrintOut(True)
                End If

                '------------------------------------------------------------
                '   Need to turn off Events as when doing a SAVEAS
                '   - If events are turned on, then it appears that it
                '   Closes off the workbook object and hence we can no
                '   longer do any merge opperations on it
                '------------------------------------------------------------
                Excel.ExcelApplication.EnableEvents = False

                '------------------------------------------------------------
                '   Note that we are not closing the workbook here doing a
                '   save as close itself will initiate the Close_Event
                '------------------------------------------------------------
                Try
                    m_oLEAPWorkbook.ExcelWorkbook.Save()
                    ' Save writes the merged data to the original path first. SaveAs then writes the
                    ' copy, and Excel repoints this workbook at that copy. So the Close below closes
                    ' the copy, and the Open further down loads the original again.
                    m_oLEAPWorkbook.ExcelWorkbook.SaveAs(originalFile.FullName)
                Finally
                    '------------------------------------------------------------
                    '   Re-Enable events as a closure of the Workbook will be
                    '   required
                    '------------------------------------------------------------
                    Excel.ExcelApplication.EnableEvents = True
                End Try

                ' CloseInProgress stays True across the close and is reset only after the original
                ' has been reopened.
                m_oLEAPWorkbook.CloseInProgress = True
                ' Marking the workbook as saved and passing SaveChanges False means Close neither
                ' prompts nor writes the copy a second time.
                m_oLEAPWorkbook.ExcelWorkbook.Saved = True
                m_oLEAPWorkbook.ExcelWorkbook.Close(False, , False)

                '----------------------------------------------------------------------------------------
                '   Reopen the Workbook so it stays in the User's session
                '   This will allow any formulas to recalculate
                '----------------------------------------------------------------------------------------

                m_oLEAPWorkbook.ExcelWorkbook = Excel.ExcelApplication.Workbooks.Open(resultDirectory.FullName)

                m_oLEAPWorkbook.CloseInProgress = False
                m_oLEAPWorkbook.WorkSheetChanged = False

                ' The path reported is the saved copy, not the reopened original.
                oReturnXML.Add(New XElement("Saved_Copy_Path", originalFile.FullName))

                eResult = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex)

                Call ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            ' This is set after the Try, so every exit path reports its Result.
            oReturnXML.<Result>.Value = CStr(eResult)

            Return oReturnXML.ToString

        End Function


        Public Function CompleteExcelMailing(ByVal oXML As XElement) As LEAPFunctionResult

            Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim m_oLEAPWorkbook As New LEAPWorkbook

            '-----------------------------------------------------------------------------------------
            '  Delete the Mailing directory to ensure no issues arise with any XML that has been
            '  saved out for GetAvaialable files 
            '-----------------------------------------------------------------------------------------
            Try
                ' The Mailings directory is deleted recursively before the workbook lookup, so it
                ' is removed even when no workbook matches.
                If My.DirectoryPaths.Mailings.Exists Then
                    My.DirectoryPaths.Mailings.Delete(True)
                End If

                If GetWorkBookByMailingGUID(m_oLEAPWorkbook, oXML) = LEAPFunctionResult.Failure Then
                    Exit Try
                End If

                m_oLEAPWorkbook.CancelWorkbook(False)


                ' After the cancel, any workbook still open keeps Excel running, and the result
                ' stays Failure.
                If Excel.ExcelApplication.Workbooks.Count <> 0 Then
                    _logger.Debug("More than just our workbook is open - not closing excel")
                    Exit Try
                End If

                ' Quit is reached only when no workbooks remain open.
                Excel.ExcelApplication.Quit()

                eResult = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex)

                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            m_oLEAPWorkbook = Nothing

            Return eResult

        End Function


    End Module
End Namespace
