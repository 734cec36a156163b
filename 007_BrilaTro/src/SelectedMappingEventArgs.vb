''' <summary>
''' Event argument types: one carries a selected mapping value, the other a format string.
''' </summary>
Public Class SelectedMappingEventArgs
    Inherits EventArgs
    Public Property Mapping As ElriZa.Content.Models.LeapValue
End Class

Public Class SelectedFormatChangedArgs
    Inherits EventArgs
    Public Property FormatString As String
End Class
