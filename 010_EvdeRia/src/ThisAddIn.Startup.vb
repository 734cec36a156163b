Imports System.Net
Imports Microsoft.Win32

Partial Public NotInheritable Class ThisAddIn

    '---------------------------------------------------------------------------------------------------
    ' Procedure : ThisAddIn_Startup
    ' Purpose   : Initialise the add-in: services, the core for Excel, Excel's events and the ribbon.
    '---------------------------------------------------------------------------------------------------
    Private Sub ThisAddIn_Startup(sender As Object, e As EventArgs)
        _logger = ElriZa.Services.Logging.LoggerFactory.Create("ThisAddIn")
        Try
            _logger.Debug("ThisAddIn_Startup called")
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            DependencyInjection.Bootstrap()
            BrilaTro.Public.DirectoryPaths.PublicDirectoryPaths.RefreshLeapServicePathReferences()

            ' The core reads the application and the task panes through the Excel module.
            m_oExcelApplication = Me.Application
            BrilaTro.OfficeApplications.Excel.Excel.LeapCustomTaskPanes = Me.CustomTaskPanes
            BrilaTro.OfficeApplications.Excel.Excel.ExcelApplication = m_oExcelApplication

            ' Without the core nothing is hooked up and the add-in stays inactive.
            If BrilaTro.AddinAccessable.Initialise(ElriZa.Services.Contracts.Enums.HostApplicationTypes.MicrosoftExcel) <> BrilaTro.LEAPFunctionResult.Success Then
                _logger.Error("The add-in failed to initialise.")
                Exit Try
            End If

            ' WorkbookOpen and NewWorkbook come before WorkbookActivate, as Excel raises them.
            AddHandler m_oExcelApplication.WorkbookOpen, AddressOf Application_WorkbookOpen
            AddHandler m_oExcelApplication.NewWorkbook, AddressOf Application_NewWorkbook
            AddHandler m_oExcelApplication.WorkbookActivate, AddressOf Application_WorkbookActivate
            AddHandler m_oExcelApplication.WorkbookDeactivate, AddressOf Application_WorkbookDeactivate
            AddHandler m_oExcelApplication.WorkbookBeforeClose, AddressOf Application_WorkbookBeforeClose
            AddHandler m_oExcelApplication.WorkbookBeforeSave, AddressOf Application_WorkbookBeforeSave
            AddHandler m_oExcelApplication.SheetChange, AddressOf Application_SheetChange
            AddHandler m_oExcelApplication.ProtectedViewWindowOpen, AddressOf Application_ProtectedViewWindowOpen
            AddHandler m_oExcelApplication.ProtectedViewWindowBeforeClose, AddressOf Application_ProtectedViewWindowBeforeClose
            AddHandler BrilaTro.OfficeApplications.Excel.Excel.RefreshLEAPToolbar, AddressOf ShowHideControls
            AddHandler SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch

            AddinActive = True

            ' Office loads the ribbon before Startup; labels need it.
            If LEAPRibbon IsNot Nothing Then UpdateLabels()
            ShowHideControls()

            If BrilaTro.AddinAccessable.CompleteStartup() <> BrilaTro.LEAPFunctionResult.Success Then
                _logger.Error("The add-in failed to complete its start-up.")
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
        _logger.Debug($"ThisAddIn_Startup: active = {AddinActive}")
    End Sub

End Class
