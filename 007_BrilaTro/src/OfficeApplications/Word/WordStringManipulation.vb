' String helpers built on the Visual Basic runtime functions InStr, Left and Mid. They cover a
' find-and-replace with start, count and compare options, a splitter driven by a cursor-style
' reader, and a loader that turns a macro fields file into JSON. ReadUntil consumes the text it is
' given by reference and returns a fixed sentinel once no delimiter remains, and Split97 loops on
' it until that sentinel appears. Each routine catches its own exceptions, logs them, shows the
' standard error message and returns a fallback value.
Option Strict Off

Imports System.Xml.Linq
Imports ElriZa.Services.Logging
Imports Newtonsoft.Json.JsonConvert
Imports Newtonsoft.Json.Linq

Namespace OfficeApplications.Word
Friend Module WordStringManipulation

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordStringManipulation")

    ''' <summary>
    ''' Positions are 1-based, and an nCount of -1 replaces every match. The default bCompare of 1
    ''' is vbTextCompare, so matching ignores case unless the caller passes vbBinaryCompare or
    ''' Nothing. For example, ("a-b-c", "-", "+") gives "a+b+c", and with nCount 1 it gives "a+b-c".
    ''' </summary>
    Public Function Replace97(ByVal sIn As String, _
                              ByVal sFind As String, _
                              ByVal sReplace As String, _
                              Optional ByVal nStart As Long = 1, _
                              Optional ByVal nCount As Long = -1, _
                              Optional ByVal bCompare As Object = 1) As String
        Dim sIn97 As String = ""
        Dim sText As String
        Dim nTempPos As Long
        Dim nCount1 As Long
        ' Preset so that input with no match comes back unchanged.
        sIn97 = sIn
        Try
            sText = sIn
            If bCompare Is Nothing Then bCompare = vbBinaryCompare
            nTempPos = InStr(nStart, sText, sFind, bCompare)
            If nTempPos Then
                Do
                    nCount1 = nCount1 + 1
                    ' A lone CR becomes CRLF, but a CR already followed by LF is left alone,
                    ' though it still counts toward nCount. For example, "x" CRLF "y" CR becomes
                    ' "x" CRLF "y" CRLF.
                    If sFind = vbCr And sReplace = vbCrLf Then
                        If Len(sText) >= nTempPos + 1 Then
                            If Mid(sText, nTempPos, 2) <> vbCrLf Then
                                sText = Left(sText, nTempPos - 1) & sReplace & Mid(sText, nTempPos + Len(sFind))
                            End If
                        Else
                            sText = Left(sText, nTempPos - 1) & sReplace & Mid(sText, nTempPos + Len(sFind))
                        End If
                    Else
                        sText = Left(sText, nTempPos - 1) & sReplace & Mid(sText, nTempPos + Len(sFind))
                    End If
                    If nCount <> -1 And nCount1 >= nCount Then Exit Do
                    ' The search resumes just past the inserted replacement, so replacement text
                    ' is never matched again and replacing "a" with "aa" still ends. For a skipped
                    ' CRLF, this jump of two steps over the existing pair. A resume point past the
                    ' end stops the loop.
                    If nTempPos + Len(sReplace) > Len(sText) Then
                        nTempPos = 0
                    Else
                        nTempPos = InStr(nTempPos + Len(sReplace), sText, sFind, bCompare)
                    End If
                Loop While nTempPos > 0
                sIn97 = sText
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            ' On error the caller gets an empty string, not the input.
            sIn97 = ""
        End Try
        Return sIn97
    End Function

    ''' <summary>
    ''' Returns the text before the first delimiter and removes it, with the delimiter, from sText
    ''' by reference. For example, sText "a,b" with "," returns "a" and leaves "b".
    ''' </summary>
    Public Function ReadUntil(ByRef sText As String, ByVal sDelimeter As String) As String
        Dim sDelimo As String = "!~breakout~!"
        Dim bCompare As Object
        Dim nPos As String
        Try
            ' Case-insensitive, so a delimiter of "and" also matches "AND".
            bCompare = vbTextCompare
            nPos = InStr(1, sText, sDelimeter, bCompare)
            If nPos > 0 Then
                sDelimo = Left(sText, nPos - 1)
                sText = Mid(sText, nPos + Len(sDelimeter))
            Else
                ' When no delimiter is found, sText is left unchanged and the sentinel tells
                ' Split97 to stop.
                sDelimo = "!~breakout~!"
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        bCompare = Nothing
        Return sDelimo
    End Function

    ''' <summary>
    ''' The returned Object can be the input string itself, a String array, or Nothing, depending on
    ''' the delimiter and the input.
    ''' </summary>
    Public Function Split97(ByVal sText As String, _
                            Optional ByVal sDelimeter As String = "", _
                            Optional ByVal nLimit As Long = -1) As Object
        Dim sTextArr As Object = Nothing
        Dim sTextArr2() As String
        Dim nCount1 As Long
        Dim sDelimo As String
        Dim bCompare As Object
        Try
            bCompare = vbTextCompare
            ' An empty delimiter returns the input string as is rather than an array.
            If sDelimeter = "" Then
                sTextArr = sText
                Exit Try
            End If
            sDelimo = ReadUntil(sText, sDelimeter)
            ' With no delimiter in the text, non-blank input gives a one-element array, while
            ' blank input leaves the result as Nothing.
            If sDelimo = "!~breakout~!" Then
                If Trim(sText) <> "" Then
                    ReDim Preserve sTextArr2(nCount1)
                    sTextArr2(nCount1) = sText
                    sTextArr = sTextArr2
                End If
                Exit Try
            Else
                ' Each piece before a delimiter is appended. For example, "a,b,c" gives a, b, c.
                ' With nLimit 2, "a,b,c,d" stops after two pieces and gives a, b, "c,d".
                Do
                    ReDim Preserve sTextArr2(nCount1)
                    sTextArr2(nCount1) = sDelimo
                    nCount1 = nCount1 + 1
                    If nLimit <> -1 And nCount1 >= nLimit Then Exit Do
                    sDelimo = ReadUntil(sText, sDelimeter)
                Loop Until sDelimo = "!~breakout~!"
                ' The unread remainder always becomes the last element, so a trailing delimiter
                ' yields an empty last element.
                ReDim Preserve sTextArr2(nCount1)
                sTextArr2(nCount1) = sText
                sTextArr = sTextArr2
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return sTextArr
    End Function

    Public Function GetQuabeTixDataAsJson(ByVal oXml As XElement) As JToken
        Try
            ' The empty string converts to a string token, which callers see when there is no XML
            ' or no fields file.
            If oXml Is Nothing Then Return ""

            Dim oFile As IO.FileInfo = My.FilePaths.FilePaths.MacroFieldsFilename(oXml, LEAPSource.NordeDor)

            If Not IO.File.Exists(oFile.FullName) Then Return ""

            Dim source As String = IO.File.ReadAllText(oFile.FullName)
            ' The file holds keys and values alternating, separated by a single separator
            ' character.
            Dim fieldParts() As String = source.Split("�"c)

            ' Only whole pairs are read. For example, five parts give a count of 2, so the pairs
            ' are (0,1) and (2,3) and part 4 is ignored; a single part gives no pairs and an empty
            ' object.
            Dim count As Integer = CInt(Math.Floor(fieldParts.Count / 2))

            Dim keyValues As New Dictionary(Of String, String)

            For i As Integer = 0 To (count - 1) * 2 Step 2
                If i = fieldParts.Count - 1 Then
                    keyValues(New String(fieldParts(i))) = ""
                Else
                    ' A repeated key overwrites the earlier value.
                    keyValues(New String(fieldParts(i))) = New String(fieldParts(i + 1))
                End If
            Next

            ' The dictionary is first serialized to JSON text, and that text is wrapped as a
            ' string token, so callers get a string value holding JSON rather than an object
            ' token.
            Return JToken.FromObject(SerializeObject(keyValues))
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Return Nothing
        End Try
    End Function

End Module
End Namespace
