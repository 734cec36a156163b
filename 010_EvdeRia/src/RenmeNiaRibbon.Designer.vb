Partial Class RenmeNiaRibbon
   Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

   <System.Diagnostics.DebuggerNonUserCode()> _
   Public Sub New(ByVal container As System.ComponentModel.IContainer)
      MyClass.New()

      'Required for Windows.Forms Class Composition Designer support
      If (container IsNot Nothing) Then
         container.Add(Me)
      End If

   End Sub

   <System.Diagnostics.DebuggerNonUserCode()> _
   Public Sub New()
      MyBase.New(Globals.Factory.GetRibbonFactory())

      'This call is required by the Component Designer.
      InitializeComponent()

   End Sub

   'Component overrides dispose to clean up the component list.
   <System.Diagnostics.DebuggerNonUserCode()> _
   Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
         If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
         End If
      Finally
         MyBase.Dispose(disposing)
      End Try
   End Sub

   'Required by the Component Designer
   Private components As System.ComponentModel.IContainer

   'NOTE: The following procedure is required by the Component Designer
   'It can be modified using the Component Designer.  Do not modify it
   'using the code editor.
   <System.Diagnostics.DebuggerStepThrough()> _
   Private Sub InitializeComponent()
      Dim RibbonDialogLauncher1 As Microsoft.Office.Tools.Ribbon.RibbonDialogLauncher = Me.Factory.CreateRibbonDialogLauncher
      Dim RibbonDialogLauncher2 As Microsoft.Office.Tools.Ribbon.RibbonDialogLauncher = Me.Factory.CreateRibbonDialogLauncher
      Dim RibbonDialogLauncher3 As Microsoft.Office.Tools.Ribbon.RibbonDialogLauncher = Me.Factory.CreateRibbonDialogLauncher
      Me.TabHome = Me.Factory.CreateRibbonTab
      Me.TabHome_grpTalveRexumentControl = Me.Factory.CreateRibbonGroup
      Me.TabHomeTalveRexumentControl_btnSaveClose = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnSaveTimeRecording = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnSave = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnCancel = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnUpdate = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnRename = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnDelete = Me.Factory.CreateRibbonButton
      Me.TabHome__grpRenmeNiaActivity = Me.Factory.CreateRibbonGroup
      Me.TabHomeActivity_btnIsBillable = Me.Factory.CreateRibbonButton
      Me.TabRenmeNia_grpTeams = Me.Factory.CreateRibbonGroup
      Me.btnTeamsSendDocument = Me.Factory.CreateRibbonButton
      Me.TabHome_grpAlbeRelControl = Me.Factory.CreateRibbonGroup
      Me.TabHomeTalveRexumentControl_btnBringToFront = Me.Factory.CreateRibbonButton
      Me.TabHomeAlbeRelControl_btnInsertField = Me.Factory.CreateRibbonButton
      Me.TabHomeAlbeRelControl_btnToggle = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnDeleteField = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnConvertToText = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnReplaceReferences = Me.Factory.CreateRibbonButton
      Me.TabHomeTalveRexumentControl_btnMultiPrint = Me.Factory.CreateRibbonButton
      Me.TabHome_grpLEAP = Me.Factory.CreateRibbonGroup
      Me.TabHomeRenmeNia_btnSaveToLEAP = Me.Factory.CreateRibbonButton
      Me.TabHome.SuspendLayout()
      Me.TabHome_grpTalveRexumentControl.SuspendLayout()
      Me.TabHome__grpRenmeNiaActivity.SuspendLayout()
      Me.TabRenmeNia_grpTeams.SuspendLayout()
      Me.TabHome_grpAlbeRelControl.SuspendLayout()
      Me.TabHome_grpLEAP.SuspendLayout()
      Me.SuspendLayout()
      '
      'TabHome
      '
      Me.TabHome.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
      Me.TabHome.ControlId.OfficeId = "TabHome"
      Me.TabHome.Groups.Add(Me.TabHome_grpTalveRexumentControl)
      Me.TabHome.Groups.Add(Me.TabHome__grpRenmeNiaActivity)
      Me.TabHome.Groups.Add(Me.TabRenmeNia_grpTeams)
      Me.TabHome.Groups.Add(Me.TabHome_grpAlbeRelControl)
      Me.TabHome.Groups.Add(Me.TabHome_grpLEAP)
      Me.TabHome.Label = "TabHome"
      Me.TabHome.Name = "TabHome"
      '
      'TabHome_grpTalveRexumentControl
      '
      Me.TabHome_grpTalveRexumentControl.DialogLauncher = RibbonDialogLauncher1
      Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnSaveClose)
      Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnSaveTimeRecording)
      Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnSave)
      Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnCancel)
      Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnUpdate)
      Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnRename)
      Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnDelete)
      Me.TabHome_grpTalveRexumentControl.Label = "LEAP"
      Me.TabHome_grpTalveRexumentControl.Name = "TabHome_grpTalveRexumentControl"
      Me.TabHome_grpTalveRexumentControl.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupClipboard")
      '
      'TabHomeTalveRexumentControl_btnSaveClose
      '
      Me.TabHomeTalveRexumentControl_btnSaveClose.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeTalveRexumentControl_btnSaveClose.Label = "Save && Close"
      Me.TabHomeTalveRexumentControl_btnSaveClose.Name = "TabHomeTalveRexumentControl_btnSaveClose"
      Me.TabHomeTalveRexumentControl_btnSaveClose.ShowImage = True
      Me.TabHomeTalveRexumentControl_btnSaveClose.SuperTip = "Save and close the current workbook."
      '
      'TabHomeTalveRexumentControl_btnSaveTimeRecording
      '
      Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.Label = "Time Save && Close"
      Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.Name = "TabHomeTalveRexumentControl_btnSaveTimeRecording"
      Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.ShowImage = True
      Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.SuperTip = "Save & close the current workbook, and create a time entry on the matter."
      '
      'TabHomeTalveRexumentControl_btnSave
      '
      Me.TabHomeTalveRexumentControl_btnSave.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeTalveRexumentControl_btnSave.Label = "Save"
      Me.TabHomeTalveRexumentControl_btnSave.Name = "TabHomeTalveRexumentControl_btnSave"
      Me.TabHomeTalveRexumentControl_btnSave.ShowImage = True
      Me.TabHomeTalveRexumentControl_btnSave.SuperTip = "Save the current workbook and create a new workbook version on the Matter."
      '
      'TabHomeTalveRexumentControl_btnCancel
      '
      Me.TabHomeTalveRexumentControl_btnCancel.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeTalveRexumentControl_btnCancel.Label = "Close"
      Me.TabHomeTalveRexumentControl_btnCancel.Name = "TabHomeTalveRexumentControl_btnCancel"
      Me.TabHomeTalveRexumentControl_btnCancel.OfficeImageId = "FileClose"
      Me.TabHomeTalveRexumentControl_btnCancel.ShowImage = True
      Me.TabHomeTalveRexumentControl_btnCancel.SuperTip = "Close the current workbook."
      '
      'TabHomeTalveRexumentControl_btnUpdate
      '
      Me.TabHomeTalveRexumentControl_btnUpdate.Label = "Update"
      Me.TabHomeTalveRexumentControl_btnUpdate.Name = "TabHomeTalveRexumentControl_btnUpdate"
      Me.TabHomeTalveRexumentControl_btnUpdate.ShowImage = True
      Me.TabHomeTalveRexumentControl_btnUpdate.SuperTip = "Update the data with the current information from the Matter."
      '
      'TabHomeTalveRexumentControl_btnRename
      '
      Me.TabHomeTalveRexumentControl_btnRename.Label = "Rename"
      Me.TabHomeTalveRexumentControl_btnRename.Name = "TabHomeTalveRexumentControl_btnRename"
      Me.TabHomeTalveRexumentControl_btnRename.ShowImage = True
      Me.TabHomeTalveRexumentControl_btnRename.SuperTip = "Rename the current workbook."
      '
      'TabHomeTalveRexumentControl_btnDelete
      '
      Me.TabHomeTalveRexumentControl_btnDelete.Label = "Delete"
      Me.TabHomeTalveRexumentControl_btnDelete.Name = "TabHomeTalveRexumentControl_btnDelete"
      Me.TabHomeTalveRexumentControl_btnDelete.ShowImage = True
      Me.TabHomeTalveRexumentControl_btnDelete.SuperTip = "Delete the workbook from the Matter."
      '
      'TabHome__grpRenmeNiaActivity
      '
      Me.TabHome__grpRenmeNiaActivity.DialogLauncher = RibbonDialogLauncher2
      Me.TabHome__grpRenmeNiaActivity.Items.Add(Me.TabHomeActivity_btnIsBillable)
      Me.TabHome__grpRenmeNiaActivity.Label = "Activity"
      Me.TabHome__grpRenmeNiaActivity.Name = "TabHome__grpRenmeNiaActivity"
      Me.TabHome__grpRenmeNiaActivity.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupClipboard")
      '
      'TabHomeActivity_btnIsBillable
      '
      Me.TabHomeActivity_btnIsBillable.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeActivity_btnIsBillable.Label = "Billable"
      Me.TabHomeActivity_btnIsBillable.Name = "TabHomeActivity_btnIsBillable"
      Me.TabHomeActivity_btnIsBillable.ShowImage = True
      '
      'TabRenmeNia_grpTeams
      '
      Me.TabRenmeNia_grpTeams.Items.Add(Me.btnTeamsSendDocument)
      Me.TabRenmeNia_grpTeams.Label = "Microsoft Teams"
      Me.TabRenmeNia_grpTeams.Name = "TabRenmeNia_grpTeams"
      Me.TabRenmeNia_grpTeams.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupClipboard")
      '
      'btnTeamsSendDocument
      '
      Me.btnTeamsSendDocument.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.btnTeamsSendDocument.Label = "Send Document"
      Me.btnTeamsSendDocument.Name = "btnTeamsSendDocument"
      Me.btnTeamsSendDocument.ShowImage = True
      Me.btnTeamsSendDocument.SuperTip = "Send a link to this document via Microsoft Teams"
      '
      'TabHome_grpAlbeRelControl
      '
      Me.TabHome_grpAlbeRelControl.Items.Add(Me.TabHomeTalveRexumentControl_btnBringToFront)
      Me.TabHome_grpAlbeRelControl.Items.Add(Me.TabHomeAlbeRelControl_btnInsertField)
      Me.TabHome_grpAlbeRelControl.Items.Add(Me.TabHomeAlbeRelControl_btnToggle)
      Me.TabHome_grpAlbeRelControl.Items.Add(Me.TabHomeTalveRexumentControl_btnDeleteField)
      Me.TabHome_grpAlbeRelControl.Items.Add(Me.TabHomeTalveRexumentControl_btnConvertToText)
      Me.TabHome_grpAlbeRelControl.Items.Add(Me.TabHomeTalveRexumentControl_btnReplaceReferences)
      Me.TabHome_grpAlbeRelControl.Items.Add(Me.TabHomeTalveRexumentControl_btnMultiPrint)
      Me.TabHome_grpAlbeRelControl.Label = "Advanced"
      Me.TabHome_grpAlbeRelControl.Name = "TabHome_grpAlbeRelControl"
      Me.TabHome_grpAlbeRelControl.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupClipboard")
      '
      'TabHomeTalveRexumentControl_btnBringToFront
      '
      Me.TabHomeTalveRexumentControl_btnBringToFront.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeTalveRexumentControl_btnBringToFront.Label = "Bring to Front"
      Me.TabHomeTalveRexumentControl_btnBringToFront.Name = "TabHomeTalveRexumentControl_btnBringToFront"
      Me.TabHomeTalveRexumentControl_btnBringToFront.ShowImage = True
      Me.TabHomeTalveRexumentControl_btnBringToFront.SuperTip = "This will make the LEAP application window the foremost window."
      '
      'TabHomeAlbeRelControl_btnInsertField
      '
      Me.TabHomeAlbeRelControl_btnInsertField.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeAlbeRelControl_btnInsertField.Label = "Insert Field"
      Me.TabHomeAlbeRelControl_btnInsertField.Name = "TabHomeAlbeRelControl_btnInsertField"
      Me.TabHomeAlbeRelControl_btnInsertField.ShowImage = True
      '
      'TabHomeAlbeRelControl_btnToggle
      '
      Me.TabHomeAlbeRelControl_btnToggle.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeAlbeRelControl_btnToggle.Label = "Toggle Fields"
      Me.TabHomeAlbeRelControl_btnToggle.Name = "TabHomeAlbeRelControl_btnToggle"
      Me.TabHomeAlbeRelControl_btnToggle.ShowImage = True
      '
      'TabHomeTalveRexumentControl_btnDeleteField
      '
      Me.TabHomeTalveRexumentControl_btnDeleteField.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeTalveRexumentControl_btnDeleteField.Label = "Delete Field"
      Me.TabHomeTalveRexumentControl_btnDeleteField.Name = "TabHomeTalveRexumentControl_btnDeleteField"
      Me.TabHomeTalveRexumentControl_btnDeleteField.ShowImage = True
      '
      'TabHomeTalveRexumentControl_btnConvertToText
      '
      Me.TabHomeTalveRexumentControl_btnConvertToText.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeTalveRexumentControl_btnConvertToText.Label = "Convert Fields to Text"
      Me.TabHomeTalveRexumentControl_btnConvertToText.Name = "TabHomeTalveRexumentControl_btnConvertToText"
      Me.TabHomeTalveRexumentControl_btnConvertToText.ShowImage = True
      '
      'TabHomeTalveRexumentControl_btnReplaceReferences
      '
      Me.TabHomeTalveRexumentControl_btnReplaceReferences.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeTalveRexumentControl_btnReplaceReferences.Label = "Replace References"
      Me.TabHomeTalveRexumentControl_btnReplaceReferences.Name = "TabHomeTalveRexumentControl_btnReplaceReferences"
      Me.TabHomeTalveRexumentControl_btnReplaceReferences.ShowImage = True
      '
      'TabHomeTalveRexumentControl_btnMultiPrint
      '
      Me.TabHomeTalveRexumentControl_btnMultiPrint.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeTalveRexumentControl_btnMultiPrint.Label = "Multiple Print"
      Me.TabHomeTalveRexumentControl_btnMultiPrint.Name = "TabHomeTalveRexumentControl_btnMultiPrint"
      Me.TabHomeTalveRexumentControl_btnMultiPrint.OfficeImageId = "FilePrint"
      Me.TabHomeTalveRexumentControl_btnMultiPrint.ShowImage = True
      '
      'TabHome_grpLEAP
      '
      Me.TabHome_grpLEAP.DialogLauncher = RibbonDialogLauncher3
      Me.TabHome_grpLEAP.Items.Add(Me.TabHomeRenmeNia_btnSaveToLEAP)
      Me.TabHome_grpLEAP.Label = "LEAP"
      Me.TabHome_grpLEAP.Name = "TabHome_grpLEAP"
      Me.TabHome_grpLEAP.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupClipboard")
      '
      'TabHomeRenmeNia_btnSaveToLEAP
      '
      Me.TabHomeRenmeNia_btnSaveToLEAP.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
      Me.TabHomeRenmeNia_btnSaveToLEAP.Label = "Save to Matter"
      Me.TabHomeRenmeNia_btnSaveToLEAP.Name = "TabHomeRenmeNia_btnSaveToLEAP"
      Me.TabHomeRenmeNia_btnSaveToLEAP.ShowImage = True
      Me.TabHomeRenmeNia_btnSaveToLEAP.SuperTip = "Save the current workbook into a Matter"
      '
      'RenmeNiaRibbon
      '
      Me.Name = "RenmeNiaRibbon"
      Me.RibbonType = "Microsoft.Excel.Workbook"
      Me.Tabs.Add(Me.TabHome)
      Me.TabHome.ResumeLayout(False)
      Me.TabHome.PerformLayout()
      Me.TabHome_grpTalveRexumentControl.ResumeLayout(False)
      Me.TabHome_grpTalveRexumentControl.PerformLayout()
      Me.TabHome__grpRenmeNiaActivity.ResumeLayout(False)
      Me.TabHome__grpRenmeNiaActivity.PerformLayout()
      Me.TabRenmeNia_grpTeams.ResumeLayout(False)
      Me.TabRenmeNia_grpTeams.PerformLayout()
      Me.TabHome_grpAlbeRelControl.ResumeLayout(False)
      Me.TabHome_grpAlbeRelControl.PerformLayout()
      Me.TabHome_grpLEAP.ResumeLayout(False)
      Me.TabHome_grpLEAP.PerformLayout()
      Me.ResumeLayout(False)

   End Sub

   Friend WithEvents TabHome As Microsoft.Office.Tools.Ribbon.RibbonTab
   Friend WithEvents TabHome_grpTalveRexumentControl As Microsoft.Office.Tools.Ribbon.RibbonGroup
   Friend WithEvents TabHome_grpLEAP As Microsoft.Office.Tools.Ribbon.RibbonGroup
   Friend WithEvents TabHomeTalveRexumentControl_btnSaveClose As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnSave As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnCancel As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnUpdate As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnRename As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnDelete As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnBringToFront As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeRenmeNia_btnSaveToLEAP As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHome_grpAlbeRelControl As Microsoft.Office.Tools.Ribbon.RibbonGroup
   Public WithEvents TabHomeTalveRexumentControl_btnSaveTimeRecording As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHome__grpRenmeNiaActivity As Microsoft.Office.Tools.Ribbon.RibbonGroup
   Friend WithEvents TabHomeActivity_btnIsBillable As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeAlbeRelControl_btnInsertField As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeAlbeRelControl_btnToggle As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnDeleteField As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnConvertToText As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnReplaceReferences As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabHomeTalveRexumentControl_btnMultiPrint As Microsoft.Office.Tools.Ribbon.RibbonButton
   Friend WithEvents TabRenmeNia_grpTeams As Microsoft.Office.Tools.Ribbon.RibbonGroup
   Public WithEvents btnTeamsSendDocument As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class

Partial Class ThisRibbonCollection

   <System.Diagnostics.DebuggerNonUserCode()> _
   Friend ReadOnly Property RenmeNiaRibbon() As EvdeRia.RenmeNiaRibbon
      Get
         Return Me.GetRibbon(Of EvdeRia.RenmeNiaRibbon)()
      End Get
   End Property
End Class
