''' <summary>
''' Declares a Friend type with no members defined in this file.
''' </summary>
Friend Class Word_ucInsertIf_Fillin
End Class
