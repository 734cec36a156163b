' Sets up the ribbon when it loads. The ribbon controls are declared as event-bound fields. The
' Load handler creates the logger, sets which groups are visible and which controls are enabled,
' and assigns icons, labels and handlers. It then starts a theme watcher whose callback sets the
' dark-mode flag and reassigns the icons. Next it registers the ribbon with ThisAddIn and sets the
' timer button from the current document's elapsed activity time. Last, it subscribes to timer
' state changes unless _robinOpened is set.
Imports BrilaTro
Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports Microsoft.Office.Tools.Ribbon

Partial Public Class RenmeNiaRibbon
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

#Enable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' WithEvents lets handler methods bind to these controls' events through Handles clauses.
    ''' </summary>
    Public WithEvents TabRenmeNia_grpRenmeNiaExpressWordbill As RibbonGroup
    Public WithEvents RenmeNiaExpressWordbill_btnLaunchTableEditor As RibbonButton
    Public WithEvents RenmeNiaExpressWordbill_btnInsert As RibbonButton
    Public WithEvents RenmeNiaEditing_btnChangeMatterData As RibbonButton
    Friend WithEvents RenmeNia_grpDocumentControl As RibbonGroup
    Public WithEvents RenmeNiaExpressWordbill_btnInsertRapidPayFooter As RibbonButton
    Friend WithEvents Box1 As RibbonBox
    Public WithEvents RenmeNiaAdvancedFunctions_btnRename As RibbonButton
    Public WithEvents TabHomeTalveRexumentControl_btnRenameSaveClose As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnCheckFields As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnInsertNewFields As RibbonButton
    Public WithEvents btnShowInvoiceInsertFieldPane As RibbonButton
    Friend WithEvents TabRenmeNia_grpRenmeNiaInvoice As RibbonGroup
    Friend WithEvents RenmeNiaDocumentControl_btnShareDocument As RibbonButton
    Public WithEvents btnShowTableFieldProperties As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnCc As RibbonButton
    Public WithEvents btnShowFieldProperties As RibbonButton
    Public WithEvents btnFormatFields As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnFeedback As RibbonButton
    Friend WithEvents TabRenmeNia_grpFeedback As RibbonGroup
    Public WithEvents btnInsertClause As RibbonButton
    Friend WithEvents RenmeNiaActivity_btnIsBillable As RibbonButton
    Friend WithEvents TabHomeTalveRexumentControl_btnBillable As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnShadeContentControls As RibbonButton
    Friend WithEvents RenmeNiaAdvancedFunctions_btnEmailAsLink As RibbonButton
    Public WithEvents TabHome_grpRecoverToolbar As RibbonGroup
    Public WithEvents TabHomeRecoverToolbar_btnRecoverToolbar As RibbonButton
    Friend WithEvents TabRenmeNia_grpTeams As RibbonGroup
    Public WithEvents btnTeamsSendDocument As RibbonButton
    Friend WithEvents RenmeNiaActivity_btnTimer As RibbonButton

    Private Sub RenmeNiaRibbon_Load(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs) Handles MyBase.Load
        ' The logger must be created first, because every later step reports its errors through
        ' _logger.
        _logger = LoggerFactory.Create(MODULE_NAME)
        _logger.Debug("RenmeNiaRibbon_Load called")
        PrepareOfficeRibbonControls()
        ' UpdateTheme is passed as the callback. It runs only after the controls above have their
        ' first icons.
        ThemeWatcher.Start(AddressOf UpdateTheme)

        ' The ribbon is stored on and registered with ThisAddIn before the timer button is set up.
        ThisAddIn.BrilaTroRibbon = Me
        ThisAddIn.RegisterRibbon(Me)
        InitializeStartTimerButton()
        If Not _robinOpened Then
            ThisAddIn.SubscribeToTimerStateChangeEvent()
        End If
        _logger.Debug("RenmeNiaRibbon_Load Finished.")
    End Sub

    Private Sub InitializeStartTimerButton()
        Try
            Dim currentTalveRexument = ThisAddIn.GetCurrentTalveRexument()
            If currentTalveRexument IsNot Nothing Then
                ' An activity counts as timed only if its properties exist and TimeElapsed is
                ' above zero. For example, five minutes elapsed gives True, while Nothing or
                ' TimeSpan.Zero gives False.
                Dim isActivityTimed = currentTalveRexument.AdvancedActivityProperties IsNot Nothing AndAlso currentTalveRexument.AdvancedActivityProperties.TimeElapsed > TimeSpan.Zero
                Call UpdateStartTimerButton(isActivityTimed)

                ' Keeps the document's running flag matching the button state just shown.
                currentTalveRexument.IsTimerRunning = isActivityTimed
            Else
                ' With no current document, the button shows the stop-timer image.
                RenmeNiaActivity_btnTimer.Image = Images.PublicImages.Image_Stop_Timer

            End If
        Catch ex As Exception
            ' The exception is logged and not rethrown, so loading goes on without the timer
            ' state.
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    Private Sub PrepareOfficeRibbonControls()
        Try
            TabHome_grpTalveRexumentControl.Visible = False
            TabRenmeNia.Visible = False
            TabHome_grpRenmeNia.Visible = True
            TabHome_grpRecoverToolbar.Visible = False
            TabRenmeNia_grpTeams.Visible = False

            ' Whether controls are enabled depends on whether Word's AutoExec has already fired.
            EnableDisableControls(OfficeApplications.Word.Word.AutoExecHasFired)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        ' These three calls are outside the Try, so they run even if the visibility setup failed.
        ' Any exception they raise reaches the Load handler.
        AssignIcons()
        AssignLabels()
        AddEventHandlers()

    End Sub

    Private Sub UpdateTheme(useDarkMode As Boolean)
        Try
            ' The flag is set before AssignIcons so that the icons are reassigned under the new
            ' theme setting.
            Images.PublicImages.UseDarkMode = useDarkMode
            AssignIcons()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub
End Class
