Imports System.Text.RegularExpressions
Imports BrilaTro.Extensions

Namespace Modules.Tools
''' <summary>
''' Provides robust template processing which can substitute tokens for values based upon a simple model.
''' </summary>
Public Class TemplateProcessor

    Private ReadOnly Property TokenStartDelimiter As String
    Private ReadOnly Property TokenEndDelimiter As String

    Public Sub New(startDelimiter As String, endDelimiter As String)
        TokenStartDelimiter = startDelimiter
        TokenEndDelimiter = endDelimiter

        _tokenRegex = New Lazy(Of Regex)(Function()
                                             ' Only the first character of each delimiter is
                                             ' escaped. "[" and "]" give (\[(.*?)\]), so adjacent
                                             ' tokens such as [A][B] are two matches.
                                             Dim exp =
                                                 String.Format("(\{0}(.*?)\{1})", TokenStartDelimiter, TokenEndDelimiter)
                                             Return New Regex(exp, RegexOptions.Compiled)
                                         End Function)
    End Sub

    Private _tokenRegex As Lazy(Of Regex)

    Public Function ProcessTemplate(Of T)(model As T, template As String) As String
        Dim tokens = (From tokenMatch As Match In _tokenRegex.Value.Matches(template)
                      Distinct).ToList
        For Each token In tokens
            Dim tokenString = token.Value
            Dim propertyName = tokenString.Splice(TokenStartDelimiter, TokenEndDelimiter, False)

            Dim value = model.GetPropertyValue(propertyName)?.ToString()

            ' A token whose property is missing, null or whitespace is left in the output
            ' unchanged.
            If String.IsNullOrWhiteSpace(value) Then
                Continue For
            End If

            ' Replace substitutes every occurrence, so a repeated token is filled by its first
            ' match.
            template = template.Replace(tokenString, value)
        Next

        Return template
    End Function

End Class
End Namespace
