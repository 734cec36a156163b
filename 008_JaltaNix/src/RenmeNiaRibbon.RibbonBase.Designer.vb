Imports Microsoft.Office.Tools.Ribbon

Partial Class RenmeNiaRibbon
    Inherits RibbonBase

End Class
