' Holds the insert-field option for showing hidden fields, off by default.
Namespace My
Module InsertFieldSettings

#Region "Settings"

   Public Property ShowHiddenFields() As Boolean = False

#End Region
End Module
End Namespace
