' Reads and writes single string-valued properties of a JObject by name.
Imports Newtonsoft.Json.Linq

Public Class JObjectReader
    ''' <summary>
    ''' Returns the property value's text, or String.Empty when the property is absent or has no
    ''' value.
    ''' </summary>
    Function ReadJObjectProperty(ByVal tag As JObject, ByVal propertyName As String) As String
        Dim itemProperty = tag.Properties().SingleOrDefault(Function(p) p.Name = propertyName)
        If itemProperty?.Value IsNot Nothing = True Then
            Return itemProperty.Value.ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Changes and returns the same JObject: an existing property gets the value as a string token,
    ''' and a missing one is added.
    ''' </summary>
    Function WriteJObjectProperty(ByVal tag As JObject, ByVal propertyName As String, ByVal value As String) As JObject
        Dim itemProperty = tag.Properties().SingleOrDefault(Function(p) p.Name = propertyName)
        If itemProperty IsNot Nothing Then
            If itemProperty.Value IsNot Nothing = True Then
                itemProperty.Value = value
            End If
        Else
            tag.Add(propertyName, value)
        End If
        Return tag

    End Function
End Class
