Partial Class RenmeNiaRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    Private components As System.ComponentModel.IContainer

    Friend WithEvents TabHomeLEAPActivity As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents TabHomeLEAPBodyInsert As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents TabHomeLEAPHeaderInsert As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents TabHomeTalveRexumentControl As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents TabHomeRenmeNia As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents TabHomeRenmeNiaCollapsed As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents TabLEAPActivity As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents TabRenmeNia_grpRenmeNiaActivity As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents TabRenmeNia_grpRenmeNiaActivity_BtnTimer As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents TabLEAPActivityCollapsed As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents TabHome_grpTalveRexumentControlCollapsed As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents TabHome_grpRenmeNiaCollapsed As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents TabInsertRenmeNia As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents tabInsertRenmeNia_dropdownInsert As Microsoft.Office.Tools.Ribbon.RibbonDropDown
    Friend WithEvents RenmeNiaAdvancedFunctions As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents RenmeNiaAdvancedFunctions_btnEmailAsBody As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents RenmeNiaAdvancedFunctionsCollapse As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents RenmeNiaDocumentControl As Microsoft.Office.Tools.Ribbon.RibbonGroup
End Class
