''' <summary>
''' Standalone row holder, not derived from BaseRowData, keeping untyped text, address and tag
''' values.
''' </summary>
Public Class RecipientsRowData
    Public Property Text As Object
    Public Property Address As Object
    Public Property Tag As Object
End Class
