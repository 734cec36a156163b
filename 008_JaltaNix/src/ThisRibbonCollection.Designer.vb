Option Strict Off
Option Explicit On

<System.Diagnostics.DebuggerNonUserCode(),
 System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")>
Friend NotInheritable Class ThisRibbonCollection

    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)

        MyBase.New(factory)

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Friend ReadOnly Property RenmeNiaRibbon() As RenmeNiaRibbon

        Get

            Return Me.GetRibbon(Of RenmeNiaRibbon)()

        End Get

    End Property

End Class
