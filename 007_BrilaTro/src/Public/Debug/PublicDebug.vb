' Exposes the debug-mode flag and the unhandled-error resource text by passing each read straight
' through to the My namespace.
Namespace [Public].Debug

    Public Module PublicDebug

        Public ReadOnly Property DebugErrorText As String
            Get
                Return My.Resources.UnhandledErrorMessage
            End Get
        End Property

        Public ReadOnly Property InDebugMode As Boolean
            Get
                Return My.Debug.InDebugMode
            End Get
        End Property

    End Module

End Namespace
