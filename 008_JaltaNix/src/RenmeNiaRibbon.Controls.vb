' Holds the ribbon's tabs, groups, menus and buttons as fields of a RibbonBase subclass, one field
' per control, so that code can reach any control by name to change its state. Every field is
' declared WithEvents, which lets a method with a Handles clause on that field receive its events.
' A field is Nothing until a control object is assigned to it, and assigning a new object moves
' those handlers to the new control. Each name joins a tab or group prefix, an underscore and the
' control's own name.
Imports Microsoft.Office.Tools.Ribbon

''' <summary>
''' The ribbon is reached through ThisRibbonCollection.RenmeNiaRibbon, which calls GetRibbon(Of
''' RenmeNiaRibbon), so renaming this class means changing that property too.
''' </summary>
Public Class RenmeNiaRibbon
    Inherits RibbonBase

    ''' <summary>
    ''' Public fields can be reached from any assembly that references this one, while the Friend
    ''' fields here are visible only inside this assembly.
    ''' </summary>
    Public WithEvents TabRenmeNia As RibbonTab
    Public WithEvents RenmeNia_grpAdvancedFunctions As RibbonGroup
    Public WithEvents RenmeNia_grpEditing As RibbonGroup
    Public WithEvents TabHome As RibbonTab
    Public WithEvents TabHome_grpTalveRexumentControl As RibbonGroup
    Public WithEvents TabHome_grpRenmeNia As RibbonGroup
    Public WithEvents TabMailings As RibbonTab
    Friend WithEvents TabInsert As RibbonTab
    Friend WithEvents TabInsert_grpRenmeNia As RibbonGroup
    ''' <summary>
    ''' These buttons mirror the TabHomeTalveRexumentControl buttons, but each is a separate
    ''' RibbonButton, so enabled, visible or label changes must be made on both.
    ''' </summary>
    Public WithEvents RenmeNiaDocumentControl_btnSaveClose As RibbonButton
    Public WithEvents RenmeNiaDocumentControl_btnSave As RibbonButton
    Public WithEvents RenmeNiaDocumentControl_btnCancel As RibbonButton
    Public WithEvents RenmeNiaDocumentControl_btnUpdate As RibbonButton
    Public WithEvents RenmeNiaDocumentControl_btnRenameSaveClose As RibbonButton
    Public WithEvents RenmeNiaDocumentControl_btnDelete As RibbonButton
    Friend WithEvents RenmeNiaAdvancedFunctions_btnMultiplePrint As RibbonButton
    Friend WithEvents RenmeNiaAdvancedFunctions_btnSaveNormal As RibbonButton
    ''' <summary>
    ''' A RibbonSplitButton raises Click for its main face and also holds drop-down items, so the
    ''' face and each item need their own handlers.
    ''' </summary>
    Friend WithEvents RenmeNiaEditing_mnuEditing As RibbonSplitButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnBringToFront As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnApplyContainer As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnRunFillins As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnConvertFieldsToText As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnEncText As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnLeapSpellChecker As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnSpecialPaste As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnInsert As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnFormatFields As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnReplaceReferences As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnToggleFields As RibbonButton
    ''' <summary>
    ''' This Insert button and RenmeNiaAdvancedFunctions_btnInsert are two distinct RibbonButton
    ''' objects, so any state change must be made on both.
    ''' </summary>
    Public WithEvents TabInsertRenmeNia_btnInsert As RibbonButton
    Public WithEvents TabHomeTalveRexumentControl_btnSave As RibbonButton
    Public WithEvents TabHomeTalveRexumentControl_btnSaveClose As RibbonButton
    Public WithEvents TabHomeTalveRexumentControl_btnCancel As RibbonButton
    Public WithEvents TabHomeTalveRexumentControl_btnUpdate As RibbonButton
    Public WithEvents TabHomeTalveRexumentControl_btnRename As RibbonButton
    Public WithEvents TabHomeTalveRexumentControl_btnDelete As RibbonButton
    Public WithEvents TabHomeTalveRexumentControl_btnBringToFront As RibbonButton
    Public WithEvents TabHomeRenmeNia_btnSaveToLEAP As RibbonButton
    Friend WithEvents RenmeNiaAdvancedFunctions_btnSavePDFToMatter As RibbonButton
    ''' <summary>
    ''' A RibbonMenu raises no Click of its own, so the actions come from the three email buttons
    ''' that follow, each of which raises its own Click.
    ''' </summary>
    Friend WithEvents RenmeNiaAdvancedFunctions_mnuEmail As RibbonMenu
    Friend WithEvents RenmeNiaAdvancedFunctions_btnEmailAsAttachment As RibbonButton
    Friend WithEvents RenmeNiaAdvancedFunctions_btnEmailAsPDF As RibbonButton
    Friend WithEvents RenmeNiaAdvancedFunctions_btnEmailAsContent As RibbonButton
    ''' <summary>
    ''' As with the email menu, this menu only groups the three save buttons that follow, and each
    ''' of those raises its own Click.
    ''' </summary>
    Friend WithEvents RenmeNiaAdvancedFunctions_mnuSaveAs As RibbonMenu
    Public WithEvents RenmeNiaAdvancedFunctions_btnSaveAs As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnSaveACopy As RibbonButton
    Public WithEvents RenmeNiaAdvancedFunctions_btnSaveToMatter As RibbonButton
    Public WithEvents RenmeNia_grpMailingControl As RibbonGroup
    ''' <summary>
    ''' These fields are declared in the order Previous, Next, Last, First, but this order does not
    ''' decide their placement, which comes from the order in which they are added to the group's
    ''' Items collection.
    ''' </summary>
    Public WithEvents RenmeNia_grpMailingControl_btnPreviousRecord As RibbonButton
    Public WithEvents RenmeNia_grpMailingControl_btnNextRecord As RibbonButton
    Public WithEvents RenmeNia_grpMailingControl_btnLastRecord As RibbonButton
    Public WithEvents RenmeNia_grpMailingControl_btnFirstRecord As RibbonButton
    ''' <summary>
    ''' This button and TabHomeTalveRexumentControl_btnSaveTimeRecording are distinct objects, so any
    ''' state change must be applied to both.
    ''' </summary>
    Public WithEvents RenmeNiaDocumentControl_btnSaveTimeRecording As RibbonButton
    Public WithEvents TabHomeTalveRexumentControl_btnSaveTimeRecording As RibbonButton

End Class
