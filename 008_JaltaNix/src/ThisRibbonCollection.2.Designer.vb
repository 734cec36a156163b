Partial Class ThisRibbonCollection

    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend ReadOnly Property RenmeNiaRibbon() As RenmeNiaRibbon
        Get
            Return Me.GetRibbon(Of RenmeNiaRibbon)()
        End Get
    End Property
End Class
