Imports System.Runtime.CompilerServices

Namespace Extensions
''' <summary>
''' Each call reads one property of a dotted path such as "A.B.C" and recurses on the rest of the
''' path.
''' </summary>
Public Module ObjectExtensions

    <Extension()>
    Public Function GetPropertyValue(obj As Object, propertyName As String) As Object
        Dim properties = propertyName.Split("."c)
        Dim propertyValue = obj.[GetType]().GetProperty(properties(0))?.GetValue(obj)
        ' A missing property or a Nothing value at any step ends the walk with Nothing.
        If IsNothing(propertyValue) Then Return Nothing
        Return If(properties.Length = 1, propertyValue, GetPropertyValue(propertyValue, String.Join(".", properties.Skip(1))))
    End Function
End Module
End Namespace
