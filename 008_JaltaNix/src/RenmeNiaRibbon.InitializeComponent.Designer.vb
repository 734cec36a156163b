Partial Class RenmeNiaRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim RibbonDialogLauncherImpl1 As Microsoft.Office.Tools.Ribbon.RibbonDialogLauncher = Me.Factory.CreateRibbonDialogLauncher()
        Dim RibbonDialogLauncherImpl2 As Microsoft.Office.Tools.Ribbon.RibbonDialogLauncher = Me.Factory.CreateRibbonDialogLauncher()
        Dim RibbonDialogLauncherImpl8 As Microsoft.Office.Tools.Ribbon.RibbonDialogLauncher = Me.Factory.CreateRibbonDialogLauncher()
        Dim RibbonDialogLauncherImpl9 As Microsoft.Office.Tools.Ribbon.RibbonDialogLauncher = Me.Factory.CreateRibbonDialogLauncher()
        Me.RenmeNia_grpDocumentControl = Me.Factory.CreateRibbonGroup()
        Me.RenmeNiaDocumentControl_btnSaveClose = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaDocumentControl_btnRenameSaveClose = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaDocumentControl_btnSaveTimeRecording = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaDocumentControl_btnSave = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaDocumentControl_btnCancel = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaDocumentControl_btnUpdate = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaDocumentControl_btnDelete = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaDocumentControl_btnShareDocument = Me.Factory.CreateRibbonButton()
        Me.TabRenmeNia = Me.Factory.CreateRibbonTab()
        Me.TabRenmeNia_grpRenmeNiaActivity = Me.Factory.CreateRibbonGroup()
        Me.RenmeNiaActivity_btnIsBillable = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaActivity_btnTimer = Me.Factory.CreateRibbonButton()
        Me.TabRenmeNia_grpTeams = Me.Factory.CreateRibbonGroup()
        Me.btnTeamsSendDocument = Me.Factory.CreateRibbonButton()
        Me.RenmeNia_grpAdvancedFunctions = Me.Factory.CreateRibbonGroup()
        Me.Box1 = Me.Factory.CreateRibbonBox()
        Me.RenmeNiaAdvancedFunctions_btnBringToFront = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnApplyContainer = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnRunFillins = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnConvertFieldsToText = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnEncText = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnMultiplePrint = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_mnuSaveAs = Me.Factory.CreateRibbonMenu()
        Me.RenmeNiaAdvancedFunctions_btnSaveACopy = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnSaveToMatter = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnSaveAs = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnLeapSpellChecker = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnSaveNormal = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnSpecialPaste = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnSavePDFToMatter = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_mnuEmail = Me.Factory.CreateRibbonMenu()
        Me.RenmeNiaAdvancedFunctions_btnEmailAsAttachment = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnEmailAsPDF = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnEmailAsContent = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnEmailAsBody = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnEmailAsLink = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnRename = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnCc = Me.Factory.CreateRibbonButton()
        Me.btnShowFieldProperties = Me.Factory.CreateRibbonButton()
        Me.btnFormatFields = Me.Factory.CreateRibbonButton()
        Me.btnInsertClause = Me.Factory.CreateRibbonButton()
        Me.RenmeNia_grpEditing = Me.Factory.CreateRibbonGroup()
        Me.RenmeNiaEditing_mnuEditing = Me.Factory.CreateRibbonSplitButton()
        Me.RenmeNiaAdvancedFunctions_btnInsertNewFields = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnInsert = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnFormatFields = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnReplaceReferences = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnToggleFields = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnShadeContentControls = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaAdvancedFunctions_btnCheckFields = Me.Factory.CreateRibbonButton()
        Me.btnShowTableFieldProperties = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaEditing_btnChangeMatterData = Me.Factory.CreateRibbonButton()
        Me.RenmeNia_grpMailingControl = Me.Factory.CreateRibbonGroup()
        Me.RenmeNia_grpMailingControl_btnFirstRecord = Me.Factory.CreateRibbonButton()
        Me.RenmeNia_grpMailingControl_btnPreviousRecord = Me.Factory.CreateRibbonButton()
        Me.RenmeNia_grpMailingControl_btnNextRecord = Me.Factory.CreateRibbonButton()
        Me.RenmeNia_grpMailingControl_btnLastRecord = Me.Factory.CreateRibbonButton()
        Me.TabRenmeNia_grpRenmeNiaExpressWordbill = Me.Factory.CreateRibbonGroup()
        Me.RenmeNiaExpressWordbill_btnLaunchTableEditor = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaExpressWordbill_btnInsert = Me.Factory.CreateRibbonButton()
        Me.RenmeNiaExpressWordbill_btnInsertRapidPayFooter = Me.Factory.CreateRibbonButton()
        Me.TabRenmeNia_grpRenmeNiaInvoice = Me.Factory.CreateRibbonGroup()
        Me.btnShowInvoiceInsertFieldPane = Me.Factory.CreateRibbonButton()
        Me.TabRenmeNia_grpFeedback = Me.Factory.CreateRibbonGroup()
        Me.RenmeNiaAdvancedFunctions_btnFeedback = Me.Factory.CreateRibbonButton()
        Me.TabHome_grpRecoverToolbar = Me.Factory.CreateRibbonGroup()
        Me.TabHomeRecoverToolbar_btnRecoverToolbar = Me.Factory.CreateRibbonButton()
        Me.TabHome = Me.Factory.CreateRibbonTab()
        Me.TabHome_grpTalveRexumentControl = Me.Factory.CreateRibbonGroup()
        Me.TabHomeTalveRexumentControl_btnSaveClose = Me.Factory.CreateRibbonButton()
        Me.TabHomeTalveRexumentControl_btnRenameSaveClose = Me.Factory.CreateRibbonButton()
        Me.TabHomeTalveRexumentControl_btnSaveTimeRecording = Me.Factory.CreateRibbonButton()
        Me.TabHomeTalveRexumentControl_btnSave = Me.Factory.CreateRibbonButton()
        Me.TabHomeTalveRexumentControl_btnCancel = Me.Factory.CreateRibbonButton()
        Me.TabHomeTalveRexumentControl_btnUpdate = Me.Factory.CreateRibbonButton()
        Me.TabHomeTalveRexumentControl_btnRename = Me.Factory.CreateRibbonButton()
        Me.TabHomeTalveRexumentControl_btnDelete = Me.Factory.CreateRibbonButton()
        Me.TabHomeTalveRexumentControl_btnBringToFront = Me.Factory.CreateRibbonButton()
        Me.TabHomeTalveRexumentControl_btnBillable = Me.Factory.CreateRibbonButton()
        Me.TabHome_grpRenmeNia = Me.Factory.CreateRibbonGroup()
        Me.TabHomeRenmeNia_btnSaveToLEAP = Me.Factory.CreateRibbonButton()
        Me.TabMailings = Me.Factory.CreateRibbonTab()
        Me.TabInsert = Me.Factory.CreateRibbonTab()
        Me.TabInsert_grpRenmeNia = Me.Factory.CreateRibbonGroup()
        Me.TabInsertRenmeNia_btnInsert = Me.Factory.CreateRibbonButton()
        Me.RenmeNia_grpDocumentControl.SuspendLayout()
        Me.TabRenmeNia.SuspendLayout()
        Me.TabRenmeNia_grpRenmeNiaActivity.SuspendLayout()
        Me.TabRenmeNia_grpTeams.SuspendLayout()
        Me.RenmeNia_grpAdvancedFunctions.SuspendLayout()
        Me.Box1.SuspendLayout()
        Me.RenmeNia_grpEditing.SuspendLayout()
        Me.RenmeNia_grpMailingControl.SuspendLayout()
        Me.TabRenmeNia_grpRenmeNiaExpressWordbill.SuspendLayout()
        Me.TabRenmeNia_grpRenmeNiaInvoice.SuspendLayout()
        Me.TabRenmeNia_grpFeedback.SuspendLayout()
        Me.TabHome_grpRecoverToolbar.SuspendLayout()
        Me.TabHome.SuspendLayout()
        Me.TabHome_grpTalveRexumentControl.SuspendLayout()
        Me.TabHome_grpRenmeNia.SuspendLayout()
        Me.TabMailings.SuspendLayout()
        Me.TabInsert.SuspendLayout()
        Me.TabInsert_grpRenmeNia.SuspendLayout()
        Me.SuspendLayout()
        '
        'RenmeNia_grpDocumentControl
        '
        Me.RenmeNia_grpDocumentControl.DialogLauncher = RibbonDialogLauncherImpl1
        Me.RenmeNia_grpDocumentControl.Items.Add(Me.RenmeNiaDocumentControl_btnSaveClose)
        Me.RenmeNia_grpDocumentControl.Items.Add(Me.RenmeNiaDocumentControl_btnRenameSaveClose)
        Me.RenmeNia_grpDocumentControl.Items.Add(Me.RenmeNiaDocumentControl_btnSaveTimeRecording)
        Me.RenmeNia_grpDocumentControl.Items.Add(Me.RenmeNiaDocumentControl_btnSave)
        Me.RenmeNia_grpDocumentControl.Items.Add(Me.RenmeNiaDocumentControl_btnCancel)
        Me.RenmeNia_grpDocumentControl.Items.Add(Me.RenmeNiaDocumentControl_btnUpdate)
        Me.RenmeNia_grpDocumentControl.Items.Add(Me.RenmeNiaDocumentControl_btnDelete)
        Me.RenmeNia_grpDocumentControl.Items.Add(Me.RenmeNiaDocumentControl_btnShareDocument)
        Me.RenmeNia_grpDocumentControl.Label = "Document Control"
        Me.RenmeNia_grpDocumentControl.Name = "RenmeNia_grpDocumentControl"
        '
        'RenmeNiaDocumentControl_btnSaveClose
        '
        Me.RenmeNiaDocumentControl_btnSaveClose.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaDocumentControl_btnSaveClose.Enabled = False
        Me.RenmeNiaDocumentControl_btnSaveClose.Label = "Save && Close"
        Me.RenmeNiaDocumentControl_btnSaveClose.Name = "RenmeNiaDocumentControl_btnSaveClose"
        Me.RenmeNiaDocumentControl_btnSaveClose.ShowImage = True
        Me.RenmeNiaDocumentControl_btnSaveClose.SuperTip = "Save and close the current document."
        '
        'RenmeNiaDocumentControl_btnRenameSaveClose
        '
        Me.RenmeNiaDocumentControl_btnRenameSaveClose.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaDocumentControl_btnRenameSaveClose.Enabled = False
        Me.RenmeNiaDocumentControl_btnRenameSaveClose.Label = "Rename && Close"
        Me.RenmeNiaDocumentControl_btnRenameSaveClose.Name = "RenmeNiaDocumentControl_btnRenameSaveClose"
        Me.RenmeNiaDocumentControl_btnRenameSaveClose.ShowImage = True
        Me.RenmeNiaDocumentControl_btnRenameSaveClose.SuperTip = "Rename the current document before saving and closing."
        '
        'RenmeNiaDocumentControl_btnSaveTimeRecording
        '
        Me.RenmeNiaDocumentControl_btnSaveTimeRecording.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaDocumentControl_btnSaveTimeRecording.Enabled = False
        Me.RenmeNiaDocumentControl_btnSaveTimeRecording.Label = "Time Save && Close"
        Me.RenmeNiaDocumentControl_btnSaveTimeRecording.Name = "RenmeNiaDocumentControl_btnSaveTimeRecording"
        Me.RenmeNiaDocumentControl_btnSaveTimeRecording.ShowImage = True
        Me.RenmeNiaDocumentControl_btnSaveTimeRecording.SuperTip = "Save & close the current document, and create a time entry for this document on " &
    "the matter."
        '
        'RenmeNiaDocumentControl_btnSave
        '
        Me.RenmeNiaDocumentControl_btnSave.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaDocumentControl_btnSave.Enabled = False
        Me.RenmeNiaDocumentControl_btnSave.Label = "Save"
        Me.RenmeNiaDocumentControl_btnSave.Name = "RenmeNiaDocumentControl_btnSave"
        Me.RenmeNiaDocumentControl_btnSave.ShowImage = True
        Me.RenmeNiaDocumentControl_btnSave.SuperTip = "Save the current document and create a new document version on the Matter."
        '
        'RenmeNiaDocumentControl_btnCancel
        '
        Me.RenmeNiaDocumentControl_btnCancel.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaDocumentControl_btnCancel.Enabled = False
        Me.RenmeNiaDocumentControl_btnCancel.Label = "Close"
        Me.RenmeNiaDocumentControl_btnCancel.Name = "RenmeNiaDocumentControl_btnCancel"
        Me.RenmeNiaDocumentControl_btnCancel.OfficeImageId = "FileClose"
        Me.RenmeNiaDocumentControl_btnCancel.ShowImage = True
        Me.RenmeNiaDocumentControl_btnCancel.SuperTip = "Close the current document."
        '
        'RenmeNiaDocumentControl_btnUpdate
        '
        Me.RenmeNiaDocumentControl_btnUpdate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaDocumentControl_btnUpdate.Enabled = False
        Me.RenmeNiaDocumentControl_btnUpdate.Label = "Update"
        Me.RenmeNiaDocumentControl_btnUpdate.Name = "RenmeNiaDocumentControl_btnUpdate"
        Me.RenmeNiaDocumentControl_btnUpdate.ShowImage = True
        Me.RenmeNiaDocumentControl_btnUpdate.SuperTip = "Update the data with the current information from the Matter."
        '
        'RenmeNiaDocumentControl_btnDelete
        '
        Me.RenmeNiaDocumentControl_btnDelete.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaDocumentControl_btnDelete.Enabled = False
        Me.RenmeNiaDocumentControl_btnDelete.Label = "Delete"
        Me.RenmeNiaDocumentControl_btnDelete.Name = "RenmeNiaDocumentControl_btnDelete"
        Me.RenmeNiaDocumentControl_btnDelete.ShowImage = True
        Me.RenmeNiaDocumentControl_btnDelete.SuperTip = "Delete the document from the Matter."
        '
        'RenmeNiaDocumentControl_btnShareDocument
        '
        Me.RenmeNiaDocumentControl_btnShareDocument.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaDocumentControl_btnShareDocument.Enabled = False
        Me.RenmeNiaDocumentControl_btnShareDocument.Label = "Share Document"
        Me.RenmeNiaDocumentControl_btnShareDocument.Name = "RenmeNiaDocumentControl_btnShareDocument"
        Me.RenmeNiaDocumentControl_btnShareDocument.ShowImage = True
        Me.RenmeNiaDocumentControl_btnShareDocument.SuperTip = "Share document via ObvoLio"
        '
        'TabRenmeNia
        '
        Me.TabRenmeNia.Groups.Add(Me.RenmeNia_grpDocumentControl)
        Me.TabRenmeNia.Groups.Add(Me.TabRenmeNia_grpRenmeNiaActivity)
        Me.TabRenmeNia.Groups.Add(Me.TabRenmeNia_grpTeams)
        Me.TabRenmeNia.Groups.Add(Me.RenmeNia_grpAdvancedFunctions)
        Me.TabRenmeNia.Groups.Add(Me.RenmeNia_grpEditing)
        Me.TabRenmeNia.Groups.Add(Me.RenmeNia_grpMailingControl)
        Me.TabRenmeNia.Groups.Add(Me.TabRenmeNia_grpRenmeNiaExpressWordbill)
        Me.TabRenmeNia.Groups.Add(Me.TabRenmeNia_grpRenmeNiaInvoice)
        Me.TabRenmeNia.Groups.Add(Me.TabRenmeNia_grpFeedback)
        Me.TabRenmeNia.KeyTip = "D"
        Me.TabRenmeNia.Label = "RENMENIA"
        Me.TabRenmeNia.Name = "TabRenmeNia"
        Me.TabRenmeNia.Position = Me.Factory.RibbonPosition.BeforeOfficeId("TabHome")
        Me.TabRenmeNia.Visible = False
        '
        'TabRenmeNia_grpRenmeNiaActivity
        '
        Me.TabRenmeNia_grpRenmeNiaActivity.Items.Add(Me.RenmeNiaActivity_btnIsBillable)
        Me.TabRenmeNia_grpRenmeNiaActivity.Items.Add(Me.RenmeNiaActivity_btnTimer)
        Me.TabRenmeNia_grpRenmeNiaActivity.Label = "Activity"
        Me.TabRenmeNia_grpRenmeNiaActivity.Name = "TabRenmeNia_grpRenmeNiaActivity"
        '
        'RenmeNiaActivity_btnIsBillable
        '
        Me.RenmeNiaActivity_btnIsBillable.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaActivity_btnIsBillable.Enabled = False
        Me.RenmeNiaActivity_btnIsBillable.Label = "Billable"
        Me.RenmeNiaActivity_btnIsBillable.Name = "RenmeNiaActivity_btnIsBillable"
        Me.RenmeNiaActivity_btnIsBillable.ShowImage = True
        '
        'RenmeNiaActivity_btnTimer
        '
        Me.RenmeNiaActivity_btnTimer.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaActivity_btnTimer.Enabled = False
        Me.RenmeNiaActivity_btnTimer.Label = "Pause Timer"
        Me.RenmeNiaActivity_btnTimer.Name = "RenmeNiaActivity_btnTimer"
        Me.RenmeNiaActivity_btnTimer.ShowImage = True
        '
        'TabRenmeNia_grpTeams
        '
        Me.TabRenmeNia_grpTeams.Items.Add(Me.btnTeamsSendDocument)
        Me.TabRenmeNia_grpTeams.Label = "Microsoft Teams"
        Me.TabRenmeNia_grpTeams.Name = "TabRenmeNia_grpTeams"
        '
        'btnTeamsSendDocument
        '
        Me.btnTeamsSendDocument.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnTeamsSendDocument.Enabled = False
        Me.btnTeamsSendDocument.Label = "Send Document"
        Me.btnTeamsSendDocument.Name = "btnTeamsSendDocument"
        Me.btnTeamsSendDocument.ShowImage = True
        Me.btnTeamsSendDocument.SuperTip = "Send a link to this document via Microsoft Teams"
        '
        'RenmeNia_grpAdvancedFunctions
        '
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.Box1)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnApplyContainer)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnRunFillins)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnConvertFieldsToText)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnEncText)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnMultiplePrint)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_mnuSaveAs)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnLeapSpellChecker)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnSaveNormal)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnSpecialPaste)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnSavePDFToMatter)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_mnuEmail)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnRename)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.RenmeNiaAdvancedFunctions_btnCc)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.btnShowFieldProperties)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.btnFormatFields)
        Me.RenmeNia_grpAdvancedFunctions.Items.Add(Me.btnInsertClause)
        Me.RenmeNia_grpAdvancedFunctions.Label = "Advanced Functions"
        Me.RenmeNia_grpAdvancedFunctions.Name = "RenmeNia_grpAdvancedFunctions"
        '
        'Box1
        '
        Me.Box1.Items.Add(Me.RenmeNiaAdvancedFunctions_btnBringToFront)
        Me.Box1.Name = "Box1"
        '
        'RenmeNiaAdvancedFunctions_btnBringToFront
        '
        Me.RenmeNiaAdvancedFunctions_btnBringToFront.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaAdvancedFunctions_btnBringToFront.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnBringToFront.Label = "Bring to Front"
        Me.RenmeNiaAdvancedFunctions_btnBringToFront.Name = "RenmeNiaAdvancedFunctions_btnBringToFront"
        Me.RenmeNiaAdvancedFunctions_btnBringToFront.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnBringToFront.SuperTip = "This will make the LEAP application window the foremost window."
        '
        'RenmeNiaAdvancedFunctions_btnApplyContainer
        '
        Me.RenmeNiaAdvancedFunctions_btnApplyContainer.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnApplyContainer.Label = "Apply Document Type"
        Me.RenmeNiaAdvancedFunctions_btnApplyContainer.Name = "RenmeNiaAdvancedFunctions_btnApplyContainer"
        Me.RenmeNiaAdvancedFunctions_btnApplyContainer.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnApplyContainer.SuperTip = "Change the Document Type for this document."
        '
        'RenmeNiaAdvancedFunctions_btnRunFillins
        '
        Me.RenmeNiaAdvancedFunctions_btnRunFillins.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnRunFillins.Label = "Run Fillin"
        Me.RenmeNiaAdvancedFunctions_btnRunFillins.Name = "RenmeNiaAdvancedFunctions_btnRunFillins"
        Me.RenmeNiaAdvancedFunctions_btnRunFillins.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnRunFillins.SuperTip = "Run all 'ask' and 'fillin' questions within the current document."
        '
        'RenmeNiaAdvancedFunctions_btnConvertFieldsToText
        '
        Me.RenmeNiaAdvancedFunctions_btnConvertFieldsToText.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnConvertFieldsToText.Label = "Convert Fields to Text"
        Me.RenmeNiaAdvancedFunctions_btnConvertFieldsToText.Name = "RenmeNiaAdvancedFunctions_btnConvertFieldsToText"
        Me.RenmeNiaAdvancedFunctions_btnConvertFieldsToText.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnConvertFieldsToText.SuperTip = "Convert the selected fields in the current document to text."
        '
        'RenmeNiaAdvancedFunctions_btnEncText
        '
        Me.RenmeNiaAdvancedFunctions_btnEncText.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnEncText.Label = "Enclosures Text"
        Me.RenmeNiaAdvancedFunctions_btnEncText.Name = "RenmeNiaAdvancedFunctions_btnEncText"
        Me.RenmeNiaAdvancedFunctions_btnEncText.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnEncText.SuperTip = "Toggle the enclosures text in the current document."
        '
        'RenmeNiaAdvancedFunctions_btnMultiplePrint
        '
        Me.RenmeNiaAdvancedFunctions_btnMultiplePrint.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnMultiplePrint.Label = "Multiple Print"
        Me.RenmeNiaAdvancedFunctions_btnMultiplePrint.Name = "RenmeNiaAdvancedFunctions_btnMultiplePrint"
        Me.RenmeNiaAdvancedFunctions_btnMultiplePrint.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnMultiplePrint.SuperTip = "Print multiple documents for each related entity on the matter."
        '
        'RenmeNiaAdvancedFunctions_mnuSaveAs
        '
        Me.RenmeNiaAdvancedFunctions_mnuSaveAs.Enabled = False
        Me.RenmeNiaAdvancedFunctions_mnuSaveAs.Items.Add(Me.RenmeNiaAdvancedFunctions_btnSaveACopy)
        Me.RenmeNiaAdvancedFunctions_mnuSaveAs.Items.Add(Me.RenmeNiaAdvancedFunctions_btnSaveToMatter)
        Me.RenmeNiaAdvancedFunctions_mnuSaveAs.Items.Add(Me.RenmeNiaAdvancedFunctions_btnSaveAs)
        Me.RenmeNiaAdvancedFunctions_mnuSaveAs.Label = "Save As ..."
        Me.RenmeNiaAdvancedFunctions_mnuSaveAs.Name = "RenmeNiaAdvancedFunctions_mnuSaveAs"
        Me.RenmeNiaAdvancedFunctions_mnuSaveAs.ShowImage = True
        '
        'RenmeNiaAdvancedFunctions_btnSaveACopy
        '
        Me.RenmeNiaAdvancedFunctions_btnSaveACopy.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnSaveACopy.Label = "Copy of Document on Matter"
        Me.RenmeNiaAdvancedFunctions_btnSaveACopy.Name = "RenmeNiaAdvancedFunctions_btnSaveACopy"
        Me.RenmeNiaAdvancedFunctions_btnSaveACopy.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnSaveACopy.SuperTip = "Save a copy of the document to the matter (Continue working on the original docum" &
    "ent)."
        '
        'RenmeNiaAdvancedFunctions_btnSaveToMatter
        '
        Me.RenmeNiaAdvancedFunctions_btnSaveToMatter.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnSaveToMatter.Label = "New Document on Matter"
        Me.RenmeNiaAdvancedFunctions_btnSaveToMatter.Name = "RenmeNiaAdvancedFunctions_btnSaveToMatter"
        Me.RenmeNiaAdvancedFunctions_btnSaveToMatter.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnSaveToMatter.SuperTip = "Save this document as a new document to the Matter (Continue working on the new d" &
    "ocument)."
        '
        'RenmeNiaAdvancedFunctions_btnSaveAs
        '
        Me.RenmeNiaAdvancedFunctions_btnSaveAs.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnSaveAs.Label = "To Disk"
        Me.RenmeNiaAdvancedFunctions_btnSaveAs.Name = "RenmeNiaAdvancedFunctions_btnSaveAs"
        Me.RenmeNiaAdvancedFunctions_btnSaveAs.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnSaveAs.SuperTip = "Save the document to disk."
        '
        'RenmeNiaAdvancedFunctions_btnLeapSpellChecker
        '
        Me.RenmeNiaAdvancedFunctions_btnLeapSpellChecker.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnLeapSpellChecker.Label = "LEAP Spell Checker"
        Me.RenmeNiaAdvancedFunctions_btnLeapSpellChecker.Name = "RenmeNiaAdvancedFunctions_btnLeapSpellChecker"
        Me.RenmeNiaAdvancedFunctions_btnLeapSpellChecker.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnLeapSpellChecker.SuperTip = "Run a spell check throughout the document which will also check the data within fi" &
    "elds."
        '
        'RenmeNiaAdvancedFunctions_btnSaveNormal
        '
        Me.RenmeNiaAdvancedFunctions_btnSaveNormal.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnSaveNormal.Label = "Save Normal Template"
        Me.RenmeNiaAdvancedFunctions_btnSaveNormal.Name = "RenmeNiaAdvancedFunctions_btnSaveNormal"
        Me.RenmeNiaAdvancedFunctions_btnSaveNormal.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnSaveNormal.SuperTip = "Save the normal document template (normal.dotm)"
        '
        'RenmeNiaAdvancedFunctions_btnSpecialPaste
        '
        Me.RenmeNiaAdvancedFunctions_btnSpecialPaste.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnSpecialPaste.Label = "Paste with Fields"
        Me.RenmeNiaAdvancedFunctions_btnSpecialPaste.Name = "RenmeNiaAdvancedFunctions_btnSpecialPaste"
        Me.RenmeNiaAdvancedFunctions_btnSpecialPaste.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnSpecialPaste.SuperTip = "Paste the contents of the clipboard directly into the document including fields"
        '
        'RenmeNiaAdvancedFunctions_btnSavePDFToMatter
        '
        Me.RenmeNiaAdvancedFunctions_btnSavePDFToMatter.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnSavePDFToMatter.Label = "Save to Matter as PDF"
        Me.RenmeNiaAdvancedFunctions_btnSavePDFToMatter.Name = "RenmeNiaAdvancedFunctions_btnSavePDFToMatter"
        Me.RenmeNiaAdvancedFunctions_btnSavePDFToMatter.ShowImage = True
        '
        'RenmeNiaAdvancedFunctions_mnuEmail
        '
        Me.RenmeNiaAdvancedFunctions_mnuEmail.Enabled = False
        Me.RenmeNiaAdvancedFunctions_mnuEmail.Items.Add(Me.RenmeNiaAdvancedFunctions_btnEmailAsAttachment)
        Me.RenmeNiaAdvancedFunctions_mnuEmail.Items.Add(Me.RenmeNiaAdvancedFunctions_btnEmailAsPDF)
        Me.RenmeNiaAdvancedFunctions_mnuEmail.Items.Add(Me.RenmeNiaAdvancedFunctions_btnEmailAsContent)
        Me.RenmeNiaAdvancedFunctions_mnuEmail.Items.Add(Me.RenmeNiaAdvancedFunctions_btnEmailAsBody)
        Me.RenmeNiaAdvancedFunctions_mnuEmail.Items.Add(Me.RenmeNiaAdvancedFunctions_btnEmailAsLink)
        Me.RenmeNiaAdvancedFunctions_mnuEmail.Label = "Email As ..."
        Me.RenmeNiaAdvancedFunctions_mnuEmail.Name = "RenmeNiaAdvancedFunctions_mnuEmail"
        Me.RenmeNiaAdvancedFunctions_mnuEmail.ShowImage = True
        '
        'RenmeNiaAdvancedFunctions_btnEmailAsAttachment
        '
        Me.RenmeNiaAdvancedFunctions_btnEmailAsAttachment.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnEmailAsAttachment.Label = "Attachment"
        Me.RenmeNiaAdvancedFunctions_btnEmailAsAttachment.Name = "RenmeNiaAdvancedFunctions_btnEmailAsAttachment"
        Me.RenmeNiaAdvancedFunctions_btnEmailAsAttachment.ShowImage = True
        '
        'RenmeNiaAdvancedFunctions_btnEmailAsPDF
        '
        Me.RenmeNiaAdvancedFunctions_btnEmailAsPDF.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnEmailAsPDF.Label = "PDF"
        Me.RenmeNiaAdvancedFunctions_btnEmailAsPDF.Name = "RenmeNiaAdvancedFunctions_btnEmailAsPDF"
        Me.RenmeNiaAdvancedFunctions_btnEmailAsPDF.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnEmailAsPDF.SuperTip = "Create a new email with the current document as an attachment in PDF format."
        '
        'RenmeNiaAdvancedFunctions_btnEmailAsContent
        '
        Me.RenmeNiaAdvancedFunctions_btnEmailAsContent.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnEmailAsContent.Label = "Content"
        Me.RenmeNiaAdvancedFunctions_btnEmailAsContent.Name = "RenmeNiaAdvancedFunctions_btnEmailAsContent"
        Me.RenmeNiaAdvancedFunctions_btnEmailAsContent.ShowImage = True
        '
        'RenmeNiaAdvancedFunctions_btnEmailAsBody
        '
        Me.RenmeNiaAdvancedFunctions_btnEmailAsBody.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnEmailAsBody.Label = "Body"
        Me.RenmeNiaAdvancedFunctions_btnEmailAsBody.Name = "RenmeNiaAdvancedFunctions_btnEmailAsBody"
        Me.RenmeNiaAdvancedFunctions_btnEmailAsBody.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnEmailAsBody.SuperTip = "Copy the contents of the Body bookmark from the current document into the body of " &
    "an email."
        '
        'RenmeNiaAdvancedFunctions_btnEmailAsLink
        '
        Me.RenmeNiaAdvancedFunctions_btnEmailAsLink.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnEmailAsLink.Label = "Link To..."
        Me.RenmeNiaAdvancedFunctions_btnEmailAsLink.Name = "RenmeNiaAdvancedFunctions_btnEmailAsLink"
        Me.RenmeNiaAdvancedFunctions_btnEmailAsLink.ShowImage = True
        '
        'RenmeNiaAdvancedFunctions_btnRename
        '
        Me.RenmeNiaAdvancedFunctions_btnRename.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnRename.Label = "Rename"
        Me.RenmeNiaAdvancedFunctions_btnRename.Name = "RenmeNiaAdvancedFunctions_btnRename"
        Me.RenmeNiaAdvancedFunctions_btnRename.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnRename.SuperTip = "Rename the current document."
        '
        'RenmeNiaAdvancedFunctions_btnCc
        '
        Me.RenmeNiaAdvancedFunctions_btnCc.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnCc.Label = "Cc"
        Me.RenmeNiaAdvancedFunctions_btnCc.Name = "RenmeNiaAdvancedFunctions_btnCc"
        Me.RenmeNiaAdvancedFunctions_btnCc.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnCc.SuperTip = "Open the list of matter cards and insert into Encl bookmark"
        '
        'btnShowFieldProperties
        '
        Me.btnShowFieldProperties.Enabled = False
        Me.btnShowFieldProperties.KeyTip = "F"
        Me.btnShowFieldProperties.Label = "Field Properties"
        Me.btnShowFieldProperties.Name = "btnShowFieldProperties"
        Me.btnShowFieldProperties.ShowImage = True
        Me.btnShowFieldProperties.SuperTip = "Edit field properties"
        '
        'btnFormatFields
        '
        Me.btnFormatFields.Enabled = False
        Me.btnFormatFields.KeyTip = "X"
        Me.btnFormatFields.Label = "Format Fields"
        Me.btnFormatFields.Name = "btnFormatFields"
        Me.btnFormatFields.ShowImage = True
        Me.btnFormatFields.SuperTip = "Format the selected field."
        '
        'btnInsertClause
        '
        Me.btnInsertClause.Enabled = False
        Me.btnInsertClause.Label = "Insert Clause"
        Me.btnInsertClause.Name = "btnInsertClause"
        Me.btnInsertClause.ShowImage = True
        Me.btnInsertClause.SuperTip = "Insert a clause"
        '
        'RenmeNia_grpEditing
        '
        Me.RenmeNia_grpEditing.Items.Add(Me.RenmeNiaEditing_mnuEditing)
        Me.RenmeNia_grpEditing.Items.Add(Me.RenmeNiaEditing_btnChangeMatterData)
        Me.RenmeNia_grpEditing.Label = "Editing"
        Me.RenmeNia_grpEditing.Name = "RenmeNia_grpEditing"
        '
        'RenmeNiaEditing_mnuEditing
        '
        Me.RenmeNiaEditing_mnuEditing.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaEditing_mnuEditing.Enabled = False
        Me.RenmeNiaEditing_mnuEditing.Items.Add(Me.RenmeNiaAdvancedFunctions_btnInsertNewFields)
        Me.RenmeNiaEditing_mnuEditing.Items.Add(Me.RenmeNiaAdvancedFunctions_btnInsert)
        Me.RenmeNiaEditing_mnuEditing.Items.Add(Me.RenmeNiaAdvancedFunctions_btnFormatFields)
        Me.RenmeNiaEditing_mnuEditing.Items.Add(Me.RenmeNiaAdvancedFunctions_btnReplaceReferences)
        Me.RenmeNiaEditing_mnuEditing.Items.Add(Me.RenmeNiaAdvancedFunctions_btnToggleFields)
        Me.RenmeNiaEditing_mnuEditing.Items.Add(Me.RenmeNiaAdvancedFunctions_btnShadeContentControls)
        Me.RenmeNiaEditing_mnuEditing.Items.Add(Me.RenmeNiaAdvancedFunctions_btnCheckFields)
        Me.RenmeNiaEditing_mnuEditing.Items.Add(Me.btnShowTableFieldProperties)
        Me.RenmeNiaEditing_mnuEditing.Label = "Editing"
        Me.RenmeNiaEditing_mnuEditing.Name = "RenmeNiaEditing_mnuEditing"
        Me.RenmeNiaEditing_mnuEditing.SuperTip = "Insert a field from the database into the current document."
        '
        'RenmeNiaAdvancedFunctions_btnInsertNewFields
        '
        Me.RenmeNiaAdvancedFunctions_btnInsertNewFields.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnInsertNewFields.Label = "Insert Fields"
        Me.RenmeNiaAdvancedFunctions_btnInsertNewFields.Name = "RenmeNiaAdvancedFunctions_btnInsertNewFields"
        Me.RenmeNiaAdvancedFunctions_btnInsertNewFields.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnInsertNewFields.SuperTip = "Insert a field from the database into the current document."
        '
        'RenmeNiaAdvancedFunctions_btnInsert
        '
        Me.RenmeNiaAdvancedFunctions_btnInsert.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnInsert.Label = "Insert Legacy Fields"
        Me.RenmeNiaAdvancedFunctions_btnInsert.Name = "RenmeNiaAdvancedFunctions_btnInsert"
        Me.RenmeNiaAdvancedFunctions_btnInsert.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnInsert.SuperTip = "Insert a field from the database into the current document."
        '
        'RenmeNiaAdvancedFunctions_btnFormatFields
        '
        Me.RenmeNiaAdvancedFunctions_btnFormatFields.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnFormatFields.Label = "Format Fields"
        Me.RenmeNiaAdvancedFunctions_btnFormatFields.Name = "RenmeNiaAdvancedFunctions_btnFormatFields"
        Me.RenmeNiaAdvancedFunctions_btnFormatFields.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnFormatFields.SuperTip = "Format the selected field."
        '
        'RenmeNiaAdvancedFunctions_btnReplaceReferences
        '
        Me.RenmeNiaAdvancedFunctions_btnReplaceReferences.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnReplaceReferences.Label = "Replace References"
        Me.RenmeNiaAdvancedFunctions_btnReplaceReferences.Name = "RenmeNiaAdvancedFunctions_btnReplaceReferences"
        Me.RenmeNiaAdvancedFunctions_btnReplaceReferences.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnReplaceReferences.SuperTip = "Replace a current field reference with a new reference in the current document."
        '
        'RenmeNiaAdvancedFunctions_btnToggleFields
        '
        Me.RenmeNiaAdvancedFunctions_btnToggleFields.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnToggleFields.Label = "Toggle Field Name"
        Me.RenmeNiaAdvancedFunctions_btnToggleFields.Name = "RenmeNiaAdvancedFunctions_btnToggleFields"
        Me.RenmeNiaAdvancedFunctions_btnToggleFields.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnToggleFields.SuperTip = "Toggle field names for all mergefields and content controls"
        '
        'RenmeNiaAdvancedFunctions_btnShadeContentControls
        '
        Me.RenmeNiaAdvancedFunctions_btnShadeContentControls.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnShadeContentControls.Label = "Toggle Field Shading"
        Me.RenmeNiaAdvancedFunctions_btnShadeContentControls.Name = "RenmeNiaAdvancedFunctions_btnShadeContentControls"
        Me.RenmeNiaAdvancedFunctions_btnShadeContentControls.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnShadeContentControls.SuperTip = "Toggle shading for content control fields"
        '
        'RenmeNiaAdvancedFunctions_btnCheckFields
        '
        Me.RenmeNiaAdvancedFunctions_btnCheckFields.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnCheckFields.Label = "Check Fields"
        Me.RenmeNiaAdvancedFunctions_btnCheckFields.Name = "RenmeNiaAdvancedFunctions_btnCheckFields"
        Me.RenmeNiaAdvancedFunctions_btnCheckFields.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnCheckFields.SuperTip = "Check fields before Update"
        '
        'btnShowTableFieldProperties
        '
        Me.btnShowTableFieldProperties.Enabled = False
        Me.btnShowTableFieldProperties.Label = "Table Field Properties"
        Me.btnShowTableFieldProperties.Name = "btnShowTableFieldProperties"
        Me.btnShowTableFieldProperties.ShowImage = True
        Me.btnShowTableFieldProperties.SuperTip = "Edit table field properties"
        '
        'RenmeNiaEditing_btnChangeMatterData
        '
        Me.RenmeNiaEditing_btnChangeMatterData.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaEditing_btnChangeMatterData.Enabled = False
        Me.RenmeNiaEditing_btnChangeMatterData.Label = "Change Matter"
        Me.RenmeNiaEditing_btnChangeMatterData.Name = "RenmeNiaEditing_btnChangeMatterData"
        Me.RenmeNiaEditing_btnChangeMatterData.ShowImage = True
        Me.RenmeNiaEditing_btnChangeMatterData.SuperTip = "Get data from a different matter."
        '
        'RenmeNia_grpMailingControl
        '
        Me.RenmeNia_grpMailingControl.Items.Add(Me.RenmeNia_grpMailingControl_btnFirstRecord)
        Me.RenmeNia_grpMailingControl.Items.Add(Me.RenmeNia_grpMailingControl_btnPreviousRecord)
        Me.RenmeNia_grpMailingControl.Items.Add(Me.RenmeNia_grpMailingControl_btnNextRecord)
        Me.RenmeNia_grpMailingControl.Items.Add(Me.RenmeNia_grpMailingControl_btnLastRecord)
        Me.RenmeNia_grpMailingControl.Label = "Mailing Control"
        Me.RenmeNia_grpMailingControl.Name = "RenmeNia_grpMailingControl"
        '
        'RenmeNia_grpMailingControl_btnFirstRecord
        '
        Me.RenmeNia_grpMailingControl_btnFirstRecord.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNia_grpMailingControl_btnFirstRecord.Enabled = False
        Me.RenmeNia_grpMailingControl_btnFirstRecord.Label = "First"
        Me.RenmeNia_grpMailingControl_btnFirstRecord.Name = "RenmeNia_grpMailingControl_btnFirstRecord"
        Me.RenmeNia_grpMailingControl_btnFirstRecord.ShowImage = True
        Me.RenmeNia_grpMailingControl_btnFirstRecord.SuperTip = "Populate the mailing document from the first Matter or Card."
        '
        'RenmeNia_grpMailingControl_btnPreviousRecord
        '
        Me.RenmeNia_grpMailingControl_btnPreviousRecord.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNia_grpMailingControl_btnPreviousRecord.Enabled = False
        Me.RenmeNia_grpMailingControl_btnPreviousRecord.Label = "Previous"
        Me.RenmeNia_grpMailingControl_btnPreviousRecord.Name = "RenmeNia_grpMailingControl_btnPreviousRecord"
        Me.RenmeNia_grpMailingControl_btnPreviousRecord.ShowImage = True
        Me.RenmeNia_grpMailingControl_btnPreviousRecord.SuperTip = "Populate the mailing document from the previous Matter or Card."
        '
        'RenmeNia_grpMailingControl_btnNextRecord
        '
        Me.RenmeNia_grpMailingControl_btnNextRecord.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNia_grpMailingControl_btnNextRecord.Enabled = False
        Me.RenmeNia_grpMailingControl_btnNextRecord.Label = "Next"
        Me.RenmeNia_grpMailingControl_btnNextRecord.Name = "RenmeNia_grpMailingControl_btnNextRecord"
        Me.RenmeNia_grpMailingControl_btnNextRecord.ShowImage = True
        Me.RenmeNia_grpMailingControl_btnNextRecord.SuperTip = "Populate the mailing document from the next Matter or Card."
        '
        'RenmeNia_grpMailingControl_btnLastRecord
        '
        Me.RenmeNia_grpMailingControl_btnLastRecord.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNia_grpMailingControl_btnLastRecord.Enabled = False
        Me.RenmeNia_grpMailingControl_btnLastRecord.Label = "Last"
        Me.RenmeNia_grpMailingControl_btnLastRecord.Name = "RenmeNia_grpMailingControl_btnLastRecord"
        Me.RenmeNia_grpMailingControl_btnLastRecord.ShowImage = True
        Me.RenmeNia_grpMailingControl_btnLastRecord.SuperTip = "Populate the mailing document from the last Matter or Card."
        '
        'TabRenmeNia_grpRenmeNiaExpressWordbill
        '
        Me.TabRenmeNia_grpRenmeNiaExpressWordbill.Items.Add(Me.RenmeNiaExpressWordbill_btnLaunchTableEditor)
        Me.TabRenmeNia_grpRenmeNiaExpressWordbill.Items.Add(Me.RenmeNiaExpressWordbill_btnInsert)
        Me.TabRenmeNia_grpRenmeNiaExpressWordbill.Items.Add(Me.RenmeNiaExpressWordbill_btnInsertRapidPayFooter)
        Me.TabRenmeNia_grpRenmeNiaExpressWordbill.Label = "Wordbill"
        Me.TabRenmeNia_grpRenmeNiaExpressWordbill.Name = "TabRenmeNia_grpRenmeNiaExpressWordbill"
        '
        'RenmeNiaExpressWordbill_btnLaunchTableEditor
        '
        Me.RenmeNiaExpressWordbill_btnLaunchTableEditor.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaExpressWordbill_btnLaunchTableEditor.Enabled = False
        Me.RenmeNiaExpressWordbill_btnLaunchTableEditor.Label = "Table Editor"
        Me.RenmeNiaExpressWordbill_btnLaunchTableEditor.Name = "RenmeNiaExpressWordbill_btnLaunchTableEditor"
        Me.RenmeNiaExpressWordbill_btnLaunchTableEditor.ShowImage = True
        Me.RenmeNiaExpressWordbill_btnLaunchTableEditor.SuperTip = "Launch the Wordbill Table Editor"
        '
        'RenmeNiaExpressWordbill_btnInsert
        '
        Me.RenmeNiaExpressWordbill_btnInsert.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaExpressWordbill_btnInsert.Enabled = False
        Me.RenmeNiaExpressWordbill_btnInsert.Label = "Insert ..."
        Me.RenmeNiaExpressWordbill_btnInsert.Name = "RenmeNiaExpressWordbill_btnInsert"
        Me.RenmeNiaExpressWordbill_btnInsert.ShowImage = True
        Me.RenmeNiaExpressWordbill_btnInsert.SuperTip = "Launch the Wordbill Insert Field Pane"
        '
        'RenmeNiaExpressWordbill_btnInsertRapidPayFooter
        '
        Me.RenmeNiaExpressWordbill_btnInsertRapidPayFooter.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaExpressWordbill_btnInsertRapidPayFooter.Enabled = False
        Me.RenmeNiaExpressWordbill_btnInsertRapidPayFooter.Label = "Insert RapidPay"
        Me.RenmeNiaExpressWordbill_btnInsertRapidPayFooter.Name = "RenmeNiaExpressWordbill_btnInsertRapidPayFooter"
        Me.RenmeNiaExpressWordbill_btnInsertRapidPayFooter.ShowImage = True
        Me.RenmeNiaExpressWordbill_btnInsertRapidPayFooter.SuperTip = "Insert a RapidPay Reference"
        '
        'TabRenmeNia_grpRenmeNiaInvoice
        '
        Me.TabRenmeNia_grpRenmeNiaInvoice.Items.Add(Me.btnShowInvoiceInsertFieldPane)
        Me.TabRenmeNia_grpRenmeNiaInvoice.Label = "Invoice"
        Me.TabRenmeNia_grpRenmeNiaInvoice.Name = "TabRenmeNia_grpRenmeNiaInvoice"
        '
        'btnShowInvoiceInsertFieldPane
        '
        Me.btnShowInvoiceInsertFieldPane.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnShowInvoiceInsertFieldPane.Enabled = False
        Me.btnShowInvoiceInsertFieldPane.Label = "Insert ..."
        Me.btnShowInvoiceInsertFieldPane.Name = "btnShowInvoiceInsertFieldPane"
        Me.btnShowInvoiceInsertFieldPane.ShowImage = True
        Me.btnShowInvoiceInsertFieldPane.SuperTip = "Launch the Invoice Insert Field Pane"
        '
        'TabRenmeNia_grpFeedback
        '
        Me.TabRenmeNia_grpFeedback.Items.Add(Me.RenmeNiaAdvancedFunctions_btnFeedback)
        Me.TabRenmeNia_grpFeedback.Label = "Feedback"
        Me.TabRenmeNia_grpFeedback.Name = "TabRenmeNia_grpFeedback"
        '
        'RenmeNiaAdvancedFunctions_btnFeedback
        '
        Me.RenmeNiaAdvancedFunctions_btnFeedback.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RenmeNiaAdvancedFunctions_btnFeedback.Enabled = False
        Me.RenmeNiaAdvancedFunctions_btnFeedback.Label = "Provide Feedback"
        Me.RenmeNiaAdvancedFunctions_btnFeedback.Name = "RenmeNiaAdvancedFunctions_btnFeedback"
        Me.RenmeNiaAdvancedFunctions_btnFeedback.ShowImage = True
        Me.RenmeNiaAdvancedFunctions_btnFeedback.SuperTip = "This will direct you to a webpage where you can provide feedback about the precede" &
    "nt."
        '
        'TabHome_grpRecoverToolbar
        '
        Me.TabHome_grpRecoverToolbar.DialogLauncher = RibbonDialogLauncherImpl2
        Me.TabHome_grpRecoverToolbar.Items.Add(Me.TabHomeRecoverToolbar_btnRecoverToolbar)
        Me.TabHome_grpRecoverToolbar.Label = "LEAP"
        Me.TabHome_grpRecoverToolbar.Name = "TabHome_grpRecoverToolbar"
        Me.TabHome_grpRecoverToolbar.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupClipboard")
        Me.TabHome_grpRecoverToolbar.Visible = False
        '
        'TabHomeRecoverToolbar_btnRecoverToolbar
        '
        Me.TabHomeRecoverToolbar_btnRecoverToolbar.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabHomeRecoverToolbar_btnRecoverToolbar.Label = "Reload Toolbar"
        Me.TabHomeRecoverToolbar_btnRecoverToolbar.Name = "TabHomeRecoverToolbar_btnRecoverToolbar"
        Me.TabHomeRecoverToolbar_btnRecoverToolbar.ShowImage = True
        Me.TabHomeRecoverToolbar_btnRecoverToolbar.SuperTip = "Reload the LEAP toolbar"
        '
        'TabHome
        '
        Me.TabHome.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.TabHome.ControlId.OfficeId = "TabHome"
        Me.TabHome.Groups.Add(Me.TabHome_grpTalveRexumentControl)
        Me.TabHome.Groups.Add(Me.TabHome_grpRenmeNia)
        Me.TabHome.Groups.Add(Me.TabHome_grpRecoverToolbar)
        Me.TabHome.Label = "TabHome"
        Me.TabHome.Name = "TabHome"
        '
        'TabHome_grpTalveRexumentControl
        '
        Me.TabHome_grpTalveRexumentControl.DialogLauncher = RibbonDialogLauncherImpl8
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnSaveClose)
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnRenameSaveClose)
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnSaveTimeRecording)
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnSave)
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnCancel)
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnUpdate)
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnRename)
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnDelete)
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnBringToFront)
        Me.TabHome_grpTalveRexumentControl.Items.Add(Me.TabHomeTalveRexumentControl_btnBillable)
        Me.TabHome_grpTalveRexumentControl.Label = "LEAP"
        Me.TabHome_grpTalveRexumentControl.Name = "TabHome_grpTalveRexumentControl"
        Me.TabHome_grpTalveRexumentControl.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupClipboard")
        '
        'TabHomeTalveRexumentControl_btnSaveClose
        '
        Me.TabHomeTalveRexumentControl_btnSaveClose.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabHomeTalveRexumentControl_btnSaveClose.Enabled = False
        Me.TabHomeTalveRexumentControl_btnSaveClose.Label = "Save && Close"
        Me.TabHomeTalveRexumentControl_btnSaveClose.Name = "TabHomeTalveRexumentControl_btnSaveClose"
        Me.TabHomeTalveRexumentControl_btnSaveClose.ShowImage = True
        Me.TabHomeTalveRexumentControl_btnSaveClose.SuperTip = "Save and close the current document."
        '
        'TabHomeTalveRexumentControl_btnRenameSaveClose
        '
        Me.TabHomeTalveRexumentControl_btnRenameSaveClose.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabHomeTalveRexumentControl_btnRenameSaveClose.Enabled = False
        Me.TabHomeTalveRexumentControl_btnRenameSaveClose.Label = "Rename && Close"
        Me.TabHomeTalveRexumentControl_btnRenameSaveClose.Name = "TabHomeTalveRexumentControl_btnRenameSaveClose"
        Me.TabHomeTalveRexumentControl_btnRenameSaveClose.ShowImage = True
        Me.TabHomeTalveRexumentControl_btnRenameSaveClose.SuperTip = "Rename the current document before saving and closing."
        '
        'TabHomeTalveRexumentControl_btnSaveTimeRecording
        '
        Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.Enabled = False
        Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.Label = "Time Save && Close"
        Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.Name = "TabHomeTalveRexumentControl_btnSaveTimeRecording"
        Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.ShowImage = True
        Me.TabHomeTalveRexumentControl_btnSaveTimeRecording.SuperTip = "Save & close the current document, and create a time entry for this document on " &
    "the matter."
        '
        'TabHomeTalveRexumentControl_btnSave
        '
        Me.TabHomeTalveRexumentControl_btnSave.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabHomeTalveRexumentControl_btnSave.Enabled = False
        Me.TabHomeTalveRexumentControl_btnSave.Label = "Save"
        Me.TabHomeTalveRexumentControl_btnSave.Name = "TabHomeTalveRexumentControl_btnSave"
        Me.TabHomeTalveRexumentControl_btnSave.ShowImage = True
        Me.TabHomeTalveRexumentControl_btnSave.SuperTip = "Save the current document and create a new document version on the Matter."
        '
        'TabHomeTalveRexumentControl_btnCancel
        '
        Me.TabHomeTalveRexumentControl_btnCancel.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabHomeTalveRexumentControl_btnCancel.Enabled = False
        Me.TabHomeTalveRexumentControl_btnCancel.Label = "Close"
        Me.TabHomeTalveRexumentControl_btnCancel.Name = "TabHomeTalveRexumentControl_btnCancel"
        Me.TabHomeTalveRexumentControl_btnCancel.OfficeImageId = "FileClose"
        Me.TabHomeTalveRexumentControl_btnCancel.ShowImage = True
        Me.TabHomeTalveRexumentControl_btnCancel.SuperTip = "Close the current document."
        '
        'TabHomeTalveRexumentControl_btnUpdate
        '
        Me.TabHomeTalveRexumentControl_btnUpdate.Enabled = False
        Me.TabHomeTalveRexumentControl_btnUpdate.Label = "Update"
        Me.TabHomeTalveRexumentControl_btnUpdate.Name = "TabHomeTalveRexumentControl_btnUpdate"
        Me.TabHomeTalveRexumentControl_btnUpdate.ShowImage = True
        Me.TabHomeTalveRexumentControl_btnUpdate.SuperTip = "Update the data with the current information from the Matter."
        '
        'TabHomeTalveRexumentControl_btnRename
        '
        Me.TabHomeTalveRexumentControl_btnRename.Enabled = False
        Me.TabHomeTalveRexumentControl_btnRename.Label = "Rename"
        Me.TabHomeTalveRexumentControl_btnRename.Name = "TabHomeTalveRexumentControl_btnRename"
        Me.TabHomeTalveRexumentControl_btnRename.ShowImage = True
        Me.TabHomeTalveRexumentControl_btnRename.SuperTip = "Rename the current document."
        '
        'TabHomeTalveRexumentControl_btnDelete
        '
        Me.TabHomeTalveRexumentControl_btnDelete.Enabled = False
        Me.TabHomeTalveRexumentControl_btnDelete.Label = "Delete"
        Me.TabHomeTalveRexumentControl_btnDelete.Name = "TabHomeTalveRexumentControl_btnDelete"
        Me.TabHomeTalveRexumentControl_btnDelete.ShowImage = True
        Me.TabHomeTalveRexumentControl_btnDelete.SuperTip = "Delete the document from the Matter."
        '
        'TabHomeTalveRexumentControl_btnBringToFront
        '
        Me.TabHomeTalveRexumentControl_btnBringToFront.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabHomeTalveRexumentControl_btnBringToFront.Enabled = False
        Me.TabHomeTalveRexumentControl_btnBringToFront.Label = "Bring to Front"
        Me.TabHomeTalveRexumentControl_btnBringToFront.Name = "TabHomeTalveRexumentControl_btnBringToFront"
        Me.TabHomeTalveRexumentControl_btnBringToFront.ShowImage = True
        Me.TabHomeTalveRexumentControl_btnBringToFront.SuperTip = "This will make the LEAP application window the foremost window."
        '
        'TabHomeTalveRexumentControl_btnBillable
        '
        Me.TabHomeTalveRexumentControl_btnBillable.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabHomeTalveRexumentControl_btnBillable.Enabled = False
        Me.TabHomeTalveRexumentControl_btnBillable.Label = "Billable"
        Me.TabHomeTalveRexumentControl_btnBillable.Name = "TabHomeTalveRexumentControl_btnBillable"
        Me.TabHomeTalveRexumentControl_btnBillable.ShowImage = True
        '
        'TabHome_grpRenmeNia
        '
        Me.TabHome_grpRenmeNia.DialogLauncher = RibbonDialogLauncherImpl9
        Me.TabHome_grpRenmeNia.Items.Add(Me.TabHomeRenmeNia_btnSaveToLEAP)
        Me.TabHome_grpRenmeNia.Label = "RenmeNia"
        Me.TabHome_grpRenmeNia.Name = "TabHome_grpRenmeNia"
        Me.TabHome_grpRenmeNia.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupClipboard")
        '
        'TabHomeRenmeNia_btnSaveToLEAP
        '
        Me.TabHomeRenmeNia_btnSaveToLEAP.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabHomeRenmeNia_btnSaveToLEAP.Enabled = False
        Me.TabHomeRenmeNia_btnSaveToLEAP.Label = "Save to Matter"
        Me.TabHomeRenmeNia_btnSaveToLEAP.Name = "TabHomeRenmeNia_btnSaveToLEAP"
        Me.TabHomeRenmeNia_btnSaveToLEAP.ShowImage = True
        Me.TabHomeRenmeNia_btnSaveToLEAP.SuperTip = "Save the current document into a Matter"
        '
        'TabMailings
        '
        Me.TabMailings.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.TabMailings.ControlId.OfficeId = "TabMailings"
        Me.TabMailings.Label = "TabMailings"
        Me.TabMailings.Name = "TabMailings"
        '
        'TabInsert
        '
        Me.TabInsert.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.TabInsert.ControlId.OfficeId = "TabInsert"
        Me.TabInsert.Groups.Add(Me.TabInsert_grpRenmeNia)
        Me.TabInsert.Label = "TabInsert"
        Me.TabInsert.Name = "TabInsert"
        '
        'TabInsert_grpRenmeNia
        '
        Me.TabInsert_grpRenmeNia.Items.Add(Me.TabInsertRenmeNia_btnInsert)
        Me.TabInsert_grpRenmeNia.Label = "RenmeNia"
        Me.TabInsert_grpRenmeNia.Name = "TabInsert_grpRenmeNia"
        '
        'TabInsertRenmeNia_btnInsert
        '
        Me.TabInsertRenmeNia_btnInsert.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TabInsertRenmeNia_btnInsert.Enabled = False
        Me.TabInsertRenmeNia_btnInsert.Label = "Insert"
        Me.TabInsertRenmeNia_btnInsert.Name = "TabInsertRenmeNia_btnInsert"
        Me.TabInsertRenmeNia_btnInsert.ShowImage = True
        Me.TabInsertRenmeNia_btnInsert.SuperTip = "Insert a field from the database into the current document."
        '
        'RenmeNiaRibbon
        '
        Me.Name = MODULE_NAME
        Me.RibbonType = "Microsoft.Word.Document"
        Me.Tabs.Add(Me.TabRenmeNia)
        Me.Tabs.Add(Me.TabHome)
        Me.Tabs.Add(Me.TabMailings)
        Me.Tabs.Add(Me.TabInsert)
        Me.RenmeNia_grpDocumentControl.ResumeLayout(False)
        Me.RenmeNia_grpDocumentControl.PerformLayout()
        Me.TabRenmeNia.ResumeLayout(False)
        Me.TabRenmeNia.PerformLayout()
        Me.TabRenmeNia_grpRenmeNiaActivity.ResumeLayout(False)
        Me.TabRenmeNia_grpRenmeNiaActivity.PerformLayout()
        Me.TabRenmeNia_grpTeams.ResumeLayout(False)
        Me.TabRenmeNia_grpTeams.PerformLayout()
        Me.RenmeNia_grpAdvancedFunctions.ResumeLayout(False)
        Me.RenmeNia_grpAdvancedFunctions.PerformLayout()
        Me.Box1.ResumeLayout(False)
        Me.Box1.PerformLayout()
        Me.RenmeNia_grpEditing.ResumeLayout(False)
        Me.RenmeNia_grpEditing.PerformLayout()
        Me.RenmeNia_grpMailingControl.ResumeLayout(False)
        Me.RenmeNia_grpMailingControl.PerformLayout()
        Me.TabRenmeNia_grpRenmeNiaExpressWordbill.ResumeLayout(False)
        Me.TabRenmeNia_grpRenmeNiaExpressWordbill.PerformLayout()
        Me.TabRenmeNia_grpRenmeNiaInvoice.ResumeLayout(False)
        Me.TabRenmeNia_grpRenmeNiaInvoice.PerformLayout()
        Me.TabRenmeNia_grpFeedback.ResumeLayout(False)
        Me.TabRenmeNia_grpFeedback.PerformLayout()
        Me.TabHome_grpRecoverToolbar.ResumeLayout(False)
        Me.TabHome_grpRecoverToolbar.PerformLayout()
        Me.TabHome.ResumeLayout(False)
        Me.TabHome.PerformLayout()
        Me.TabHome_grpTalveRexumentControl.ResumeLayout(False)
        Me.TabHome_grpTalveRexumentControl.PerformLayout()
        Me.TabHome_grpRenmeNia.ResumeLayout(False)
        Me.TabHome_grpRenmeNia.PerformLayout()
        Me.TabMailings.ResumeLayout(False)
        Me.TabMailings.PerformLayout()
        Me.TabInsert.ResumeLayout(False)
        Me.TabInsert.PerformLayout()
        Me.TabInsert_grpRenmeNia.ResumeLayout(False)
        Me.TabInsert_grpRenmeNia.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
