' Groups a field's name, its schema and its field object.
Imports ElriZa.Content.Models

Public Class FieldInfo
    Public Property Name As String

    Public Property Schema As SytaRen

    Public Property FieldObject As AlbeRel

End Class
