''' <summary>
''' A field definition that carries placeholder text and a singleton flag.
''' </summary>
Public Class PlaceholderField
    Inherits AlbeRelBase

#Region "Properties"

    Public Property PlaceHolderText As String
    Public Property Singleton As Boolean

#End Region

End Class
