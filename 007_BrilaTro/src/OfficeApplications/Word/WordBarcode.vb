' Converts a Word field's GUID text into a barcode string and sets the field's font to a barcode
' font. The public routine reads the field result, turns hex letters into two-digit numbers, and
' splits the digits into pairs. EncodeCharacter maps each pair, and the checksum, to one
' character. A start character goes in front and a stop character at the end, and then the field
' is unlinked. The mail merge field-code view is switched off while this runs and put back in
' Finally, even after an error.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Word
Module WordBarcode
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordBarcode")

    Public Sub CovertMatterGUIDToBarcode(ByRef oField As Object)
        'This macro works only for the MatterGUID field. It encodes the field result and changes the font to a Code 128 font.
        Dim lStart As Integer
        Dim lChecksum As Long
        Dim sContent As String
        Dim sCoding As String = String.Empty
        Dim lShowCodes As Long
        Dim sTemp As String
        Dim bCodesHidden As Boolean = False
        Try
            ' The current view setting is saved before it is changed, so the field shows merged
            ' data while its result is read. bCodesHidden makes Finally restore the setting only
            ' once it has actually been read.
            Dim oMailMerge = Word.ActiveDocument.MailMerge
            lShowCodes = oMailMerge.ViewMailMergeFieldCodes
            oMailMerge.ViewMailMergeFieldCodes = 0
            bCodesHidden = True

            ' UCase lets lowercase hex letters match the replacements below. An empty result
            ' leaves the field untouched.
            sTemp = Trim(UCase(oField.Result.Text))
            If sTemp = "" Then
                Exit Sub
            End If
            If Asc(Left(sTemp, 1)) = 171 And Asc(Right(sTemp, 1)) = 187 Then  'chr(171) chr(187)
                'notes or comments: << text >>
                Exit Sub
            End If
            If sTemp = vbNullChar Then 'chr(0)
                Exit Sub
            End If

            If oField.Locked = True Then
                oField.Locked = False
            End If

            'Now handle the text
            sContent = sTemp
            ' Each hex letter becomes its two-digit decimal value, so "1A-" turns into "110". Any
            ' other character survives these replacements and later makes CLng throw, which ends
            ' in the Catch.
            sContent = Replace(sContent, "-", "", 1)
            sContent = Replace(sContent, "A", "10", 1)
            sContent = Replace(sContent, "B", "11", 1)
            sContent = Replace(sContent, "C", "12", 1)
            sContent = Replace(sContent, "D", "13", 1)
            sContent = Replace(sContent, "E", "14", 1)
            sContent = Replace(sContent, "F", "15", 1)

            ' For example, "110" becomes "1100", giving the pairs 11 and 00.
            If sContent.Length Mod 2 <> 0 Then 'pad with zero if odd length
                sContent &= "0"
            End If
            ' Each pair (0–99) becomes one symbol. value has no initializer inside the loop, so it
            ' keeps its count across passes (1, 2, 3…) and gives each pair its checksum weight.
            For lStart = 1 To sContent.Length Step 2
                Dim value As Integer
                Dim sNextPair As String
                value = value + 1
                sNextPair = Mid(sContent, lStart, 2)
                sCoding &= EncodeCharacter(CLng(sNextPair))
                lChecksum = lChecksum + (value * CLng(sNextPair))
            Next
            sCoding = "‰" & sCoding  'Start barcode code
            ' The 105 is the start symbol's value, counted once. For pairs 11 and 00: 1*11 + 2*0 +
            ' 105 = 116, and 116 Mod 103 = 13, which EncodeCharacter returns as ChrW(45).
            lChecksum = lChecksum + 105
            lChecksum = lChecksum Mod 103
            sCoding &= EncodeCharacter(lChecksum)
            sCoding &= "Š"
            oField.Result.Text = sCoding
            oField.Result.Font.name = "Code128B"
            ' Unlink replaces the field with its result text, so a later field update cannot
            ' overwrite the barcode string.
            oField.Unlink()

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            If bCodesHidden Then
                Word.ActiveDocument.MailMerge.ViewMailMergeFieldCodes = lShowCodes
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the character the barcode font draws for a symbol value. A fixed set of values get
    ''' special characters, and every other value is shifted by 32, so 33 gives ChrW(65), "A".
    ''' </summary>
    Private Function EncodeCharacter(ByVal lValue As Long) As String

        Select Case lValue
            Case 0
                EncodeCharacter = "À"
            Case 7
                EncodeCharacter = "Á"
            Case 64
                EncodeCharacter = "Â"
            Case 95
                EncodeCharacter = "Ã"
            Case 96
                EncodeCharacter = "Ä"
            Case 97
                EncodeCharacter = "Å"
            Case 98
                EncodeCharacter = "Æ"
            Case 99
                EncodeCharacter = "Ç"
            Case Else
                EncodeCharacter = ChrW(32 + lValue)
        End Select

    End Function

End Module
End Namespace
