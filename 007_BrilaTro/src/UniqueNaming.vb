''' <summary>
''' Makes a name unique case-insensitively by repeatedly incrementing its trailing digits until no
''' other name matches. "Report" against {"report", "Report1"} becomes "Report1" and then "Report2",
''' and "Item9" becomes "Item10". GetNumberAtTheEnd collects the trailing Char.IsNumber characters
''' in their original order, because the Stack yields them in reverse of the backward scan.
''' GetTheHighestNumberAtTheEnd returns the largest such number, or 0 when no name ends in digits.
''' </summary>
Public Module UniqueNaming
    Public Function MakeNameUnique(name As String, otherNames As System.Collections.Generic.List(Of String)) As String
        While otherNames.Contains(name, System.StringComparer.OrdinalIgnoreCase)
            name = IncrementName(name)
        End While
        Return name
    End Function
    Private Function IncrementName(name As String) As String
        Dim number As String = GetNumberAtTheEnd(name)
        If Not String.IsNullOrEmpty(number) Then
            Dim text As String = name.Substring(0, name.LastIndexOf(number))
            name = $"{text}{Integer.Parse(number) + 1}"
        Else
            name &= "1"
        End If
        Return name
    End Function
    Public Function GetNumberAtTheEnd(input As String) As String
        Dim stack As New System.Collections.Generic.Stack(Of Char)()
        For i As Integer = input.Length - 1 To 0 Step -1
            If Not Char.IsNumber(input(i)) Then Exit For
            stack.Push(input(i))
        Next
        Return New String(stack.ToArray())
    End Function
    Public Function GetTheHighestNumberAtTheEnd(names As System.Collections.Generic.IEnumerable(Of String)) As Integer
        Dim locationName As Integer = 0
        For Each name In names
            Dim number = GetNumberAtTheEnd(name)
            If Not String.IsNullOrEmpty(number) Then
                locationName = Math.Max(locationName, Integer.Parse(number))
            End If
        Next
        Return locationName
    End Function
End Module
