' Builds the add-in's Excel ribbon and routes each button or dialog-launcher click to BrilaTro
' Excel operations, InterfaceToUI dialogs or ThisAddIn task-pane calls. On load it creates the
' logger, hides three groups, sets icons and labels, and wires every control event through
' CorrelationIdUtil.CorrelatedEventHandler. It then starts a theme watcher whose callback resets
' the dark-mode flag and reapplies icons, publishes itself as ThisAddIn.LEAPRibbon, and asks
' ThisAddIn to show or hide controls. Most click handlers first pass the sender's id to
' Extension.SendEventNameToGoogle and then delegate. The shared _logger is used by every catch
' block, so Load must run before any other member.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Robin
Imports BrilaTro
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Public Class RenmeNiaRibbon

#Region " Init "
   ''' <summary>
   ''' Assigned only in RenmeNiaRibbon_Load; any member that reaches a catch block before Load has
   ''' run would find it Nothing.
   ''' </summary>
   Private _logger As ILogger

   Private Sub RenmeNiaRibbon_Load(ByVal sender As System.Object, ByVal e As RibbonUIEventArgs) Handles MyBase.Load
      ' Must come before PrepareOfficeRibbonControls, because the catch blocks in that method and
      ' the ones it calls log through _logger.
      _logger = LoggerFactory.Create("RenmeNiaRibbon")
      _logger.Debug("RenmeNiaRibbon_Load called")

      ' Icons are set here first; the watcher callback below only reapplies them with the
      ' dark-mode flag updated.
      PrepareOfficeRibbonControls()
      ThemeWatcher.Start(AddressOf UpdateTheme)

      ' The ribbon instance is published to ThisAddIn before ShowHideControls runs, and only after
      ' all controls are set up and wired.
      ThisAddIn.LEAPRibbon = Me

      ThisAddIn.ShowHideControls()

      _logger.Debug("RenmeNiaRibbon_Load Finished.")
   End Sub

   Private Sub PrepareOfficeRibbonControls()

      ' Only the visibility changes are guarded here, so a failure is logged and icons, labels and
      ' handlers are still set below.
      Try

         Me.TabHome_grpTalveRexumentControl.Visible = False
         Me.TabHome_grpAlbeRelControl.Visible = False
         Me.TabRenmeNia_grpTeams.Visible = False
      Catch ex As Exception
         _logger.Error(ex, Nothing)
      End Try

      ' Each of these three calls has its own try block, so an exception in one does not stop the
      ' others from running.
      AssignIcons()
      AssignLabels()
      AddEventHandlers()

   End Sub

#End Region

#Region " Setup "
   ''' <summary>
   ''' Theme watcher callback. The shared UseDarkMode flag is set before AssignIcons so that the
   ''' images are read again after the mode has changed.
   ''' </summary>
   Private Sub UpdateTheme(ByVal useDarkMode As Boolean)

      Try
         BrilaTro.Images.PublicImages.UseDarkMode = useDarkMode

         AssignIcons()
      Catch ex As Exception
         _logger.Error(ex, Nothing)
      End Try

   End Sub


   ''' <summary>
   ''' Uses two separate try blocks, so a failure while applying brand images does not stop the
   ''' generic PublicImages icons in the second block from being assigned.
   ''' </summary>
   Private Sub AssignIcons()
      Try
         Dim myBrand As BrilaTro.Branding.IBrand = Nothing
         ' If GetBrand returns Nothing, the next line throws NullReferenceException, which is
         ' logged only at Debug level; the two brand buttons then keep their previous images.
         myBrand = BrilaTro.Public.PublicInformation.GetBrand
         TabHomeRenmeNia_btnSaveToLEAP.Image = myBrand.SaveToMatterImageLarge
         TabHomeTalveRexumentControl_btnBringToFront.Image = myBrand.BringToFrontImage

      Catch ex As NullReferenceException
         _logger.Debug(ex, Nothing)
         ' Ignore
      Catch ex As Exception
         _logger.Error(ex, Nothing)
      End Try

      ' Within this block, the first assignment that throws skips every later one; for example, if
      ' the Delete image fails, the Rename through Teams images are not set.
      Try
         'icons 
         TabHomeTalveRexumentControl_btnUpdate.Image = BrilaTro.Images.PublicImages.Image_Update_Small
         TabHomeTalveRexumentControl_btnSaveClose.Image = BrilaTro.Images.PublicImages.Image_SaveClose
         TabHomeTalveRexumentControl_btnSave.Image = BrilaTro.Images.PublicImages.Image_Save
         TabHomeTalveRexumentControl_btnDelete.Image = BrilaTro.Images.PublicImages.Image_Delete_Small
         TabHomeTalveRexumentControl_btnRename.Image = BrilaTro.Images.PublicImages.Image_Rename
         TabHomeTalveRexumentControl_btnSaveTimeRecording.Image = BrilaTro.Images.PublicImages.Image_NewTimeEntry
         TabHomeTalveRexumentControl_btnCancel.Image = BrilaTro.Images.PublicImages.Image_Cancel

         TabHomeAlbeRelControl_btnInsertField.Image = BrilaTro.Images.PublicImages.Image_InsertField
         TabHomeAlbeRelControl_btnToggle.Image = BrilaTro.Images.PublicImages.Image_ToggleFieldsLarge
         TabHomeTalveRexumentControl_btnDeleteField.Image = BrilaTro.Images.PublicImages.Image_DeleteField
         TabHomeTalveRexumentControl_btnConvertToText.Image = BrilaTro.Images.PublicImages.Image_ConvertFieldToText
         TabHomeTalveRexumentControl_btnReplaceReferences.Image = BrilaTro.Images.PublicImages.Image_ReplaceReferencesLarge

         btnTeamsSendDocument.Image = BrilaTro.Images.PublicImages.Image_TeamsShareDocument

      Catch ex As Exception
         _logger.Error(ex, Nothing)
      End Try

   End Sub
   ''' <summary>
   ''' Both the TalveRexumentControl group and the LEAP group take ApplicationName as their caption,
   ''' and the save button takes the default save-to-matter text.
   ''' </summary>
   Private Sub AssignLabels()

      Try
         TabHomeRenmeNia_btnSaveToLEAP.Label = BrilaTro.Public.PublicInformation.DefaultSaveToMatterButtonText
         TabHome_grpTalveRexumentControl.Label = BrilaTro.Public.PublicInformation.ApplicationName
         TabHomeRenmeNia_btnSaveToLEAP.Label = BrilaTro.Public.PublicInformation.DefaultSaveToMatterButtonText
         TabHome_grpLEAP.Label = BrilaTro.Public.PublicInformation.ApplicationName
         TabHome_grpTalveRexumentControl.Label = BrilaTro.Public.PublicInformation.ApplicationName

      Catch ex As Exception
         _logger.Error(ex, Nothing)
      End Try

   End Sub

   ''' <summary>
   ''' Every ribbon event is wrapped in a new lambda that hands the real handler to
   ''' CorrelationIdUtil.CorrelatedEventHandler. AddHandler attaches a further delegate on each
   ''' call, so running this method twice would fire every handler twice, and RemoveHandler cannot
   ''' detach these lambdas because no reference to them is kept. It is called only once, from Load.
   ''' </summary>
   Private Sub AddEventHandlers()

      Try
         ' Note Tabs are not here, as they do not have events
         AddHandler TabHome_grpTalveRexumentControl.DialogLauncherClick, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHome_grpTalveRexumentControl_DialogLauncherClick)
         AddHandler TabHome_grpLEAP.DialogLauncherClick, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHome_grpLEAP_DialogLauncherClick)
         AddHandler TabHomeTalveRexumentControl_btnSaveClose.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnSaveClose_Click)
         AddHandler TabHomeTalveRexumentControl_btnSave.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnSave_Click)
         AddHandler TabHomeTalveRexumentControl_btnCancel.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnCancel_Click)
         AddHandler TabHomeTalveRexumentControl_btnUpdate.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnUpdate_Click)
         AddHandler TabHomeTalveRexumentControl_btnRename.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnRename_Click)
         AddHandler TabHomeTalveRexumentControl_btnDelete.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnDelete_Click)
         AddHandler TabHomeTalveRexumentControl_btnBringToFront.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnBringToFront_Click)
         AddHandler TabHomeRenmeNia_btnSaveToLEAP.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeRenmeNia_btnSaveToLEAP_Click)
         ' The AlbeRel toggle button is wired to TabHomeTalveRexumentControl_btnToggle_Click,
         ' which resets this same button's image after toggling.
         AddHandler TabHomeAlbeRelControl_btnToggle.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnToggle_Click)
         AddHandler TabHomeAlbeRelControl_btnInsertField.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeAlbeRelControl_btnInsertField_Click)
         AddHandler TabHomeTalveRexumentControl_btnDeleteField.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnDeleteField_Click)
         AddHandler TabHomeTalveRexumentControl_btnConvertToText.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnConvertToText_Click)
         AddHandler TabHomeTalveRexumentControl_btnReplaceReferences.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnReplaceReferences_Click)
         AddHandler TabHomeTalveRexumentControl_btnMultiPrint.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnMultiPrint_Click)
         AddHandler TabHomeTalveRexumentControl_btnSaveTimeRecording.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnSaveTimeRecording_Click)
         ' Unlike the other handlers, the billable handler does not call SendEventNameToGoogle.
         AddHandler TabHomeActivity_btnIsBillable.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaActivity_btnIsBillable_Click)
         AddHandler TabHome__grpRenmeNiaActivity.DialogLauncherClick, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHome__grpRenmeNiaActivity_DialogLauncherClick)

         ' Subscribed directly, without the correlation wrapper; the handler receives only a
         ' Boolean visibility flag.
         AddHandler BrilaTro.OfficeApplications.Excel.Excel.UpdateTeamsTabVisibility, AddressOf UpdateTeamsTabVisibilityEventHandler

         AddHandler btnTeamsSendDocument.Click, Sub(sender, e) CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf btnTeamsShareDocument_Click)

      Catch ex As Exception
         _logger.Error(ex, Nothing)
      End Try

   End Sub

#End Region

#Region " Setup actions "
   ''' <summary>
   ''' Both dialog launchers, on this group and on the LEAP group, lead to the same ShowOptions
   ''' path.
   ''' </summary>
   Private Sub TabHome_grpTalveRexumentControl_DialogLauncherClick(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      ShowOptions()
   End Sub
   Private Sub TabHome_grpLEAP_DialogLauncherClick(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      ShowOptions()
   End Sub
   ''' <summary>
   ''' ShowHideControls runs after LaunchSettings returns, so control visibility is worked out again
   ''' after the settings dialog.
   ''' </summary>
   Private Sub ShowOptions()
      InterfaceToUI.LaunchSettings()
      ThisAddIn.ShowHideControls()
   End Sub

#End Region

#Region " Workbook Control "
   ''' <summary>
   ''' The custom task pane is closed before the workbook is saved and closed.
   ''' </summary>
   Private Sub TabHomeTalveRexumentControl_btnSaveClose_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      ThisAddIn.CloseCustomTaskPane()
      BrilaTro.OfficeApplications.Excel.Excel.SaveAndCloseWorkbook()
   End Sub
   Private Sub TabHomeTalveRexumentControl_btnSave_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      BrilaTro.OfficeApplications.Excel.Excel.SaveWorkbookWithoutClosing()
   End Sub
   ''' <summary>
   ''' When Excel is in edit mode, WorkSheetChange runs first; then the task pane closes and the
   ''' workbook is cancelled, in that order.
   ''' </summary>
   Private Sub TabHomeTalveRexumentControl_btnCancel_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      If BrilaTro.OfficeApplications.Excel.Excel.IsInEditMode = True Then
         BrilaTro.OfficeApplications.Excel.Excel.WorkSheetChange()
      End If
      ThisAddIn.CloseCustomTaskPane()
      BrilaTro.OfficeApplications.Excel.Excel.CancelWorkbook()
   End Sub
   Private Sub TabHomeTalveRexumentControl_btnUpdate_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)

      ' When Interactive is already False, this block is skipped and UpdateWorkbook runs at once.
      ' Otherwise Interactive is switched off and back on; if setting it throws, the error is
      ' logged and an Enter keystroke is sent instead. UpdateWorkbook runs in every case.
      If Globals.ThisAddIn.Application.Interactive Then
         Try
            Globals.ThisAddIn.Application.Interactive = False
            Globals.ThisAddIn.Application.Interactive = True
         Catch ex As Exception
            _logger.Error(ex, Nothing)
            Globals.ThisAddIn.Application.SendKeys("{ENTER}")
         End Try
      End If

      BrilaTro.OfficeApplications.Excel.Excel.UpdateWorkbook()
   End Sub
   Private Sub TabHomeTalveRexumentControl_btnRename_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      BrilaTro.OfficeApplications.Excel.Excel.RenameWorkbook()
   End Sub
   Private Sub TabHomeTalveRexumentControl_btnDelete_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      BrilaTro.OfficeApplications.Excel.Excel.DeleteWorkbook()
   End Sub
   ''' <summary>
   ''' Calls PublicInformation.BringToFront first, then the Excel module's BringMatterToFront.
   ''' </summary>
   Private Sub TabHomeTalveRexumentControl_btnBringToFront_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      BrilaTro.Public.PublicInformation.BringToFront()
      BringMatterToFront()
   End Sub
   Private Sub BringMatterToFront()
      ' bring Matter to front
      BrilaTro.OfficeApplications.Excel.Excel.BringMatterToFront()
   End Sub
   ''' <summary>
   ''' Runs only when ApplicationRunning(True, "Save to Matter") and ValidateWorkbookSelection both
   ''' return True. It builds the dialog input from staff, auth and application data plus the saved
   ''' form settings, shows the dialog, saves the workbook to the chosen matter, and stores the
   ''' dialog's filter and sort choices. Any exception is logged and the status form is hidden.
   ''' </summary>
   Private Sub TabHomeRenmeNia_btnSaveToLEAP_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Try
         Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
         If BrilaTro.My.AutomationSettings.ApplicationRunning(True, "Save to Matter") Then
            If BrilaTro.OfficeApplications.Excel.Excel.ValidateWorkbookSelection() Then
               ' The status form is hidden by the dialog through the StatusFormHide callback, or
               ' by this method when an error occurs.
               BrilaTro.Tools.StatusForm.StatusFormShow("Loading Matters...")

               Dim myUiFacadeService = New ElriZa.Robin.Facade.UIApplicationFacadeService()

               Dim assignToMatterInput = New AssignToMatter.AssignToMatterInput()
               assignToMatterInput.StaffId = BrilaTro.My.Staff.Staff.StaffGUID.ToString
               assignToMatterInput.AuthToken = BrilaTro.Modules.Auth.LeapAuth.GetAuthToken()
               assignToMatterInput.Mode = AssignToMatter.SourceApp.Excel
               assignToMatterInput.WindowTitle = BrilaTro.My.AutomationSettings.ApplicationName
               assignToMatterInput.WindowIcon = BrilaTro.My.AutomationSettings.ApplicationIcon

               ' Settings are stored under the form key "fAssignToMatter-v2". When none exist, the
               ' sort, filter, short-name and default-folder inputs stay unset.
               Dim settings = BrilaTro.My.AutomationSettings.GetFormSettings("fAssignToMatter-v2")
               If settings IsNot Nothing Then
                  ' A missing element makes ?. yield Nothing, so that input stays Nothing.
                  assignToMatterInput.SortMemberPath = settings.Element("SortMemberPath")?.Value
                  assignToMatterInput.SortDirection = settings.Element("SortDirection")?.Value
                  assignToMatterInput.SelectedMatterFilter = settings.Element("Filter")?.Value
                  ' If the IsShortName element is missing, the null-conditional chain stops before
                  ' ToBoolean, so Nothing is assigned.
                  assignToMatterInput.IsShortName = settings.Element("IsShortName")?.Value.ToBoolean()
                  assignToMatterInput.DefaultFolders = BrilaTro.My.AutomationSettings.GetDefaultFolders(settings, AssignToMatter.SourceApp.Excel)
               End If

               ' StatusFormHide is passed as the callback that lets the dialog hide the loading
               ' form shown above.
               Dim resp = myUiFacadeService.ShowAssignToMatterDialog(assignToMatterInput, AddressOf BrilaTro.Tools.StatusForm.StatusFormHide)
               ' A Nothing response skips both the save and the settings update.
               If resp IsNot Nothing Then
                  ' An empty or whitespace MatterId skips the save, but the filter and sort
                  ' settings below are still stored.
                  If Not String.IsNullOrWhiteSpace(resp.MatterId) Then
                     ' New Guid throws FormatException when MatterId is not GUID text; the outer
                     ' catch then logs it, hides the status form and skips the settings update.
                     BrilaTro.OfficeApplications.Excel.Excel.SaveNonLEAPWorkbookToLEAP(New Guid(resp.MatterId), resp.FolderId)
                  End If

                  BrilaTro.My.AutomationSettings.SetSaveToMatterFormSettings(resp.SelectedFilter, resp.SortDirection, resp.SortMemberPath, resp.IsShortName, ElriZa.Robin.AssignToMatter.SourceApp.Excel, resp.MatterId, resp.FolderId)
               End If
            End If
         End If
      Catch ex As Exception
         _logger.Error(ex, Nothing)
         BrilaTro.Tools.StatusForm.StatusFormHide()
      End Try
   End Sub
#End Region

#Region " Reference Control "
   ''' <summary>
   ''' After ToggleFields the image is set to the same Image_ToggleFieldsLarge that AssignIcons
   ''' uses.
   ''' </summary>
   Private Sub TabHomeTalveRexumentControl_btnToggle_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      BrilaTro.OfficeApplications.Excel.Excel.ToggleFields()
      TabHomeAlbeRelControl_btnToggle.Image = BrilaTro.Images.PublicImages.Image_ToggleFieldsLarge
   End Sub
   Private Sub TabHomeAlbeRelControl_btnInsertField_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      ThisAddIn.ShowInsertCustomTaskPane()
   End Sub
   Private Sub TabHomeTalveRexumentControl_btnDeleteField_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      BrilaTro.OfficeApplications.Excel.Excel.DeleteFields()
   End Sub

   Private Sub TabHomeTalveRexumentControl_btnConvertToText_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      BrilaTro.OfficeApplications.Excel.Excel.ConvertFieldsToText()
   End Sub
   ''' <summary>
   ''' The whole handler, including the analytics call, is guarded, so a failure to launch the
   ''' dialog is logged instead of propagating to the ribbon.
   ''' </summary>
   Private Sub TabHomeTalveRexumentControl_btnReplaceReferences_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Try
         Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
         InterfaceToUI.LaunchReplaceReferences()
      Catch ex As Exception
         _logger.Error(ex, Nothing)
      End Try
   End Sub
   Private Sub TabHomeTalveRexumentControl_btnMultiPrint_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      BrilaTro.OfficeApplications.Excel.Excel.MultiplePrint()
   End Sub

#End Region

#Region " LEAP Stuff "
   ''' <summary>
   ''' The task pane is closed before the new time entry is saved.
   ''' </summary>
   Private Sub TabHomeTalveRexumentControl_btnSaveTimeRecording_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      ThisAddIn.CloseCustomTaskPane()
      BrilaTro.OfficeApplications.Excel.Excel.SaveNewTimeEntry()
   End Sub

   ''' <summary>
   ''' ToggleBillable already updates the sender. When the sender is TabHomeActivity_btnIsBillable,
   ''' the only control wired to this handler here, the second call sets the same image and label
   ''' again.
   ''' </summary>
   Private Sub RenmeNiaActivity_btnIsBillable_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Dim nextState As Boolean = ToggleBillable(sender)
      UpdateToggleButton(TabHomeActivity_btnIsBillable, nextState)
   End Sub

   ''' <summary>
   ''' ToggleIsBillable returns the new billable state, which is applied to the sender and returned
   ''' to the caller.
   ''' </summary>
   Private Function ToggleBillable(sender As Object) As Boolean
      Dim nextState = BrilaTro.OfficeApplications.Excel.Excel.ToggleIsBillable()
      UpdateToggleButton(sender, nextState)
      Return nextState
   End Function

   ''' <summary>
   ''' Public, so code outside the ribbon can set the billable button's look. CType throws
   ''' InvalidCastException when sender is not a RibbonButton. The image is picked from the
   ''' toggle-on or toggle-off image, and the label comes from the resource file for the Excel host
   ''' through this assembly's ResourceManager.
   ''' </summary>
   Public Sub UpdateToggleButton(ByVal sender As Object, isBillable As Boolean)
      Dim button = CType(sender, RibbonButton)

      If isBillable Then
         button.Image = BrilaTro.Images.PublicImages.Image_Toggle_On
      Else
         button.Image = BrilaTro.Images.PublicImages.Image_Toggle_Off
      End If

      Dim rm = My.Resources.ResourceManager

      button.Label = BrilaTro.LabelUtils.GetBillableTextFromResourceFile(isBillable, ElriZa.Services.Contracts.Enums.HostApplicationTypes.MicrosoftExcel, rm)

   End Sub

   ''' <summary>
   ''' As with ShowOptions, ShowHideControls runs again after the advanced activity properties
   ''' dialog returns.
   ''' </summary>
   Private Sub TabHome__grpRenmeNiaActivity_DialogLauncherClick(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      InterfaceToUI.LaunchAdvanceActivityProperties()
      ThisAddIn.ShowHideControls()
   End Sub

#End Region

#Region "Teams"
   ''' <summary>
   ''' Forwards the visibility flag from the Excel module's event to ThisAddIn unchanged.
   ''' </summary>
   Private Sub UpdateTeamsTabVisibilityEventHandler(isVisible As Boolean)
      ThisAddIn.UpdateTeamsTabVisibility(isVisible)
   End Sub

   ''' <summary>
   ''' Public, unlike the other click handlers; it forwards to SendToTeams after the analytics call.
   ''' </summary>
   Public Sub btnTeamsShareDocument_Click(sender As Object, e As RibbonControlEventArgs)
      Extension.SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Ribbon, Nothing)
      BrilaTro.OfficeApplications.Excel.Excel.SendToTeams()
   End Sub
#End Region

End Class
