#Region " Imports "

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq

Imports Microsoft.Office
Imports Microsoft.Office.Tools

Imports ElriZa.Robin
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Imports ValbeLio

#End Region

Namespace OfficeApplications.Excel

Public Module Excel

#Region "Excel LEAPToolbar Events"

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("Excel")


#End Region

#Region " Properties "

#Region " Events "

    Public Event RefreshLEAPToolbar()
    Public Event UpdateTeamsTabVisibility(isVisible As Boolean)
    ''' <summary>
    '''     The currently running desktop command
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private m_oActionInProgress As ExcelAutomationAction
    ''' <summary>
    ''' This is the single busy flag. ExcelEvent, WorkbookImported, SendInsertFieldMessage and
    ''' CloseAllLEAPWorkbooks refuse to start while it is not None. Pass False for bUpdateStatusText
    ''' to change the flag without touching the status bar.
    ''' </summary>
    Public Property ActionInProgress(Optional bUpdateStatusText As Boolean = True) As ExcelAutomationAction
        Get
            Return m_oActionInProgress
        End Get
        Set(Value As ExcelAutomationAction)
            ' Errors are logged and swallowed, so the value is stored before the status bar update
            ' that may fail.
            Try
                m_oActionInProgress = Value
                _logger.Debug("ActionInProgress: " & m_oActionInProgress.ToString())
                If bUpdateStatusText Then StatusBarText = Tools.Toolbox.ReturnEnumDescription(m_oActionInProgress)
            Catch ex As Exception
                _logger.[Error](ex, Nothing)
            End Try
        End Set
    End Property

    ''' <summary>
    '''     Excel LEAPToolbar Custom TaskPanes
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LeapCustomTaskPanes As CustomTaskPaneCollection
    ''' <summary>
    '''     This allows recovery of the toolbar
    ''' </summary>
    ''' <param name="oXML"></param>
    ''' <remarks></remarks>
    Public Event ShowToolbarRecovery(oXML As XElement)
    Public ReadOnly Property ActiveWorkbook As Object
        Get
            Dim result As Object = Nothing
            ' Returns Nothing when no application is set or the COM call fails, e.g. when no
            ' workbook window exists.
            If Not IsNothing(ExcelApplication) Then
                Try
                    result = ExcelApplication.ActiveWorkbook
                Catch ex As Exception
                    _logger.[Error](ex, Nothing)
                End Try
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property ActiveWorksheet As Object
        Get
            Dim result = Nothing
            ' Unlike ActiveWorkbook, a COM error here reaches the caller.
            If Not IsNothing(ExcelApplication) Then result = ExcelApplication.ActiveWorksheet
            Return result
        End Get
    End Property

    Public Property ExcelApplication As Object

    ''' <summary>
    '''     Prevents request timeouts
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property RequestTimeout As TimeOut

    ''' <summary>
    '''     Text shown in the Excel status bar
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private m_sStatusBarText As String
    ''' <summary>
    ''' The getter returns the text without the prefix, while Excel shows it with one, e.g. "Saving"
    ''' is shown as "RenmeNia: Saving". The setter needs ExcelApplication to be set, or it
    ''' throws.
    ''' </summary>
    Public Property StatusBarText As String
        Get
            Return m_sStatusBarText
        End Get
        Set(value As String)
            m_sStatusBarText = value
            value = String.Format("RenmeNia: {0}", value)
            _logger.Debug(value)
            ExcelApplication.StatusBar = value
        End Set
    End Property

#End Region

    Public Property WorkbookCollection As New List(Of LEAPWorkbook)

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns False when Wb is Nothing or when the name lookup raises. A raised lookup error is
    ''' logged.
    ''' </summary>
    Private Function NameExists(Wb As Object, sName As String) As Boolean
        NameExists = Nothing
        Try
            If IsNothing(Wb) Then Exit Function
            If Wb.Names(sName) IsNot Nothing Then Return True
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Function


    ''' <summary>
    '''     Returns true if EXCEL is in EDIT mode
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsInEditMode() As Boolean
        'First we need to ensure that we are not in EDIT mode
        If ExcelApplication.Interactive Then
            Try
                ExcelApplication.Interactive = False
                ExcelApplication.Interactive = True
            Catch ex As Exception
                _logger.[Error](ex, Nothing)
                Return True
            End Try
        End If
        Return False
    End Function


    Public Sub WorkSheetChange()
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Try
            If Not NameExists(ActiveWorkbook, "LEAPUniqueCode") Then Exit Sub
            If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) <> LEAPFunctionResult.Success Then Exit Sub
            'User typing in the data sheet
            If oLEAPWorkbook.MergeInProgress Then Exit Sub
            oLEAPWorkbook.WorkSheetChanged = True
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oLEAPWorkbook = Nothing
        End Try

    End Sub

    Public Sub CancelWorkbook()
        Call ExcelEvent(ExcelAutomationAction.CancelWorkbook)
    End Sub

    ''' <summary>
    ''' Runs one toolbar action on the active workbook. It stops quietly if another action is
    ''' running or the workbook is not in the collection, and it warns the user only when the
    ''' workbook lacks the LEAPUniqueCode name.
    ''' </summary>
    Private Sub ExcelEvent(oEvent As ExcelAutomationAction)
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Try
            ' Are we already trying to do something
            If ActionInProgress <> ExcelAutomationAction.None Then Exit Sub
            ' Is the workbook a LEAP Workbook
            If Not NameExists(ActiveWorkbook, "LEAPUniqueCode") Then
                _logger.Debug("The active workbook doesn't have the LEAP identifier")
                MsgBox(String.Format(My.Resources.MessageExcelNotALEAPWorkbook, My.AutomationSettings.ApplicationName), MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                Exit Sub
            End If
            ' Is there a LEAPWorkbook
            If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) <> LEAPFunctionResult.Success Then Exit Sub
            ' Choose the action
            Select Case oEvent
                Case ExcelAutomationAction.CancelWorkbook : oLEAPWorkbook.CloseWorkbook(True)
                Case ExcelAutomationAction.ConvertFieldsToText : oLEAPWorkbook.ConvertFieldsToText()
                Case ExcelAutomationAction.DeleteFields : oLEAPWorkbook.DeleteFields()
                Case ExcelAutomationAction.DeleteWorkbook : oLEAPWorkbook.DeleteWorkbook()
                Case ExcelAutomationAction.SaveWorkbookAndClose : oLEAPWorkbook.SaveAndCloseWorkbook()
                Case ExcelAutomationAction.SaveWorkbookWithoutClosing : oLEAPWorkbook.SaveWorkbookWithoutClosing()
                Case ExcelAutomationAction.SendUpdateMessage : oLEAPWorkbook.SendUpdateWorkbookRequest()
                Case ExcelAutomationAction.ToggleFields : oLEAPWorkbook.ToggleFields()
                Case ExcelAutomationAction.SaveNewTimeEntry : oLEAPWorkbook.SaveNewTimeEntry()
                Case ExcelAutomationAction.TeamsSendDocument : oLEAPWorkbook.SendToTeams()
                Case ExcelAutomationAction.RenameWorkbook : oLEAPWorkbook.RenameWorkbook()
            End Select
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oLEAPWorkbook = Nothing
        End Try
    End Sub

    Public Function GetToggleFieldDisplayValues() As Boolean
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Dim bReturnValue As Boolean = False
        Try
            ' Is the workbook a LEAP Workbook
            If Not NameExists(ActiveWorkbook, "LEAPUniqueCode") Then Exit Try
            ' Is there a LEAPWorkbook
            If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) <> LEAPFunctionResult.Success Then Exit Try
            'Get the display field value
            bReturnValue = oLEAPWorkbook.DisplayValues
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oLEAPWorkbook = Nothing
        End Try
        Return bReturnValue
    End Function

    Public Function GetWorkbookGUID() As Guid
        ' Stays Guid.Empty when the active workbook is not a tracked LEAP workbook.
        Dim lResult As New Guid
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Try
            ' Is the workbook a LEAP Workbook
            If NameExists(ActiveWorkbook, "LEAPUniqueCode") Then
                If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) = LEAPFunctionResult.Success Then
                    lResult = oLEAPWorkbook.WorkbookGUID
                End If
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oLEAPWorkbook = Nothing
        End Try
        Return lResult
    End Function


    Public Function GetWorkbookMatterGUID() As Guid
        Dim lResult As New Guid
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Try
            ' Is the workbook a LEAP Workbook
            If NameExists(ActiveWorkbook, "LEAPUniqueCode") Then
                If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) = LEAPFunctionResult.Success Then
                    lResult = oLEAPWorkbook.MatterGUID
                End If
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oLEAPWorkbook = Nothing
        End Try
        Return lResult
    End Function

    ''' <summary>
    '''     Inform the LEAP LEAPToolbar that we are no longer busy
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RaiseEventRefreshLEAPToolbar()
        RaiseEvent RefreshLEAPToolbar()
    End Sub

    Friend Sub RaiseEventUpdateTeamsTabVisibility(isVisible As Boolean)
        RaiseEvent UpdateTeamsTabVisibility(isVisible)
    End Sub

    ''' <summary>
    '''     Inform the LEAP LEAPToolbar that something is busy
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RaiseEventRequestSent(sStatusTextMessage As String)
        ' Each request starts a fresh 30-second timer (TimeSpan 0 h, 0 m, 30 s). If the front end
        ' does not answer in time, Timeout_TimedOutHandler clears the busy flag.
        StatusBarText = sStatusTextMessage
        ' The user has asked us to do something
        RequestTimeout = New TimeOut(New TimeSpan(0, 0, 30))
        AddHandler RequestTimeout.TimedOut, AddressOf Timeout_TimedOutHandler
    End Sub

    Public Sub RaiseEventRequestSent(oAction As ExcelAutomationAction)
        Call RaiseEventRequestSent(Tools.Toolbox.ReturnEnumDescription(oAction))
    End Sub

    Public Sub ConvertFieldsToText()
        Call ExcelEvent(ExcelAutomationAction.ConvertFieldsToText)
    End Sub

    Public Sub DeleteWorkbook()
        Call ExcelEvent(ExcelAutomationAction.DeleteWorkbook)
    End Sub

    Public Sub RenameWorkbook()
        Call ExcelEvent(ExcelAutomationAction.RenameWorkbook)
    End Sub

    Public Sub MultiplePrint()
        Call ExcelEvent(ExcelAutomationAction.MultiplePrint)
    End Sub

    Public Sub DeleteFields()
        Call ExcelEvent(ExcelAutomationAction.DeleteFields)
    End Sub

    Public Sub SaveNewTimeEntry()
        Call ExcelEvent(ExcelAutomationAction.SaveNewTimeEntry)
    End Sub

    ''' <summary>
    ''' The Finally block always resets the busy flag and drops the timer, even if the status bar
    ''' write fails, so later actions are not locked out.
    ''' </summary>
    Friend Sub Timeout_TimedOutHandler()
        _logger.Debug("We have timed out waiting for the front end")
        Try
            StatusBarText = "Request has timed out"
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        Finally
            ActionInProgress = ExcelAutomationAction.None
            If Not IsNothing(RequestTimeout) Then
                RequestTimeout.Dispose()
                RequestTimeout = Nothing
            End If
        End Try
    End Sub

    Public Sub ToggleFields()
        Call ExcelEvent(ExcelAutomationAction.ToggleFields)
    End Sub

    Public Sub UpdateWorkbook()
        Call ExcelEvent(ExcelAutomationAction.SendUpdateMessage)
    End Sub

    Public Sub WorkbookBeforeClose(Wb As Object, ByRef Cancel As Boolean)
        ' Starts as No, so a workbook with no recorded change skips the prompt and is cancelled
        ' through CancelWorkbook(True) rather than saved.
        Dim oMsgResult As MsgBoxResult = MsgBoxResult.No
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing

        Try
            If IsNothing(Wb) Then Exit Sub
            ' Is the workbook a LEAP Workbook
            If Not NameExists(Wb, "LEAPUniqueCode") Then Exit Sub
            ' Is there a LEAPWorkbook
            If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) <> LEAPFunctionResult.Success Then Exit Sub
            ' Have we already closed twice
            If oLEAPWorkbook.CloseInProgress Then Exit Sub
            ' Is there something happing to the workbook
            Select Case ActionInProgress()
                Case ExcelAutomationAction.None : _logger.Debug("Closing workbook with nothing happening")
                Case Else
                    _logger.Debug("User tried to close the workbook while " & ActionInProgress().ToString() & " was running")
                    MsgBox("Unable to close the workbook until the current " & My.AutomationSettings.ApplicationName & " process has completed.", _
                        MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground,
                        My.AutomationSettings.ApplicationName)
                    ' Reassigning rewrites the status bar with the stored unprefixed text,
                    ' restoring it after the message box without doubling the "RenmeNia: "
                    ' prefix.
                    StatusBarText = StatusBarText
                    ' Holding Ctrl while dismissing the message clears the busy flag and lets the
                    ' close go on. This is the only way to close here while an action is stuck.
                    If My.Computer.Keyboard.CtrlKeyDown Then
                        'The detection of the CTRL key is a way out should we get in a mess
                        _logger.Debug("Override has been used")
                        ActionInProgress = ExcelAutomationAction.None
                    Else
                        'Cancel the close
                        Cancel = True
                        Exit Sub
                    End If
            End Select
            'if the file has been changed we need to ask the user if they want to save the changes
            If oLEAPWorkbook.WorkSheetChanged Then
                ' OkCancel (1) Or AbortRetryIgnore (2) makes 3, the YesNoCancel button set, so the
                ' reply is Yes, No or Cancel. Critical (16) Or Question (32) makes 48, which Excel
                ' shows as the exclamation icon.
                oMsgResult = MsgBox(String.Format("Save changes to '{0}' ?", oLEAPWorkbook.Name), _
                    MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground,
                    My.AutomationSettings.ApplicationName)
            End If

            ' Held True only while the chosen save or cancel runs inside Excel's own close. The
            ' Cancel branch exits before it is cleared.
            oLEAPWorkbook.DoNotCloseWorkBook = True
            Select Case oMsgResult
                Case MsgBoxResult.Cancel
                    Cancel = True
                    Exit Sub

                Case MsgBoxResult.Yes
                    oLEAPWorkbook.SaveAndCloseWorkbook()

                Case MsgBoxResult.No
                    oLEAPWorkbook.CancelWorkbook(True)

            End Select
            oLEAPWorkbook.DoNotCloseWorkBook = False

            'This is a fix because the Excel closes the ribbon window as a whole not just the Excel child window

            If ExcelApplication.Workbooks.Count = 0 Then
                Tools.Toolbox.BringToFront()
            End If

        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oLEAPWorkbook = Nothing
        End Try
    End Sub

    Public Sub WorkbookBeforeSave(Wb As Object, SaveAsUI As Boolean, ByRef Cancel As Boolean)
        Try
            If IsNothing(Wb) Then Exit Sub
            ' Is the workbook a LEAP Workbook
            If Not NameExists(Wb, "LEAPUniqueCode") Then Exit Sub
            ' Is the Save As dialog visible
            If SaveAsUI Then Exit Sub
            Call ExcelEvent(ExcelAutomationAction.SaveWorkbookWithoutClosing)
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally

        End Try
    End Sub

    Public Sub SaveAndCloseWorkbook()
        Call ExcelEvent(ExcelAutomationAction.SaveWorkbookAndClose)
    End Sub

    Public Function ValidateWorkbookSelection() As Boolean
        ' True whenever at least one workbook is open, whether or not it is a LEAP workbook.
        ValidateWorkbookSelection = True
        ' Are there any workbooks open
        If ExcelApplication.Workbooks.Count = 0 Then
            ValidateWorkbookSelection = False
            MsgBox("There are no Workbooks open.", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
        End If
    End Function

    Public Sub SaveNonLEAPWorkbookToLEAP(selectedMatter As Guid, selectedFolder As String)
        Try
            Dim oWorkbook As New LEAPWorkbook(ActiveWorkbook, selectedMatter) With {
                .FolderId = selectedFolder,
                .Name = Path.GetFileNameWithoutExtension(ActiveWorkbook.Name)
            }
            oWorkbook.SaveWorkbookWithoutClosing()
            ' Cleared only after the save call returns without throwing.
            oWorkbook.ImportedWorkbook = False
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
        End Try
    End Sub

    Public Function WorkbookImported(oXMLFile As XElement) As LEAPFunctionResult
        Dim lResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Try
            ' Returns Busy rather than Failure so the caller can tell a retry apart from an error.
            If ActionInProgress <> ExcelAutomationAction.None Then
                lResult = LEAPFunctionResult.Busy
                Exit Try
            End If
            '
            ' Get the LEAP Code - this should uniquely identify the LEAPWorkBook
            ' as the Matter can have multiple secure workbooks.
            '
            Dim leapWorkBookGuid As Guid = Tools.XML.XML.ReturnValueFromNode(oXMLFile, "Code_Document", "").ToGUID()

            If GetExcelWorkbookFromCollection(leapWorkBookGuid, oLEAPWorkbook) <> LEAPFunctionResult.Success Then Exit Try
            oLEAPWorkbook.WorkbookGUID = leapWorkBookGuid
            oLEAPWorkbook.MatterGUID = Tools.XML.XML.ReturnValueFromNode(oXMLFile, "MatterId", "").ToGUID()
            oLEAPWorkbook.TimeRecordedMatter = Tools.XML.XML.ReturnValueFromNode(oXMLFile, "TimeRecordedMatter", "").ToBoolean()
            oLEAPWorkbook.CallBack = Tools.XML.XML.ReturnXElementFromNode(oXMLFile, "CallBack", "")
            oLEAPWorkbook.IsPrecedent = Tools.XML.XML.ReturnValueFromNode(oXMLFile, "Precedent", "").ToBoolean()
            oLEAPWorkbook.ForceRenameWorkbook = Tools.XML.XML.ReturnValueFromNode(oXMLFile, "ForceRename", "").ToBoolean()
            oLEAPWorkbook.UpdateWarning = Tools.XML.XML.ReturnValueFromNode(oXMLFile, "Update_Warning", "").ToBoolean()
            oLEAPWorkbook.Origin = Tools.XML.XML.ReturnValueFromNode(oXMLFile, "Origin", "")
            oLEAPWorkbook.StaffGUID = Tools.XML.XML.ReturnValueFromNode(oXMLFile, "StaffGuid", "").ToGUID()
            oLEAPWorkbook.InitWorksheetNameChangedService()

            ' The token is updated only after every field is applied. An exception before this
            ' point leaves the old token and returns Failure.
            DI.ServiceLocator.Resolve(Of ITokenService)().UpdateCurrentToken(Tools.XML.XML.ReturnValueFromNode(oXMLFile, "AuthCode", ""), Tools.XML.XML.ReturnValueFromNode(oXMLFile, "AuthCodeVerifier", ""))

            lResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return lResult
    End Function

    Public Sub SaveWorkbookWithoutClosing()
        Call ExcelEvent(ExcelAutomationAction.SaveWorkbookWithoutClosing)
    End Sub

    Public Sub SendInsertFieldMessage(oInsertFieldXML As XElement)
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Dim oResponseXML As XElement = Nothing
        ' defensive programming
        Try
            ' Are we already trying to do something
            If ActionInProgress <> ExcelAutomationAction.None Then Exit Sub
            ' Is the workbook a LEAP Workbook
            If Not NameExists(ActiveWorkbook, "LEAPUniqueCode") Then
                _logger.Debug("The active workbook doesn't have the LEAP identifier")
                MsgBox(String.Format(My.Resources.MessageExcelNotALEAPWorkbook, My.AutomationSettings.ApplicationName), MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                Exit Sub
            End If
            ' Is there a LEAPWorkbook
            If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) <> LEAPFunctionResult.Success Then Exit Sub
            ' Something has gone horribly wrong
            If IsNothing(oLEAPWorkbook) Then Throw New BrilaTroException("Unable to locate the LEAP Workbook")
            ' A Nothing response means no request is sent. No output file is written and no
            ' timeout is started.
            oResponseXML = GetInsertFieldXML(oLEAPWorkbook, oInsertFieldXML)
            ' If the CallBack service doesn't return a response XML 
            ' then we have been asked to do field maintenance
            If IsNothing(oResponseXML) Then Exit Sub
            ' Save the XML
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oResponseXML)
            ' Informs the LEAPToolbar that we are working
            Call RaiseEventRequestSent(ExcelAutomationAction.InsertField)
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            ' Show the user that we have failed
            oLEAPWorkbook = Nothing
            oResponseXML = Nothing
        End Try
    End Sub

    ''' <summary>
    '''     Returns true if the active workbook is a LEAP workbook linked to a matter
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShowLEAPRibbon() As Boolean
        ShowLEAPRibbon = False
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Try
            ' Is the workbook a LEAP Workbook
            If Not NameExists(ActiveWorkbook, "LEAPUniqueCode") Then Exit Try
            ' Is there a LEAPWorkbook
            If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) <> LEAPFunctionResult.Success Then Exit Try
            ' A workbook with no matter (Guid.Empty) does not get the ribbon.
            If oLEAPWorkbook.MatterGUID = Guid.Empty Then Exit Try
            ShowLEAPRibbon = True
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            oLEAPWorkbook = Nothing
        End Try
    End Function

    Public Function IsRibbonVisible(oApplication As Object) As Boolean
        Dim lResult As Boolean = False
        Dim oCommandBar As Object = Nothing
        Try
            For Each oBar As Object In oApplication.CommandBars
                ' The bar name is compared in upper case, so "Ribbon" matches in any casing. With
                ' no such bar, or a height of 0, the result is False.
                If UCase(oBar.Name) = "RIBBON" Then
                    oCommandBar = oBar
                    Exit For
                End If
            Next
            If IsNothing(oCommandBar) Then Exit Try
            '
            ' Is the ribbon height non-zero ?
            ' This was not working in Office 2010, the ribbon was always not visible
            If oCommandBar.Height = 0 Then Exit Try
            lResult = True
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        _logger.Debug("IsRibbonVisible: " & lResult.ToString())
        Return lResult
    End Function

    Public Sub BringMatterToFront()
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Try
            If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) <> LEAPFunctionResult.Success Then Exit Try
            oLEAPWorkbook.BringMatterToFront()
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Public Function ToggleIsBillable() As Boolean
        Dim lResult As Boolean = False
        Try
            Dim oLEAPWorkbook As LEAPWorkbook = Nothing
            If GetExcelWorkbookFromCollection(Nothing, oLEAPWorkbook) <> LEAPFunctionResult.Success Then Exit Try
            oLEAPWorkbook.IsBillable = Not (oLEAPWorkbook.IsBillable)
            ' Returns the new state. On failure it returns False, which looks the same as "not
            ' billable".
            lResult = oLEAPWorkbook.IsBillable
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return lResult
    End Function

    Private Function IsWorkbookActive(workbook As Interop.Excel.Workbook) As Boolean
        Dim app = CType(ExcelApplication, Interop.Excel.Application)
        Dim isWinMinimized As Boolean = False
        Try
            ' If the window state cannot be read, the window is treated as not minimised.
            isWinMinimized = app.WindowState = Interop.Excel.XlWindowState.xlMinimized
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Dim isComputerLocked As Boolean = TimeTracking.IsComputerLocked
        Dim activeBook = CType(ActiveWorkbook, Interop.Excel.Workbook)
        ' All four conditions must hold: screen unlocked, Excel not minimised, some workbook
        ' active, and that workbook being the same COM object as the one passed in.
        Dim result As Boolean = Not isComputerLocked AndAlso Not isWinMinimized AndAlso activeBook IsNot Nothing AndAlso Object.ReferenceEquals(activeBook, workbook)
        If activeBook IsNot Nothing Then _logger.Debug($"{Date.Now:hh:mm:ss:ff} [AUTOTIME] IsWorkbookActive: {result}, active:{activeBook.Name}, current: {workbook.Name}, isMinimized: {isWinMinimized}, isLocked: {isComputerLocked}")
        Return result
    End Function

    ''' <summary>
    ''' Returns True when timing started or was already running for the workbook. Non-LEAP workbooks
    ''' are tracked by full name through NonTalveRexumentService, and LEAP workbooks by their own two
    ''' stopwatches.
    ''' </summary>
    Public Function ExcelApplicationWindowActivate(workbook As Interop.Excel.Workbook) As Boolean
        If ExcelApplication Is Nothing Then Return False

        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Dim timerStarted As Boolean = False

        Try
            If GetExcelWorkbookFromCollection(oLEAPWorkbook, workbook) <> LEAPFunctionResult.Success Then ' The workbook is not the RenmeNia Document
                If IsWorkbookActive(workbook) Then
                    NonTalveRexumentService.Instance.StartTimeTracking(workbook.FullName)
                    timerStarted = True
                    IdleDetectionServiceManager.Instance.SetActiveDocument(False, Nothing, workbook.FullName) 'This is to handle the case where the user is busy and then selects a non RenmeNia document
                End If
                Return timerStarted
            End If

            If IsWorkbookActive(workbook) Then
                If Not oLEAPWorkbook.TimeEntry.IsRunning Then
                    oLEAPWorkbook.TimeEntry.Start()
                    _logger.Debug($"[AUTOTIME] Time Recording STARTED: {oLEAPWorkbook.TimeEntry.Elapsed}, Workbook: {oLEAPWorkbook.Name}")
                Else
                    _logger.Debug($"[AUTOTIME] Timer is already running: {oLEAPWorkbook.TimeEntry.Elapsed}, Workbook: {oLEAPWorkbook.Name}")
                End If
                If Not oLEAPWorkbook.ActiveTimeStopwatch.IsRunning Then
                    oLEAPWorkbook.ActiveTimeStopwatch.Start()
                    _logger.Debug($"[AUTOTIME] ActiveTime Recording STARTED, Workbook: {oLEAPWorkbook.Name}")
                Else
                    _logger.Debug($"[AUTOTIME] ActiveTimer is already running, Workbook: {oLEAPWorkbook.Name}")
                End If
                timerStarted = True
                IdleDetectionServiceManager.Instance.SetActiveDocument(True, oLEAPWorkbook, workbook.FullName)
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        oLEAPWorkbook = Nothing
        Return timerStarted
    End Function

    Public Function WorkbookRenamed(oldName As String, workbook As Object) As Boolean
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        If GetExcelWorkbookFromCollection(oLEAPWorkbook, workbook) = LEAPFunctionResult.Success Then
            Return True
        Else
            ' Non-LEAP tracking is keyed by full name, so the key moves from oldName to the new
            ' FullName to keep timing continuous. LEAP workbooks return True with no update here.
            NonTalveRexumentService.Instance.UpdateDocumentName(oldName, workbook.FullName)
            Return False
        End If
    End Function

    Public Sub ExcelApplicationWindowDeactivate(workbook As Object)
        Dim oLEAPWorkbook As LEAPWorkbook = Nothing
        Try
            If GetExcelWorkbookFromCollection(oLEAPWorkbook, workbook) <> LEAPFunctionResult.Success Then ' The workbook is not the RenmeNia Document
                NonTalveRexumentService.Instance.StopTimeTracking(workbook.FullName)
                ' The active document is cleared only when idle detection still points at this
                ' workbook's full name.
                If IdleDetectionServiceManager.Instance.ActiveDocumentWindowName = workbook.FullName Then _
                    IdleDetectionServiceManager.Instance.ClearActiveDocument(False) 'This is to handle the case where the user is busy and then selects a non RenmeNia document
                Exit Try
            End If

            ' TimeEntry is only stopped, never reset, so it keeps adding up across activations
            ' while ActiveTimeStopwatch is split into fragments.
            If oLEAPWorkbook.TimeEntry.IsRunning Then
                oLEAPWorkbook.TimeEntry.Stop()
                _logger.Debug($"[AUTOTIME] Time Recording STOPPED: {oLEAPWorkbook.TimeEntry.Elapsed}, Workbook: {oLEAPWorkbook.Name}")
            Else
                _logger.Debug($"[AUTOTIME] Timer has already stopped: {oLEAPWorkbook.TimeEntry.Elapsed}, Workbook: {oLEAPWorkbook.Name}")
            End If
            If oLEAPWorkbook.ActiveTimeStopwatch.IsRunning Then
                ' The fragment records the deactivation time and the elapsed active time, e.g. 12
                ' minutes active gives (now, 00:12:00). The stopwatch is then reset, so each
                ' activation becomes its own fragment.
                oLEAPWorkbook.ActiveTimeFragments.Add(New Contracts.Models.ActiveTimeFragment(DateTime.Now, oLEAPWorkbook.ActiveTimeStopwatch.Elapsed)) 'Adding a new timer to get the past work
                oLEAPWorkbook.ActiveTimeStopwatch.Reset()
                _logger.Debug($"[AUTOTIME] ActiveTime Recording STOPPED, Document: {oLEAPWorkbook.Name}")
            Else
                _logger.Debug($"[AUTOTIME] ActiveTimer has already stopped, Document: {oLEAPWorkbook.Name}")
            End If

            ' The active document is cleared only if it is still this workbook, so an activation
            ' of another document that arrived first is not undone.
            If IdleDetectionServiceManager.Instance.ActiveDocumentWindowName = oLEAPWorkbook.ExcelWorkbook.FullName Then _
                IdleDetectionServiceManager.Instance.ClearActiveDocument(False) 'This is to handle the case where the user is busy and then selects a RenmeNia document

        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        oLEAPWorkbook = Nothing
    End Sub

    ''' <summary>
    ''' Stops at the first LEAP workbook found with a running timer. When TimeEntry is running, only
    ''' it is stopped and ActiveTimeStopwatch is left alone. The stopwatch is stopped without being
    ''' reset or turned into a fragment.
    ''' </summary>
    Public Sub StopAutoTimeTimer(workbooks As IEnumerable(Of Object))
        For Each workbook As Interop.Excel.Workbook In workbooks
            Dim oLEAPWorkbook As LEAPWorkbook = Nothing
            If GetExcelWorkbookFromCollection(oLEAPWorkbook, workbook) = LEAPFunctionResult.Success Then
                If oLEAPWorkbook.TimeEntry.IsRunning Then
                    oLEAPWorkbook.TimeEntry.Stop()
                    _logger.Debug($"{Now:hh:mm:ss.ff} [AUTOTIME] [AUTOTIME - CORRECTION]Time Recording STOPPED: {oLEAPWorkbook.TimeEntry.Elapsed}, Workbook: {oLEAPWorkbook.Name}")
                    Exit For 'Only one document will be active at a time
                ElseIf oLEAPWorkbook.ActiveTimeStopwatch.IsRunning Then
                    oLEAPWorkbook.ActiveTimeStopwatch.Stop()
                    _logger.Debug($"{Now:hh:mm:ss.ff} [AUTOTIME] [AUTOTIME - CORRECTION]Time Recording STOPPED, Workbook: {oLEAPWorkbook.Name}")
                    Exit For 'Only one document will be active at a time
                End If
            End If
        Next
    End Sub

    Public Sub SendToTeams()
        Call ExcelEvent(ExcelAutomationAction.TeamsSendDocument)
    End Sub

    ''' <summary>
    '''     Presenting toolbar recovery information to the user
    '''     If the LEAPToolbar can't be found in the registry then
    '''     we may need to present it as an automation recovery 
    '''     option
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RaiseEventShowToolbarRecovery(oXML As XElement)
        RaiseEvent ShowToolbarRecovery(oXML)
    End Sub

    ''' <summary>
    '''     Close all open LEAP Workbooks before closing Excel
    ''' </summary>
    ''' <remarks>
    '''    Asycnc means that Excel can allow the user to cancel closing LEAP Workbooks
    ''' </remarks>
    Public Function CloseAllLEAPWorkbooks() As LEAPFunctionResult
        Dim lResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            ' Has the application been closed - think Outlook.
            If IsNothing(ExcelApplication) Then Return LEAPFunctionResult.Success
            ' This is a shutdown or logon/logoff problem
            If ActionInProgress <> ExcelAutomationAction.None Then Exit Try
            ' Have we closed all the workbooks
            If WorkbookCollection.Count = 0 Then
                Return LEAPFunctionResult.Success
            End If
            '
            ' Bring Excel back so the user can respond to any of themn
            ' trying to close the documents
            '
            Tools.WindowsAPI.WindowsAPI.ChangeApplicationWindow(Process.GetCurrentProcess().Id, Tools.WindowsAPI.WindowsAPI.ShowWindowCommands.SW_RESTORE)
            '
            ' Give the user some explanation
            '
            MsgBox(String.Format(My.Resources.MessageExcelCloseAllLEAPWorkbooks, My.AutomationSettings.ApplicationName), _
                MsgBoxStyle.Information Or MsgBoxStyle.SystemModal,
                My.AutomationSettings.ApplicationName)
            '
            ' Loop through the workbooks in the workbook and close them down
            ' there is no FOR EACH loop as we may have to close workbook collections
            ' should we have one - let's try and keep it object orientated
            '
            For iWorkbook As Integer = WorkbookCollection.Count - 1 To 0 Step -1
                Dim oLeapWB = WorkbookCollection(iWorkbook)
                'Bring the workbook to the front
                Tools.WindowsAPI.WindowsAPI.BringWindowToFront(oLeapWB.WindowHandle)
                If oLeapWB.AutomationWorkbookClose() <> LEAPFunctionResult.Success Then Exit Try
            Next
            '
            Return LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return lResult
    End Function

#End Region

End Module
End Namespace
