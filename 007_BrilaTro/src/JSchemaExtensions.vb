' Adds an IsHidden extension that is True only when a schema's type text contains "string" and its
' format contains "guid", ignoring case; using Contains lets a flag combination such as "String,
' Null" still match.
Imports Newtonsoft.Json.Schema
Imports System.Runtime.CompilerServices

Module JSchemaExtensions

    <Extension()>
    Public Function IsHidden(schema As JSchema) As Boolean
        Dim type As String = String.Empty 
        If schema.Type.HasValue Then type = schema.Type.ToString

        Dim format As String = string.Empty
        If schema.Format IsNot Nothing Then format = schema.Format

        Dim res = False
        If type.ToLower.Contains("string") AndAlso format.ToLower.Contains("guid") Then
            
            res = True

        Else
            res = False

        End If

        return res
    End Function
End Module
