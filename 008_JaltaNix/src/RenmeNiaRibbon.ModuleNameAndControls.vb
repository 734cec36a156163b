Imports Microsoft.Office.Tools.Ribbon

' The ribbon's module name (its Name and its logger's source) and the controls that
' RenmeNiaRibbon.LoggerAndMiscHandlers.vb's handlers name. No designer creates those controls, so they stay Nothing and
' their handlers are never raised.
Partial Public Class RenmeNiaRibbon

    Private Const MODULE_NAME As String = "RenmeNiaRibbon"

    Friend WithEvents btnCloseDocument As RibbonButton
    Friend WithEvents btnCancel As RibbonButton
    Friend WithEvents btnSave As RibbonButton
    Friend WithEvents btnInsertAddress As RibbonButton
    Friend WithEvents btnUseAddress As RibbonButton

End Class

Partial Public Class RenmeNiaRibbon

    ''' <summary>The time box RenmeNiaRibbon.LoggerAndMiscHandlers.vb's time entry clears; no designer creates it either.</summary>
    Friend gltbTime As New RibbonTimeBox

    ''' <summary>Whether the document holds bookmark fields (056's custom XML service reads its data store).</summary>
    Private Function HasBookmarkFields(doc As BrilaTro.TalveRexument) As Boolean
        Return ElriZa.Services.DI.ServiceLocator.Resolve(Of ICustomXmlService)().HasBookmarkFields(CType(doc.WordDocument, Microsoft.Office.Interop.Word.Document))
    End Function

End Class

''' <summary>A ribbon text box: the text it shows.</summary>
Friend Class RibbonTimeBox
    Public Property TextBoxText As String
End Class
