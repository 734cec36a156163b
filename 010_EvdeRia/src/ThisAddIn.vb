' Connects Excel application events to shared helpers and keeps the custom ribbon in step with
' whichever workbook is active. Opened and new workbooks are wrapped into
' Excel2013Miscellaneous.g_workbooks and registered for time tracking. Activation stops the
' autotime timers of the other tracked workbooks. An idle-detection service, initialised once,
' calls OnIdleTime and OnActivityResumption to pause and resume per-workbook timers. At most one
' insert-fields task pane exists per workbook GUID, and its width survives in My.Settings between
' openings. The shared fields (_logger, LEAPRibbon, m_oExcelApplication) are reached from both
' instance handlers and static methods, and the generated Initialize must build the pane
' collections before data binding calls BeginInit on them.
<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    'used for events on excel appplication
    Private Shared m_oExcelApplication As Microsoft.Office.Interop.Excel.Application = Nothing
    ''' <summary>
    ''' Shared logger that every catch block and every autotime trace writes to. The handlers call
    ''' it without a null check, so it has to be set before any Excel event can arrive.
    ''' </summary>
    Private Shared _logger As ElriZa.Services.Logging.ILogger
    Private Shared _AddinActive As Boolean = False

    Public Shared Property AddinActive() As Boolean
        Get
            Return _AddinActive
        End Get
        Set(ByVal value As Boolean)
            _AddinActive = value
        End Set
    End Property

    ''' <summary>
    ''' All task pane adds, removes and disposals in this class go through this shared collection on
    ''' the Excel helper, not through the generated CustomTaskPanes field below.
    ''' </summary>
    Public Shared ReadOnly Property LEAPCustomTaskPanes() As Microsoft.Office.Tools.CustomTaskPaneCollection
        Get
            Return BrilaTro.OfficeApplications.Excel.Excel.LeapCustomTaskPanes
        End Get
    End Property

    ''' <summary>
    ''' ShowHideControls and UpdateTeamsTabVisibility do nothing while this is Nothing, so ribbon
    ''' changes only take effect once a ribbon instance has been assigned here.
    ''' </summary>
    Private Shared _LEAPRibbon As RenmeNiaRibbon = Nothing

    Public Shared Property LEAPRibbon() As RenmeNiaRibbon
        Get
            Return _LEAPRibbon
        End Get
        Set(ByVal value As RenmeNiaRibbon)
            _LEAPRibbon = value
        End Set
    End Property

    ''' <summary>
    ''' One source of resources, so that UpdateLabels and the billable label in ShowHideControls
    ''' resolve text from the same resource file.
    ''' </summary>
    Private Shared Function GetResourceManager() As System.Resources.ResourceManager
        Return My.Resources.Resources.ResourceManager
    End Function

    ''' <summary>
    ''' Relabels every ribbon control from resources for the Excel host culture. Each key is the
    ''' control's name plus "_Label", so renaming a ribbon control means renaming its resource key
    ''' too. Both the culture-specific set and the default set are handed to every lookup. The
    ''' culture and resource sets are built outside the Try, so a failure there reaches the caller
    ''' instead of the error dialog.
    ''' </summary>
    Private Sub UpdateLabels()

        Dim oCultureInfo As System.Globalization.CultureInfo = BrilaTro.Modules.Misc.LanguageUtils.GetCurrentCultureInfo(ElriZa.Services.Contracts.Enums.HostApplicationTypes.MicrosoftExcel)
        Dim tempResourceManager As System.Resources.ResourceManager = GetResourceManager()
        Dim customResourceSet As System.Resources.ResourceSet = BrilaTro.Modules.Misc.LanguageUtils.GetResourceSet(tempResourceManager, oCultureInfo)
        Dim defaultResourceSet As System.Resources.ResourceSet = BrilaTro.Modules.Misc.LanguageUtils.GetDefaultResourceSet(tempResourceManager)

        Try
            ' If LEAPRibbon is Nothing, the first member access throws, which the Catch below logs
            ' and reports to the user.
            With LEAPRibbon

                'tab "Home"

                .TabHome_grpTalveRexumentControl.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHome_grpTalveRexumentControl_Label", customResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSaveClose.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSaveClose_Label", customResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSaveTimeRecording.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSaveTimeRecording_Label", customResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSave.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSave_Label", customResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnCancel.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnCancel_Label", customResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnUpdate.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnUpdate_Label", customResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnRename.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnRename_Label", customResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnDelete.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnDelete_Label", customResourceSet, defaultResourceSet)
                .TabHome__grpRenmeNiaActivity.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHome__grpRenmeNiaActivity_Label", customResourceSet, defaultResourceSet)
                .TabHomeActivity_btnIsBillable.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeActivity_btnIsBillable_Label", customResourceSet, defaultResourceSet)


                'tab "RenmeNia"
                .TabRenmeNia_grpTeams.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabRenmeNia_grpTeams_Label", customResourceSet, defaultResourceSet)
                .btnTeamsSendDocument.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnTeamsSendDocument_Label", customResourceSet, defaultResourceSet)

                .TabHome_grpAlbeRelControl.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHome_grpAlbeRelControl_Label", customResourceSet, defaultResourceSet)

                .TabHomeTalveRexumentControl_btnBringToFront.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnBringToFront_Label", customResourceSet, defaultResourceSet)

                .TabHomeAlbeRelControl_btnInsertField.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeAlbeRelControl_btnInsertField_Label", customResourceSet, defaultResourceSet)
                .TabHomeAlbeRelControl_btnToggle.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeAlbeRelControl_btnToggle_Label", customResourceSet, defaultResourceSet)

                .TabHomeTalveRexumentControl_btnDeleteField.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnDeleteField_Label", customResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnConvertToText.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnConvertToText_Label", customResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnReplaceReferences.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnReplaceReferences_Label", customResourceSet, defaultResourceSet)

                ' ShowHideControls makes this group visible exactly when the other groups are
                ' hidden (Not isTalveRexument), so its label is seen only in that state.
                .TabHome_grpLEAP.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHome_grpLEAP_Label", customResourceSet, defaultResourceSet)
                .TabHomeRenmeNia_btnSaveToLEAP.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeRenmeNia_btnSaveToLEAP_Label", customResourceSet, defaultResourceSet)

            End With
        Catch ex As Exception
            ' Labels assigned before the failing one keep their new text, and the rest keep
            ' whatever they had before.
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub

#Region "Events"

    ''' <summary>
    ''' Only lock and unlock change state; every other switch reason falls through with no effect.
    ''' The unlock branch treats ManualActivateOnComputerUnlock as a one-shot request. It clears the
    ''' flag before bringing the process forward, so later unlocks do not repeat the activation
    ''' unless something sets the flag again.
    ''' </summary>
    Public Sub SystemEvents_SessionSwitch(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionSwitchEventArgs)
        If e.Reason = Microsoft.Win32.SessionSwitchReason.SessionLock Then
            BrilaTro.TimeTracking.IsComputerLocked = True
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Computer LOCKED")
        ElseIf e.Reason = Microsoft.Win32.SessionSwitchReason.SessionUnlock Then
            BrilaTro.TimeTracking.IsComputerLocked = False
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Computer UNLOCKED")

            If BrilaTro.TimeTracking.ManualActivateOnComputerUnlock Then
                BrilaTro.TimeTracking.ManualActivateOnComputerUnlock = False
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Manually activating Excel Application on computer unlocked")
                BrilaTro.Tools.Toolbox.BringToFrontCurrentProcess()
            End If
        End If
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets each cleanup step run even when an earlier one throws. The
    ''' handlers are detached first, so no toolbar refresh or session event reaches the add-in while
    ''' its panes and application references are being torn down.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

        On Error Resume Next
        RemoveHandler BrilaTro.OfficeApplications.Excel.Excel.RefreshLEAPToolbar, AddressOf ShowHideControls
        RemoveHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch


        ' Runs before the pane collection is disposed below.
        BrilaTro.AddinAccessable.CleanUp()


        ' After disposal the shared collection is set to Nothing, so LEAPCustomTaskPanes returns
        ' Nothing from here on and any later pane call would fail inside its own Try.
        If Not IsNothing(BrilaTro.OfficeApplications.Excel.Excel.LeapCustomTaskPanes) Then
            BrilaTro.OfficeApplications.Excel.Excel.LeapCustomTaskPanes.Dispose()
            BrilaTro.OfficeApplications.Excel.Excel.LeapCustomTaskPanes = Nothing
        End If

        ' Both references to the Excel Application are cleared, so neither this class nor the
        ' Excel helper keeps the COM object reachable after shutdown.
        m_oExcelApplication = Nothing
        BrilaTro.OfficeApplications.Excel.Excel.ExcelApplication = Nothing

        MyBase.Dispose()

    End Sub


    ''' <summary>
    ''' Any edit on any sheet of any workbook lands here. The sheet and range arguments are ignored
    ''' and only a general change notification is forwarded.
    ''' </summary>
    Private Sub Application_SheetChange(ByVal Sh As Object, ByVal Target As Microsoft.Office.Interop.Excel.Range)
        BrilaTro.OfficeApplications.Excel.Excel.WorkSheetChange()
    End Sub

    ''' <summary>
    ''' The steps run in this order: the billable-attachment check on the full path, a ribbon
    ''' refresh, then timer handling. Timer handling applies only to workbooks found in g_workbooks,
    ''' and the match relies on Excel2013Workbook.Equals accepting a raw Workbook.
    ''' </summary>
    Private Sub Application_WorkbookActivate(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook)
        BrilaTro.AutotimeAttachment.CheckIfBillableAttachment(Wb.FullName)

        'Added to ensure that the LEAP control disappears
        'when the user selects a file that is not a lec file
        'in a folder with lec files by using the Open dialog box

        ShowHideControls()

        _logger.Debug($"{Now:hh:mm:ss.ff} [AUTOTIME] [WorkbookActivate event]")

        Dim tmpWB As Excel2013Workbook = Excel2013Miscellaneous.g_workbooks.Find(Function(a) a.Equals(Wb))

        If tmpWB IsNot Nothing Then
            ' The query is deferred and is evaluated when StopAutoTimeTimer enumerates it. For
            ' example, with tracked workbooks A, B and C and C activated, it yields A.WorkBook and
            ' B.WorkBook. Those timers are stopped before C is told it was activated.
            Dim tmpWblist As IEnumerable(Of Object) = From otherWorkbook As Excel2013Workbook In Excel2013Miscellaneous.g_workbooks Where Not otherWorkbook.Equals(Wb) Select otherWorkbook.WorkBook
            BrilaTro.OfficeApplications.Excel.Excel.StopAutoTimeTimer(tmpWblist)

            tmpWB.TriggerFromWorkbookActivateEvent()
        End If

    End Sub

    ''' <summary>
    ''' The pane is closed before the Excel helper runs, even if the helper then sets Cancel and the
    ''' workbook stays open. The pane is located by GetWorkbookGUID, which takes no workbook
    ''' argument, rather than by Wb.
    ''' </summary>
    Private Sub Application_WorkbookBeforeClose(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook, ByRef Cancel As Boolean)
        BrilaTro.AutotimeAttachment.SendXMLIfBillableAttachment(Wb.FullName)

        CloseCustomTaskPane()
        BrilaTro.OfficeApplications.Excel.Excel.WorkbookBeforeClose(Wb, Cancel)

        'If All workbooks are closed
        If Cancel = False AndAlso BrilaTro.OfficeApplications.Excel.Excel.ExcelApplication?.Workbooks.Count = 1 Then
            ElriZa.Services.IdleDetectionServiceManager.Instance.ClearActiveDocument(False)
        End If
    End Sub

    ''' <summary>
    ''' Protected View windows are not Workbook objects, so the path is rebuilt from SourcePath and
    ''' SourceName. It matches the path built in the open handler below, so both billable-attachment
    ''' calls see the same file name.
    ''' </summary>
    Private Sub Application_ProtectedViewWindowBeforeClose(PvWindow As Microsoft.Office.Interop.Excel.ProtectedViewWindow,
                                                           Reason As Microsoft.Office.Interop.Excel.XlProtectedViewCloseReason,
                                                           ByRef Cancel As Boolean)

        BrilaTro.AutotimeAttachment.SendXMLIfBillableAttachment(System.IO.Path.Combine(PvWindow.SourcePath, PvWindow.SourceName))

    End Sub

    Private Sub Application_ProtectedViewWindowOpen(PvWindow As Microsoft.Office.Interop.Excel.ProtectedViewWindow)
        BrilaTro.AutotimeAttachment.CheckIfBillableAttachment(System.IO.Path.Combine(PvWindow.SourcePath, PvWindow.SourceName))
    End Sub

    ''' <summary>
    ''' Cancel is passed ByRef, so the helper can stop the save by setting it.
    ''' </summary>
    Private Sub Application_WorkbookBeforeSave(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean)
        BrilaTro.OfficeApplications.Excel.Excel.WorkbookBeforeSave(Wb, SaveAsUI, Cancel)
    End Sub

    ''' <summary>
    ''' Unlike WorkbookOpen, a new workbook is always registered with NonTalveRexumentService, with
    ''' no GUID check. Idle detection also starts whether or not the Excel helper holds an
    ''' application reference.
    ''' </summary>
    Private Sub Application_NewWorkbook(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook)
        Dim tmpWorkbook = New Excel2013Workbook(workbook)
        Excel2013Miscellaneous.g_workbooks.Add(tmpWorkbook)
        Dim workbookAdded As Boolean = ElriZa.Services.NonTalveRexumentService.Instance.AddDocument(workbook.FullName)
        _logger.Debug($"Application_NewWorkbook: workbookAdded = {workbookAdded} Name = {workbook.Name}")
        StartIdleDetection()
    End Sub

    Private Sub Application_WorkbookOpen(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook)

        _logger.Debug($"Application_WorkbookOpen:{workbook.Name}")
        Try

            ' The wrapper goes into g_workbooks for every opened workbook, whether or not it is
            ' then registered as a plain document.
            Dim tmpWorkbook = New Excel2013Workbook(workbook)

            Excel2013Miscellaneous.g_workbooks.Add(tmpWorkbook)
            ' The workbook is registered as a plain document unless it has a non-empty GUID that
            ' WorkbookCollection already holds. For example, an empty GUID, or a GUID not in the
            ' collection, leads to AddDocument with the full path.
            Dim workbookGUID As Guid = BrilaTro.OfficeApplications.Excel.Excel.GetWorkbookGUID()
            If workbookGUID <> Guid.Empty AndAlso BrilaTro.OfficeApplications.Excel.Excel.WorkbookCollection.Any(Function(x) x.WorkbookGUID = workbookGUID) Then
                ' Do nothing
            Else
                Dim workbookAdded As Boolean = ElriZa.Services.NonTalveRexumentService.Instance.AddDocument(workbook.FullName)
                _logger.Debug($"Application_WorkbookOpen: workbookAdded = {workbookAdded} Name = {workbook.Name}")
            End If

            ' Idle detection is started only after the Excel helper has been given the application
            ' reference.
            If BrilaTro.OfficeApplications.Excel.Excel.ExcelApplication IsNot Nothing Then
                StartIdleDetection()
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try


    End Sub

    ''' <summary>
    ''' Initialisation happens once per session because of HasBeenInitialized, so the idle setting
    ''' is read only at the first call and later changes are not picked up. The setting is in
    ''' minutes and is converted to milliseconds. For example, 10 minutes gives 10 * 60 * 1000 =
    ''' 600000, checked on a 5000 ms cycle.
    ''' </summary>
    Private Sub StartIdleDetection()
        _logger.Debug($"StartIdleDetection")
        If Not ElriZa.Services.IdleDetectionServiceManager.Instance.HasBeenInitialized Then
            _logger.Debug($"IdleDetectionServiceManager not yet initialized")
            Dim idleTime = BrilaTro.OfficeApplications.Excel.ExcelMiscellaneous.GetGeneralSettings().AutoTimeIdleTimeInMinutes * 60 * 1000
            Dim detectionCycleTime As Double = 5000
            _logger.Debug($"initialize IdleDetectionServiceManager")
            ElriZa.Services.IdleDetectionServiceManager.Instance.Initialize(AddressOf OnIdleTime, AddressOf OnActivityResumption, idleTime, detectionCycleTime)
        End If
    End Sub

    ''' <summary>
    ''' For template-backed workbooks, the time entry is stopped and the running active-time stretch
    ''' is closed off as a fragment. For any other document, tracking is stopped through
    ''' NonTalveRexumentService, keyed by the active window name.
    ''' </summary>
    Private Sub OnIdleTime()
        _logger.Debug($"[AUTOTIME] [Idle Detection] OnIdleTime.")
        If ElriZa.Services.IdleDetectionServiceManager.Instance.IsTalveRexument Then
            ' DirectCast throws if Document is not a LEAPWorkbook, so IsTalveRexument must agree
            ' with the type of Document.
            Dim wb As BrilaTro.OfficeApplications.Excel.LEAPWorkbook = DirectCast(ElriZa.Services.IdleDetectionServiceManager.Instance.Document, BrilaTro.OfficeApplications.Excel.LEAPWorkbook)

            If wb.TimeEntry.IsRunning Then
                wb.TimeEntry.Stop()
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] Time recording STOPPED. {wb.TimeEntry.Elapsed}, Workbook:{wb.Name}")
            End If
            If wb.ActiveTimeStopwatch.IsRunning Then
                ' The fragment records the current time and the stopwatch's elapsed span. For
                ' example, after 7 minutes of activity it holds (now, 00:07:00). Reset then zeroes
                ' and stops the stopwatch, so the next Start begins a new stretch rather than
                ' adding to the old one.
                Dim activeTimeFragment As New ElriZa.Services.Contracts.Models.ActiveTimeFragment(DateTime.Now, wb.ActiveTimeStopwatch.Elapsed)
                wb.ActiveTimeFragments.Add(activeTimeFragment)
                wb.ActiveTimeStopwatch.Reset()
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] ActiveTime recording Reset, Workbook:{wb.Name}")
            End If
        Else
            ElriZa.Services.NonTalveRexumentService.Instance.StopTimeTracking(ElriZa.Services.IdleDetectionServiceManager.Instance.ActiveDocumentWindowName)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors OnIdleTime. Each timer is started only if it is not already running, so a repeated
    ''' resumption call does not restart a running timer. Other documents resume tracking through
    ''' NonTalveRexumentService by window name.
    ''' </summary>
    Private Sub OnActivityResumption()
        _logger.Debug($"[AUTOTIME] [Idle Detection] OnActivityResumption.")
        If ElriZa.Services.IdleDetectionServiceManager.Instance.IsTalveRexument Then
            Dim wb As BrilaTro.OfficeApplications.Excel.LEAPWorkbook = DirectCast(ElriZa.Services.IdleDetectionServiceManager.Instance.Document, BrilaTro.OfficeApplications.Excel.LEAPWorkbook)
            If Not wb.TimeEntry.IsRunning Then
                wb.TimeEntry.Start()
                _logger.Debug($"[AUTOTIME] [Idle Detection] Time recording RESUMED. Workbook:{wb.Name}")
            End If
            If Not wb.ActiveTimeStopwatch.IsRunning Then
                wb.ActiveTimeStopwatch.Start()
                _logger.Debug($"[AUTOTIME] [Idle Detection] ActiveTime recording RESUMED. Workbook:{wb.Name}")
            End If
        Else
            ElriZa.Services.NonTalveRexumentService.Instance.StartTimeTracking(ElriZa.Services.IdleDetectionServiceManager.Instance.ActiveDocumentWindowName)
        End If
    End Sub

    ''' <summary>
    ''' Exits without a message when the current workbook has no GUID or has no pane. Otherwise it
    ''' saves the pane width first, so that ShowInsertCustomTaskPane can reopen it at the same size,
    ''' and then removes the pane from the shared collection before disposing it.
    ''' </summary>
    Public Shared Sub CloseCustomTaskPane()
        Dim tempCustomTaskPane As Microsoft.Office.Tools.CustomTaskPane = Nothing
        Dim tmpGUID As Guid = Nothing

        Try
            tmpGUID = BrilaTro.OfficeApplications.Excel.Excel.GetWorkbookGUID()
            If tmpGUID = Guid.Empty Then
                Exit Sub
            End If

            tempCustomTaskPane = Excel2013Miscellaneous.ReturnCustomTaskPane(tmpGUID)

            If IsNothing(tempCustomTaskPane) Then
                Exit Sub
            End If

            'Store the current Width of the CTP Insert/ USe a Field in settings class variable
            With My.Settings
                .CTP_InsertFieldWidth = tempCustomTaskPane.Width
                .Save()
            End With

            BrilaTro.OfficeApplications.Excel.Excel.LeapCustomTaskPanes.Remove(tempCustomTaskPane)

            tempCustomTaskPane.Dispose()
            tempCustomTaskPane = Nothing
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub

    ''' <summary>
    ''' Keeps at most one insert-fields pane per workbook GUID. When a pane already exists, the
    ''' early Exit still runs the Finally block with tempCustomTaskPane set, so the existing pane is
    ''' resized to the stored width and made visible again. A new pane is built only when the
    ''' workbook lookup returns 0.
    ''' </summary>
    Public Shared Sub ShowInsertCustomTaskPane()
        Dim tempCustomTaskPane As Microsoft.Office.Tools.CustomTaskPane = Nothing
        Dim tmpGUID As Guid = Nothing

        ' The presenter is created before the Try, so a failure in its constructor is not caught
        ' by this method's handler.
        Dim presenter As ElriZa.Robin.Facade.WPFCustomPaneFacadeService = New ElriZa.Robin.Facade.WPFCustomPaneFacadeService

        Try
            tmpGUID = BrilaTro.OfficeApplications.Excel.Excel.GetWorkbookGUID()
            If tmpGUID = Guid.Empty Then
                Exit Sub
            End If

            tempCustomTaskPane = Excel2013Miscellaneous.ReturnCustomTaskPane(tmpGUID)

            If Not IsNothing(tempCustomTaskPane) Then
                Exit Sub
            End If

            Dim oWorkbook As BrilaTro.OfficeApplications.Excel.LEAPWorkbook = Nothing
            If BrilaTro.OfficeApplications.Excel.ExcelMiscellaneous.GetExcelWorkbookFromCollection(Guid.Empty, oWorkbook) <> 0 Then
                Exit Sub
            End If


            Dim fieldsInput As New ElriZa.Robin.ExcelFields.ExcelFieldsUserControlInput
            fieldsInput.WindowIcon = BrilaTro.My.AutomationSettings.ApplicationIcon
            fieldsInput.CurrentDocument = oWorkbook.GetLeapWorkbookInfo
            fieldsInput.ContentDevelopmentEnabled = BrilaTro.My.AutomationSettings.ContentDevelopmentEnabled
            fieldsInput.Mode = ElriZa.Services.Contracts.Enums.InsertFieldsMode.InsertFields

            Dim control As System.Windows.Forms.UserControl = presenter.CreateExcelFieldsTaskPane(fieldsInput)
            ' The VisibleChanged hook below makes hiding the pane dispose it, so the next call to
            ' this method builds a fresh one.
            tempCustomTaskPane = BrilaTro.OfficeApplications.Excel.Excel.LeapCustomTaskPanes.Add(control, "LEAP Document Automation")
            AddHandler tempCustomTaskPane.VisibleChanged, AddressOf InsertField_VisibleChanged
            ' This clears only the local reference; the pane still holds the control.
            control = Nothing
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        Finally
            ' Width is set before Visible, so the pane appears at the saved size. This block also
            ' runs when an exception is thrown after the pane was added, so a half-configured pane
            ' is still shown.
            If Not IsNothing(tempCustomTaskPane) Then
                tempCustomTaskPane.Width = My.Settings.CTP_InsertFieldWidth
                tempCustomTaskPane.Visible = True
                tempCustomTaskPane = Nothing
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Both show flags stay False unless the active workbook is found in the collection, which
    ''' hides the activity group, the billable button and the save-time button. isTalveRexument
    ''' comes from ShowLEAPRibbon, independently of that lookup.
    ''' </summary>
    Public Shared Sub ShowHideControls()

        Dim isTalveRexument As Boolean = False
        Dim showAutoTimeButton, showSaveTimeButton As Boolean


        Try

            If IsNothing(LEAPRibbon) Then
                Exit Sub
            End If

            Dim tmpWorkbook As BrilaTro.OfficeApplications.Excel.LEAPWorkbook = Nothing
            If BrilaTro.OfficeApplications.Excel.ExcelMiscellaneous.GetExcelWorkbookFromCollection(Guid.Empty, tmpWorkbook) = BrilaTro.LEAPFunctionResult.Success Then

                Dim bIsPrecedent As Boolean = tmpWorkbook.IsPrecedent

                ' All four conditions must hold: no override, a time-recorded matter, autotime
                ' enabled globally, and not a precedent.
                showAutoTimeButton = (Not tmpWorkbook.TimeTrackerOverride) AndAlso tmpWorkbook.TimeRecordedMatter AndAlso BrilaTro.Public.PublicInformation.AutoTimeEnabled AndAlso Not tmpWorkbook.IsPrecedent

                ' Both services are resolved from the locator on every call, so a change in firm
                ' or feature settings shows up at the next refresh.
                Dim bIsEnterpriseFirm As Boolean = ElriZa.Services.DI.ServiceLocator.Resolve(Of ElriZa.Services.Contracts.IFirmService).IsEnterpriseFirm
                Dim hasAccounting As Boolean = ElriZa.Services.DI.ServiceLocator.Resolve(Of ElriZa.Services.Contracts.IFeatureListService).HasAccounting

                ' For example, a non-precedent workbook at an enterprise firm shows the button. A
                ' non-enterprise firm with accounting and autotime off also shows it. A precedent
                ' at a non-enterprise firm with autotime on hides it.
                showSaveTimeButton = (Not bIsPrecedent AndAlso bIsEnterpriseFirm) OrElse (hasAccounting AndAlso Not BrilaTro.Public.PublicInformation.AutoTimeEnabled)
            End If

            isTalveRexument = BrilaTro.OfficeApplications.Excel.Excel.ShowLEAPRibbon

            'tab "Home"

            LEAPRibbon.TabHome_grpTalveRexumentControl.Visible = isTalveRexument

            LEAPRibbon.TabHome_grpAlbeRelControl.Visible = isTalveRexument

            LEAPRibbon.TabRenmeNia_grpTeams.Visible = isTalveRexument

            LEAPRibbon.TabHome_grpLEAP.Visible = Not isTalveRexument

            LEAPRibbon.TabHome__grpRenmeNiaActivity.Visible = showAutoTimeButton

            LEAPRibbon.TabHomeTalveRexumentControl_btnSaveTimeRecording.Visible = showSaveTimeButton

            LEAPRibbon.TabHomeActivity_btnIsBillable.Visible = showAutoTimeButton

            ' The billable toggle image and text are refreshed only when autotime is on and a
            ' workbook was found; otherwise the button keeps its previous look.
            If BrilaTro.Public.PublicInformation.AutoTimeEnabled AndAlso tmpWorkbook IsNot Nothing Then
                LEAPRibbon.TabHomeActivity_btnIsBillable.Image = IIf(tmpWorkbook.IsBillable, BrilaTro.Images.PublicImages.Image_Toggle_On, BrilaTro.Images.PublicImages.Image_Toggle_Off)
                LEAPRibbon.TabHomeActivity_btnIsBillable.Label = BrilaTro.LabelUtils.GetBillableTextFromResourceFile(tmpWorkbook.IsBillable, ElriZa.Services.Contracts.Enums.HostApplicationTypes.MicrosoftExcel, GetResourceManager())
            End If

            ' The tip is rebuilt on every refresh from ApplicationName.
            LEAPRibbon.TabHomeTalveRexumentControl_btnBringToFront.SuperTip = $"This will make the {BrilaTro.Public.PublicInformation.ApplicationName} application window the foremost window."

            ' Saving is enabled only while this class holds an application reference and at least
            ' one workbook is open; with no reference the button is disabled.
            If Not IsNothing(m_oExcelApplication) Then
                LEAPRibbon.TabHomeRenmeNia_btnSaveToLEAP.Enabled = m_oExcelApplication.Workbooks.Count > 0
            Else
                LEAPRibbon.TabHomeRenmeNia_btnSaveToLEAP.Enabled = False
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub

    ''' <summary>
    ''' Lets other code show or hide the Teams group directly. Errors are logged and shown to the
    ''' user, and the call does nothing while no ribbon is assigned.
    ''' </summary>
    Public Shared Sub UpdateTeamsTabVisibility(isVisible As Boolean)
        Try
            If Not IsNothing(LEAPRibbon) Then
                ' The next ShowHideControls call sets this group back to match isTalveRexument.
                LEAPRibbon.TabRenmeNia_grpTeams.Visible = isVisible
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the user closes the pane, which hides it. CloseCustomTaskPane then saves the width
    ''' and disposes the pane, which it finds again by the current workbook GUID rather than from
    ''' oPane. Failures here are only logged, with no dialog.
    ''' </summary>
    Private Shared Sub InsertField_VisibleChanged(oPane As Microsoft.Office.Tools.CustomTaskPane, e As EventArgs)
        Try
            If oPane.Visible = False Then
                CloseCustomTaskPane()
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' WorkbookActivate also calls ShowHideControls, so switching between workbooks refreshes the
    ''' ribbon once for the old workbook and once for the new one.
    ''' </summary>
    Private Sub Application_WorkbookDeactivate(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook)
        ShowHideControls()
    End Sub

#End Region

    ''' <summary>
    ''' This is the add-in's own generated collection. It is separate from the shared
    ''' LeapCustomTaskPanes that the pane methods above use.
    ''' </summary>
    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection

    Friend WithEvents VstoSmartTags As Microsoft.Office.Tools.SmartTagCollection

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")>
    Friend WithEvents Application As Global.Microsoft.Office.Interop.Excel.Application

    ''' <summary>
    ''' Globals.Factory must be set here, because InitializeControls builds both collections through
    ''' it during Initialize.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Excel.ApplicationFactory, ByVal serviceProvider As Global.System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        Globals.Factory = factory
        AddHandler Me.Startup, AddressOf ThisAddIn_Startup
    End Sub

    ''' <summary>
    ''' The steps are order-dependent. The host Application and Globals.ThisAddIn are set first, and
    ''' InitializeControls must create the collections before BeginInitialization calls BeginInit on
    ''' them.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Me.Application = Me.GetHostItem(Of Global.Microsoft.Office.Interop.Excel.Application)(GetType(Global.Microsoft.Office.Interop.Excel.Application), "Application")
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub FinishInitialization()
        Me.OnStartup()
    End Sub

    ''' <summary>
    ''' BeginInit and EndInit bracket data binding. EndInitialization closes them in the reverse
    ''' order of opening.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub InitializeDataBindings()
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    ''' <summary>
    ''' Cached data is filled only when a data host exists and its cache has been initialised;
    ''' otherwise the step is skipped.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeCachedData()
        If Me.DataHost IsNot Nothing AndAlso Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BindToData()
    End Sub

    ''' <summary>
    ''' This method and the other caching helpers below pass Me and the member name through to
    ''' DataHost and add no logic of their own.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
        Me.VstoSmartTags.BeginInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub EndInitialization()
        Me.VstoSmartTags.EndInit()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    ''' <summary>
    ''' Both collections are created with Me as owner, and the BeginInit, EndInit and OnShutdown
    ''' steps rely on them being non-null.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeControls()
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
        Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    ''' <summary>
    ''' The generated collections are disposed before the base shutdown runs. This is separate from
    ''' the shared pane collection that ThisAddIn_Shutdown disposes.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub OnShutdown()
        Me.VstoSmartTags.Dispose()
        Me.CustomTaskPanes.Dispose()
        MyBase.OnShutdown()
    End Sub

End Class
