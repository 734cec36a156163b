Imports System.Runtime.CompilerServices
Imports System.Text

Namespace Extensions
Public Module StringExtensions
    Const BackSlash As String = "\"
    Const ForwardSlash As String = "/"

    
    ''' <summary>
    ''' A backslash is added only when one is missing, so "C:\Temp" and "C:\Temp\" both give
    ''' "C:\Temp\".
    ''' </summary>
    <Extension()>
    Public Function AppendTrailingBackSlash(self As String) As String
        ' Null, empty or whitespace-only input comes back unchanged.
        Return If(String.IsNullOrWhiteSpace(self), self, If(self.EndsWith(BackSlash), self, self & BackSlash))
    End Function

    
    ''' <summary>
    ''' There is no blank check here: an empty string becomes "/", and Nothing makes EndsWith throw.
    ''' </summary>
    <Extension()>
    Public Function AppendTrailingForwardSlash(self As String) As String
        return If(self.EndsWith(ForwardSlash), self, self & ForwardSlash)
    End Function
    
    ''' <summary>
    ''' Only Nothing and "" count as empty, so a string of spaces returns True.
    ''' </summary>
    <Extension()>
    Public Function HasValue(value As String) As Boolean
        Return Not String.IsNullOrEmpty(value)
    End Function

    ''' <summary>
    ''' Every space is removed, anywhere in the string and not only at the ends, while tabs and
    ''' other whitespace stay.
    ''' </summary>
    <Extension()>
    Public Function TrimSpace(self As String) As String
        Return self.Replace(" ", "")
    End Function

    ''' <summary>
    ''' Blank input gives String.Empty rather than Nothing; otherwise the first numMaxChars
    ''' characters are kept, e.g. "abcdef" with 3 gives "abc".
    ''' </summary>
    <Extension()>
    Public Function Truncate(self As String, numMaxChars As Integer) As String
        Return If(String.IsNullOrWhiteSpace(self), String.Empty, If(self.Length > numMaxChars, self.Substring(0, numMaxChars), self))
    End Function

    ''' <summary>
    ''' The result runs from the first start to the last end: "x[a]b]y" with "[" and "]" gives
    ''' "[a]b]". When start is absent, After returns the whole text, so start is simply put in front
    ''' of it.
    ''' </summary>
    <Extension()>
    Public Function Extract(self As String, start As String, [end] As String) As String
        self = start & After(self, start)
        Return BeforeLast(self, [end]) & [end]
    End Function

    ''' <summary>
    ''' Matching is ordinal and ignores case; when value is absent the whole string comes back, e.g.
    ''' "key=val".After("=") is "val".
    ''' </summary>
    <Extension()>
    Public Function After(self As String, value As String) As String
        If self Is Nothing Then Throw New ArgumentNullException("self")
        If value Is Nothing Then Throw New ArgumentNullException("value")

        ' An empty value matches at index 0, so the whole string comes back, as in the explicit
        ' empty checks of the three sibling methods.
        Dim indexOfValue = self.IndexOf(value, StringComparison.OrdinalIgnoreCase)
        Return TextAfterValue(self, indexOfValue, value.Length)
    End Function

    ''' <summary>
    ''' The search uses the last match, so "a.b.c".AfterLast(".") is "c".
    ''' </summary>
    <Extension()>
    Public Function AfterLast(self As String, value As String) As String
        If self Is Nothing Then Throw New ArgumentNullException("self")
        If value Is Nothing Then Throw New ArgumentNullException("value")

        If String.IsNullOrEmpty(value) Then
            Return self
        End If

        Dim indexOfValue = self.LastIndexOf(value, StringComparison.OrdinalIgnoreCase)
        Return TextAfterValue(self, indexOfValue, value.Length)
    End Function

    ''' <summary>
    ''' The search uses the first match, case-insensitively, so "key=val".Before("=") is "key", and
    ''' an absent value returns the whole string.
    ''' </summary>
    <Extension()>
    Public Function Before(self As String, value As String) As String
        If self Is Nothing Then Throw New ArgumentNullException("self")
        If value Is Nothing Then Throw New ArgumentNullException("value")

        If String.IsNullOrEmpty(value) Then
            Return self
        End If

        Dim indexOfValue = self.IndexOf(value, StringComparison.OrdinalIgnoreCase)
        Return TextBeforeValue(self, indexOfValue)
    End Function

    ''' <summary>
    ''' The search uses the last match, so "a.b.c".BeforeLast(".") is "a.b".
    ''' </summary>
    <Extension()>
    Public Function BeforeLast(self As String, value As String) As String
        If self Is Nothing Then Throw New ArgumentNullException("self")
        If value Is Nothing Then Throw New ArgumentNullException("value")

        If String.IsNullOrEmpty(value) Then
            Return self
        End If

        Dim indexOfValue = self.LastIndexOf(value, StringComparison.OrdinalIgnoreCase)
        Return TextBeforeValue(self, indexOfValue)
    End Function

    ''' <summary>
    ''' Takes the final tailLength characters, e.g. "abc".Last(2) is "bc"; a tail as long as the
    ''' string or longer returns the string whole.
    ''' </summary>
    <Extension()>
    Public Function Last(self As String, Optional tailLength As Integer = 1) As String
        Return If(tailLength < self.Length, self.Substring(self.Length - tailLength), self)
    End Function

    ''' <summary>
    ''' Gives the text between the first startMarker and the first endMarker after it, e.g.
    ''' "a&lt;b&gt;c" with "&lt;" and "&gt;" gives "b". A missing marker lets the text pass through
    ''' that step.
    ''' </summary>
    <Extension()>
    Public Function [Splice](self As String, startMarker As String, endMarker As String, Optional includeMarkers As Boolean = False) As String
        ' Matching ignores case, so included markers take the casing of the arguments, not of the
        ' text.
        Return If(Not includeMarkers, Before(After(self, startMarker), endMarker), startMarker & Before(After(self, startMarker), endMarker) & endMarker)
    End Function

    ''' <summary>
    ''' Inserts the separator where a lower letter meets an upper one, or before an upper letter
    ''' followed by a lower one: "helloWorld" gets a space at index 5, giving "hello World". The
    ''' separator must be exactly one character, since Char.Parse throws otherwise.
    ''' </summary>
    <Extension()>
    Public Function Spaceify(self As String, Optional separator As String = " ") As String
        Dim i As Integer = 1
        ' The bound stops two short of the end because the second test reads self(i + 1).
        Dim total As Integer = self.Length - 2
        While i <= total
            If (Char.IsLower(self(i - 1)) AndAlso Char.IsUpper(self(i))) OrElse (self(i - 1) <> Char.Parse(separator) AndAlso Char.IsUpper(self(i)) AndAlso Char.IsLower(self(i + 1))) Then
                self = self.Insert(i, separator)
            End If
            i += 1
        End While

        Return self
    End Function

    ''' <summary>
    ''' Math.Max clamps the start at 0, so asking for more characters than exist returns the whole
    ''' string.
    ''' </summary>
    <Extension()>
    Public Function Tail(self As String, numChars As Integer) As String
        return self.Substring(Math.Max(0, self.Length - numChars))
    End Function

    ''' <summary>
    ''' Copies the text between matches into a StringBuilder and writes newValue in place of each
    ''' match, using the given comparison, so "aXbx" with "x" and "-" under OrdinalIgnoreCase gives
    ''' "a-b-".
    ''' </summary>
    <Extension()>
    Public Function Replace(str As String, oldValue As String, newValue As String, comparison As StringComparison) As String
        If str Is Nothing
            Return Nothing
        End If

        Dim sb As New StringBuilder

        Dim previousIndex As Integer = 0
        Dim index As Integer = str.IndexOf(oldValue, comparison)
        While index <> -1

            sb.Append(str.Substring(previousIndex, index - previousIndex))
            sb.Append(newValue)
            ' Moving past the whole match keeps matches from overlapping: replacing "aa" in "aaa"
            ' with "X" gives "Xa".
            index += oldValue.Length

            previousIndex = index
            index = str.IndexOf(oldValue, index, comparison)
        End While
        ' The text after the last match is appended, or the whole string when nothing matched.
        sb.Append(str.Substring(previousIndex))

        Return sb.ToString()
    End Function 

    ''' <summary>
    ''' IndexOf and LastIndexOf return -1 when the value is absent, so any index from 0 up counts as
    ''' found.
    ''' </summary>
    Private Function Found(self As Integer) As Boolean
        Return self > -1
    End Function

    Private Function NotFound(self As Integer) As Boolean
        Return Not Found(self)
    End Function

    ''' <summary>
    ''' The result starts just past the match; the whole string is returned when there is no match.
    ''' </summary>
    Private Function TextAfterValue(self As String, indexOfValue As Integer, valueLength As Integer) As String
        Return If(NotFound(indexOfValue), self, self.Substring(indexOfValue + valueLength))
    End Function

    Private Function TextBeforeValue(self As String, indexOfValue As Integer) As String
        Return If(NotFound(indexOfValue), self, self.Substring(0, indexOfValue))
    End Function

    <Extension()>
    Public Function AsEnumerable(self As String, separator As Char) As IEnumerable(Of String)
        ' Empty entries are dropped: "a,,b" gives "a" and "b".
        Return self.Split(New Char() {separator}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function
    
    
    <Extension()>
    Public Function Contains(self As String, value As String, stringComparison As StringComparison) As Boolean
        Return self.IndexOf(value, stringComparison) >= 0
    End Function 

    
    ''' <summary>
    ''' Both characters are upper-cased with the culture and compared by code, so 'a' matches 'A'.
    ''' When no culture is passed, the lambda stores CurrentCulture in the captured parameter on its
    ''' first run and reuses it for the rest of the scan.
    ''' </summary>
    <Extension()>
    Public Function Contains(self As Char(), value As Char, Optional cultureInfo As Globalization.CultureInfo = Nothing) As Boolean
        'Improve performance for our DocGEN process, cache a CultureInfo.CurrentCulture method call ~49ms each
        Dim compare As Comparison(Of Char) = Function(cx As Char, cy As Char)
                                                  cultureInfo = If(cultureInfo, Globalization.CultureInfo.CurrentCulture)
                                                  Return AscW(Char.ToUpper(cx, cultureInfo)) - AscW(Char.ToUpper(cy, cultureInfo))
                                              End Function
        Return self.Any(Function(s As Char) compare(s, value) = 0)
    End Function

    
    ''' <summary>
    ''' Every occurrence of the given characters is removed regardless of case. The caller's array
    ''' is upper-cased in place and stays that way after the call.
    ''' </summary>
    <Extension()>
    Public Function [Strip](self As String, invalidCharacters() As Char) As String
        If Not invalidCharacters.Any() Then Return self

        Dim length = invalidCharacters.Length - 1

        For index = 0 To length
            If Char.IsLower(invalidCharacters(index)) Then
                invalidCharacters(index) = Char.ToUpper(invalidCharacters(index))
            End If
        Next

        Dim stringBuilder = New StringBuilder(self)

        Dim character As Int32 = 0
        While character < stringBuilder.Length
            ' Both sides are upper-cased under the invariant culture, so stripping 'l' from
            ' "Hello" gives "Heo".
            If Contains(invalidCharacters, stringBuilder(character), Globalization.CultureInfo.InvariantCulture) Then
                ' The index stays put after a removal, so the character shifted into this slot is
                ' checked next.
                stringBuilder = stringBuilder.Remove(character, 1)
            Else
                character += 1
            End If
        End While

        Return stringBuilder.ToString()
    End Function
    
    ''' <summary>
    ''' Returns True when any prefix matches under the culture-sensitive String.StartsWith; an empty
    ''' array gives False.
    ''' </summary>
    <Extension()>
    Public Function [StartsWith](self As String, values() As String) As Boolean
        Return values.Any(Function(x) self.StartsWith(x))
    End Function

    ''' <summary>
    ''' The text is split on spaces, dots and underscores, each non-blank part is title-cased and
    ''' joined, and then the first letter is lowered: "my_value.name" gives "MyValueName" and then
    ''' "myValueName". Text with no separators is used as it is.
    ''' </summary>
    <Extension()>
    Public Function ToCamelCase(self As String) As String
        Dim values = self.Split(New [Char]() {" "c, "."c, "_"c})

        Dim title = String.Empty

        If values.Count() > 1 Then
            For Each value In values
                If Not String.IsNullOrWhiteSpace(value) Then
                    title += ToTitleCase(value)
                End If
            Next
        Else
            title = self
        End If

        ' The title must have at least one character here, or Substring throws; a first character
        ' that is already lower returns the title as it is.
        Dim camel = title.Substring(0, 1)

        If camel = camel.ToLower() Then Return title

        Dim theRest = title.Substring(1, title.Length - 1)
        Return String.Format("{0}{1}", camel.ToLower(), theRest)
    End Function

    <Extension()>
    Public Function ToDashCase(str As String) As String
        ' "MyValueX" gives "my-value-x".
        Return String.Concat(str.Select(Function(x, i) If(i > 0 AndAlso [Char].IsUpper(x), String.Concat("-", x.ToString()), x.ToString()))).ToLower()
    End Function

    ''' <summary>
    ''' Only the first character is upper-cased, e.g. "value" gives "Value"; an empty string makes
    ''' Substring throw.
    ''' </summary>
    <Extension()>
    Public Function ToTitleCase(str As String) As String
        Dim camel As String = str.Substring(0, 1)

        If camel = camel.ToUpper() Then
            Return str
        Else
            Dim theRest As String = str.Substring(1, str.Length - 1)

            Return String.Format("{0}{1}", camel.ToUpper(), theRest)
        End If
    End Function

    <Extension()>
    Public Function ConvertToHumanReadable(input As String) As String
        ' Spaces letter-case and letter-digit boundaries, then trims: "myValue2" gives "my Value
        ' 2".
        Return System.Text.RegularExpressions.Regex.Replace(input, "(?<!(^|[A-Z0-9]))(?=[A-Z0-9])|(?<!(^|[^A-Z]))(?=[0-9])|(?<!(^|[^0-9]))(?=[A-Za-z])|(?<!^)(?=[A-Z][a-z])", " $1", System.Text.RegularExpressions.RegexOptions.Compiled).Trim()
    End Function

    <Extension()>
    Public Function ConvertEscapedCharacters(input As String) As String
        ' Blank input comes back unchanged. Each escape is the two literal characters, a backslash
        ' and a letter, not a control character already present in the text.
        If String.IsNullOrWhiteSpace(input) Then return input
        ' "\r\n" is replaced first so the pair becomes one CRLF rather than a CR and an LF.
        Return input.Replace("\r\n", vbCrLf).
                 Replace("\r", vbCr).
                 Replace("\n", vbLf).
                 Replace("\b", vbBack).
                 Replace("\f", vbFormFeed).
                 Replace("\t", vbTab).
                 Replace("\v", Chr(11))
    End Function

End Module
End Namespace
