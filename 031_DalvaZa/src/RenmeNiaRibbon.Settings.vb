' Opens the settings window through InterfaceToUI when the settings control is clicked.
Imports Microsoft.Office.Core
Imports System.Windows
Imports BrilaTro.ExtensionPublic

Partial Public Class RenmeNiaRibbon
    Public Sub LaunchSettings(ByVal control As Microsoft.Office.Core.IRibbonControl)
        InterfaceToUI.LaunchSettings()
    End Sub
End Class
