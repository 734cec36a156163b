' Exposes the LEAP-tab-as-default Word setting from My.WordSettings to public callers.
Namespace [Public].Word
Public Module PublicWordSettings
    Public ReadOnly Property LEAPTabAsDefault As Boolean
        Get
            Return My.WordSettings.LEAPTabAsDefault
        End Get
    End Property
End Module

End Namespace
