''' <summary>
''' Splits merge field names into table, field and order parts, and extracts signature placeholder
''' field names from field code text.
''' </summary>
Module MergeFieldNameUtility

    <Runtime.CompilerServices.Extension()>
    Function ReturnFieldAndTableName(ByVal sFieldValue As String, ByRef sTablePT As String, ByRef sFieldPT As String, ByRef iOrder As String) As Boolean
        Dim posUnderscore As Integer = 0

        posUnderscore = sFieldValue.IndexOf("__")

        ' Without "__", the leading run of uppercase letters, digits and underscores becomes the
        ' table part and the rest the field part, so "CLIENT2firstName" gives "CLIENT2" and
        ' "firstName"; callers should pass both ByRef strings empty, since characters are appended
        ' to them.
        If posUnderscore = -1 Then
            For Each c As Char In sFieldValue.ToCharArray()
                If (Char.IsUpper(c) OrElse c = "_"c OrElse Char.IsNumber(c)) And String.IsNullOrEmpty(sFieldPT) Then
                    sTablePT += c
                Else
                    sFieldPT += c
                End If
            Next
        Else
            sTablePT = sFieldValue.Substring(0, posUnderscore)
            sFieldPT = sFieldValue.Substring(posUnderscore + 2)
        End If

        Dim n As Integer = 0
        Dim numbers As New Stack(Of Char)

        n = sTablePT.Length - 1
        While n >= 0
            If Not Char.IsNumber(sTablePT(n)) Then
                Exit While
            End If
            numbers.Push(sTablePT(n))
            n -= 1
        End While

        sTablePT = sTablePT.Substring(0, n + 1)

        If numbers.Count > 0 Then
            ' Stack.ToArray yields the last pushed digit first, which restores left-to-right
            ' order: "CLIENT12" becomes table "CLIENT" with order "12".
            iOrder = numbers.ToArray()
        Else
            iOrder = "1"
        End If

        If String.IsNullOrEmpty(sTablePT) Or String.IsNullOrEmpty(sFieldPT) Then
            Return False
        End If

        Return True
    End Function

    Function GetSignatureMergeFieldsFromText(ByVal text As String)
        Dim toReturn As New List(Of String)
        If text.Contains("MERGEFIELD") Then

            ' Matches words ending in sig_..._place, such as "client_sig_place"; the results are
            ' sorted and may repeat.
            Dim pattern As String = "\w*(sig_([a-zA-Z0-9]+_+)*place)\b"
            Dim temp As String() = System.Text.RegularExpressions.Regex.Matches(text, pattern).OfType(Of System.Text.RegularExpressions.Match)().Select(Function(a) a.Groups(0).Value).ToArray()
            toReturn = temp.ToList
            toReturn.Sort()
        End If

        Return toReturn
    End Function


End Module
