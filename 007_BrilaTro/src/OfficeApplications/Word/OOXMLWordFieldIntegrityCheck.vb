Imports System.Collections.Concurrent
Imports System.Text
Imports System.Threading
Imports DocumentFormat.OpenXml.Packaging
Imports System.Xml
Imports ElriZa.Services
Imports ElriZa.Services.Logging

Namespace OfficeApplications.Word

    ''' <summary>
    ''' Provides immediate merge-field detection on open by scanning OOXML parts for MERGEFIELD
    ''' instructions using direct byte/XML processing.
    ''' </summary>
    Public Module OOXMLWordFieldIntegrityCheck

        ''' <summary>
        ''' Thread-safe logger instance for error handling and diagnostics.
        ''' </summary>
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("OOXMLWordFieldIntegrityCheck")

        ''' <summary>
        ''' Element namespaces are matched against this ordinally, so only WordprocessingML elements
        ''' are inspected; attributes are looked up in it first.
        ''' </summary>
        Private Const WordMlNamespace As String = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"

        ''' <summary>
        ''' Scans a Word document file at <paramref name="documentPath"/> for MERGEFIELD instructions
        ''' using direct OOXML part parsing.
        ''' On success <see cref="TalveRexument.PreOpenMergeFieldNames"/> holds the found names, or
        ''' is empty if no MERGEFIELD fields were found.
        ''' On failure <see cref="TalveRexument.PreOpenMergeFieldNames"/> is left as <c>Nothing</c>.
        ''' </summary>
        ''' <param name="documentPath">Full path to the <c>.docx</c> file.</param>
        ''' <param name="oTalveRex">Template document. <see cref="TalveRexument.PreOpenMergeFieldNames"/> is updated in place.</param>
        Public Function ScanFromDocumentPath(ByVal documentPath As String, ByVal oTalveRex As TalveRexument) As LEAPFunctionResult
            If String.IsNullOrWhiteSpace(documentPath) OrElse oTalveRex Is Nothing OrElse Not System.IO.File.Exists(documentPath) Then
                Return LEAPFunctionResult.Failure
            End If

            ' The read is deferred into RunScan so an I/O error, such as the file being removed
            ' after the Exists check, is caught, logged and returned as Failure.
            Return RunScan(Function() ReadPackageBytes(documentPath), oTalveRex)
        End Function

        ''' <summary>
        ''' Scans a Word package (<c>.docx</c> bytes) for MERGEFIELD instructions using direct OOXML
        ''' part parsing.
        ''' On success <see cref="TalveRexument.PreOpenMergeFieldNames"/> holds the found names, or
        ''' is empty if no MERGEFIELD fields were found.
        ''' On failure <see cref="TalveRexument.PreOpenMergeFieldNames"/> is left as <c>Nothing</c>.
        ''' </summary>
        ''' <param name="packageBytes">Raw bytes of the <c>.docx</c> package.</param>
        ''' <param name="oTalveRex">Template document. <see cref="TalveRexument.PreOpenMergeFieldNames"/> is updated in place.</param>
        Public Function ScanFromPackageBytes _
        (ByVal packageBytes As Byte(), ByVal oTalveRex As TalveRexument) As LEAPFunctionResult

            If packageBytes Is Nothing OrElse
               packageBytes.Length = 0 OrElse
               oTalveRex Is Nothing Then

                Return LEAPFunctionResult.Failure
            End If

            Return RunScan(Function() packageBytes, oTalveRex)
        End Function

        ''' <summary>
        ''' Reads the package and scans its relevant OOXML parts in parallel
        ''' with the direct XML approach.
        ''' </summary>
        Private Function RunScan _
        (ByVal getPackageBytes As Func(Of Byte()), ByVal oTalveRex As TalveRexument) As LEAPFunctionResult

            Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try
                ' Cleared first so any failure leaves Nothing, which FieldIntegrityCheck_COMPLETE
                ' treats as not scanned, falling back to the document's live fields.
                oTalveRex.PreOpenMergeFieldNames = Nothing

                Dim packageBytes As Byte() = getPackageBytes.Invoke()
                ' Used as a concurrent set; the Byte value is ignored. Names differing only in
                ' case share one key, and which casing survives depends on thread timing.
                Dim accumNames As New ConcurrentDictionary(Of String, Byte)(StringComparer.OrdinalIgnoreCase)
                Dim relevantCount As Integer = 0
                Dim processPart As Action(Of Byte()) =
                    Sub(partBytes As Byte())
                        ' Each part gets its own set and counter so ScanPart touches no shared
                        ' state; results are merged afterwards.
                        Dim partNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        Dim localRelevantCount As Integer = 0
                        ScanPart(partBytes, partNames, localRelevantCount)
                        ' A captured variable passed ByRef from several threads could lose
                        ' increments, hence the local count and atomic add.
                        Interlocked.Add(relevantCount, localRelevantCount)

                        For Each fieldName In partNames
                            accumNames.TryAdd(fieldName, 0)
                        Next
                    End Sub

                ' Parts are copied out as byte arrays first, so no Open XML object is shared
                ' between threads. An exception in any part reaches the Catch below inside an
                ' AggregateException.
                Parallel.ForEach(SnapshotFieldPartsFromPackage(packageBytes), processPart)

                ' Set even when empty: an empty list means scanned with no MERGEFIELD, unlike
                ' Nothing for failure. Key order is not guaranteed.
                oTalveRex.PreOpenMergeFieldNames = accumNames.Keys.ToList()
                ' The count includes ASK and FILLIN, so a document with only those fields has an
                ' empty name list but is not marked empty.
                If relevantCount = 0 Then
                    oTalveRex.MarkDocumentFieldsEmpty()
                End If
                oResult = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex)
                ' Reset again because the exception may come after the list was assigned above,
                ' for example from MarkDocumentFieldsEmpty.
                oTalveRex.PreOpenMergeFieldNames = Nothing
                'Don't risk leaving field names empty...if missing MERGEFIELD flag as not processed
                oResult = LEAPFunctionResult.Failure
            End Try

            Return oResult
        End Function

        ''' <summary>
        ''' Returns the bytes of the <c>.docx</c> package.
        ''' </summary>
        Private Function ReadPackageBytes(ByVal documentPath As String) As Byte()
            ' FileShare.ReadWrite allows reading a file another process holds open for writing;
            ' copying it to memory releases the handle before parsing.
            Using packageStream = New System.IO.FileStream _
            (documentPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                Using ms As New System.IO.MemoryStream
                    packageStream.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Enumerates all parts that can contain MERGEFIELD instructions: main document,
        ''' headers, footers, footnotes, endnotes, and comments,
        ''' and returns their raw bytes.
        ''' </summary>
        Private Function SnapshotFieldPartsFromPackage(ByVal packageBytes As Byte()) As List(Of Byte())
            Dim partByteList As New List(Of Byte())

            Using memoryStream As New System.IO.MemoryStream(packageBytes, writable:=False)
                Using wordDocument = WordprocessingDocument.Open(memoryStream, isEditable:=False)
                    Dim mainDocumentPart = wordDocument.MainDocumentPart
                    ' No main part yields an empty list, so the scan succeeds with no names and a
                    ' zero count.
                    If mainDocumentPart Is Nothing Then
                        Return partByteList
                    End If

                    Dim partSourceList As New List(Of OpenXmlPart) From {mainDocumentPart}
                    partSourceList.AddRange(mainDocumentPart.HeaderParts)
                    partSourceList.AddRange(mainDocumentPart.FooterParts)
                    If mainDocumentPart.FootnotesPart IsNot Nothing Then
                        partSourceList.Add(mainDocumentPart.FootnotesPart)
                    End If
                    If mainDocumentPart.EndnotesPart IsNot Nothing Then
                        partSourceList.Add(mainDocumentPart.EndnotesPart)
                    End If
                    If mainDocumentPart.WordprocessingCommentsPart IsNot Nothing Then
                        partSourceList.Add(mainDocumentPart.WordprocessingCommentsPart)
                    End If

                    For Each oPartSource In partSourceList
                        Using stream = oPartSource.GetStream(System.IO.FileMode.Open, System.IO.FileAccess.Read)
                            Using partByteStream As New System.IO.MemoryStream
                                stream.CopyTo(partByteStream)

                                If partByteStream.Length > 0 Then
                                    partByteList.Add(partByteStream.ToArray())
                                End If
                            End Using
                        End Using
                    Next
                End Using
            End Using

            Return partByteList
        End Function

        ''' <summary>
        ''' Scans a single part document using an XML reader. Detects merge-related fields
        ''' by analyzing <c>fldSimple</c> and <c>fldChar</c>/<c>instrText</c> instructions.
        ''' Instruction text is reconstructed by processing <c>instrText</c> elements. This handles both <c>fldSimple</c>
        ''' elements and complex fields composed of <c>w:fldChar</c> begin/separate/end markers
        ''' with <c>w:instrText</c> elements.
        ''' MERGEFIELD instructions have their field names added to <paramref name="mergeNames"/>;
        ''' MERGEFIELD, ASK and FILLIN instructions increment the relevant field count via <paramref name="relevantCount"/>.
        ''' This supports later requirement-based processing in
        ''' <see cref="FieldIntegrityCheck_COMPLETE"/>.
        ''' </summary>
        Private Sub ScanPart _
        (ByVal partBytes As Byte(), ByVal mergeNames As HashSet(Of String), ByRef relevantCount As Integer)

            ' A DTD in a part raises XmlException, which fails the whole scan through RunScan's
            ' Catch.
            Dim oReaderSettings As New XmlReaderSettings With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .IgnoreComments = True,
                .IgnoreProcessingInstructions = True,
                .IgnoreWhitespace = True,
                .CloseInput = True
            }

            Using partByteStream As New System.IO.MemoryStream(partBytes, writable:=False)
                Using oReader As XmlReader = XmlReader.Create(partByteStream, oReaderSettings)
                    ' Fields can nest, e.g. a MERGEFIELD inside an IF. Begin pushes both stacks
                    ' and end pops both, so their counts stay equal and instrText goes to the
                    ' innermost open field.
                    Dim oFieldBuilderStack As New Stack(Of StringBuilder)()
                    Dim FieldResultSeparatedStack As New Stack(Of Boolean)()

                    If Not oReader.Read() Then Return

                    Do
                        If oReader.NodeType = XmlNodeType.Element AndAlso
                           String.Equals(oReader.NamespaceURI, WordMlNamespace, StringComparison.Ordinal) Then

                            Select Case oReader.LocalName
                                Case "fldSimple"
                                    ProcessInstruction(GetAttribute(oReader, "instr"), mergeNames, relevantCount)

                                Case "fldChar"
                                    Select Case GetAttribute(oReader, "fldCharType")

                                        Case "begin"
                                            'Characters are appended to this StringBuilder as we read
                                            oFieldBuilderStack.Push(New StringBuilder(128))
                                            FieldResultSeparatedStack.Push(False)

                                        Case "separate"
                                            ' A separate or end with no open begin is ignored
                                            ' rather than popping an empty stack.
                                            If oFieldBuilderStack.Count > 0 Then
                                                ProcessInstruction _
                                                (oFieldBuilderStack.Peek().ToString(), mergeNames, relevantCount)
                                                FieldResultSeparatedStack.Pop()
                                                ' Swap the top flag so instrText in the field result
                                                ' is not appended and end does not process the
                                                ' instruction again.
                                                FieldResultSeparatedStack.Push(True)
                                            End If
                                        Case "end"
                                            If oFieldBuilderStack.Count > 0 Then

                                                Dim oBuiltField As StringBuilder = oFieldBuilderStack.Pop()
                                                Dim bResultSeparated As Boolean = FieldResultSeparatedStack.Pop()

                                                'If the instruction was found during "separate"
                                                'then it no longer needs to be processed
                                                If Not bResultSeparated AndAlso oBuiltField.Length > 0 Then ProcessInstruction _
                                                (oBuiltField.ToString(), mergeNames, relevantCount)
                                            End If
                                    End Select

                                Case "instrText"
                                    ' Peek on the flag stack is safe because it holds as many
                                    ' entries as the builder stack.
                                    If oFieldBuilderStack.Count > 0 AndAlso
                                       Not FieldResultSeparatedStack.Peek() Then

                                        ' Text split over runs is joined, e.g. " MERGE" and "FIELD
                                        ' Name " give " MERGEFIELD Name ". The reader is left on
                                        ' the node after the end tag, possibly a fldChar end, so
                                        ' the loop inspects it directly instead of calling Read.
                                        oFieldBuilderStack.Peek().Append(oReader.ReadElementContentAsString())

                                        'If the field is invalid, we may reach the end of the data stream
                                        'without the .ReadElementContentAsString command hitting
                                        'an EndElement tag.
                                        If oReader.EOF Then Return
                                        'https://stackoverflow.com/questions/18607976/xmlreader-hasvalue-vs-nodetype-xmlnodetype-text/40096640#40096640
                                        'Do NOT call a "oReader.Read() method here
                                        Continue Do
                                    End If
                            End Select
                        End If

                        ' A field still open when the part ends, with no separate or end, is never
                        ' processed.
                        If Not oReader.Read() Then Exit Do
                    Loop
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Gets an XML attribute value by trying the WordProcessingML namespace first, falling back
        ''' to no namespace, and defaulting to an empty string.
        ''' </summary>
        Private Function GetAttribute(ByVal reader As XmlReader, ByVal localName As String) As String
            Return If(reader.GetAttribute(localName, WordMlNamespace),
                   If(reader.GetAttribute(localName), String.Empty))
        End Function

        ''' <summary>
        ''' Parses a single OOXML field instruction string and routes it to <paramref name="mergeNames"/> when
        ''' it is a MERGEFIELD, and increments <paramref name="relevantCount"/> for MERGEFIELD, ASK and FILLIN fields.
        ''' </summary>
        ''' <param name="instruction">The raw instruction string, e.g. <c>MERGEFIELD FirstName \* MERGEFORMAT</c>.</param>
        ''' <param name="mergeNames">Accumulator for discovered MERGEFIELD names.</param>
        ''' <param name="relevantCount">Running count passed by reference; incremented for each MERGEFIELD, ASK or FILLIN detected.</param>
        Private Sub ProcessInstruction _
        (ByVal instruction As String, ByVal mergeNames As HashSet(Of String), ByRef relevantCount As Integer)
            If String.IsNullOrWhiteSpace(instruction) Then Return

            Dim sTemp As String = instruction.Trim()
            ' The keyword is the text before the first space, e.g. MERGEFIELD from "MERGEFIELD
            ' Name \* MERGEFORMAT"; a bare keyword is kept whole.
            Dim nSpaceIndex As Integer = sTemp.IndexOf(" "c)
            Dim sKeyword As String = If(nSpaceIndex < 0, sTemp, sTemp.Substring(0, nSpaceIndex))

            If sKeyword.Equals("MERGEFIELD", StringComparison.OrdinalIgnoreCase) Then
                relevantCount += 1
                Dim sFieldFormatting As String = String.Empty
                Dim sFieldName As String = sTemp
                ' sFieldName starts as the whole instruction; after this call it is what is
                ' treated as the name, and sFieldFormatting is not used further.
                GetFieldNameAndFormatSwitch(sFieldFormatting, sFieldName)
                ' Outer quotes and padding are removed, e.g. ' "Client Name" ' becomes Client
                ' Name.
                sFieldName = sFieldName.Trim().Trim(""""c).Trim()
                If sFieldName.Length > 0 Then mergeNames.Add(sFieldName)

            ElseIf sKeyword.Equals("ASK", StringComparison.OrdinalIgnoreCase) OrElse
                   sKeyword.Equals("FILLIN", StringComparison.OrdinalIgnoreCase) Then
                relevantCount += 1
            End If
        End Sub

    End Module

End Namespace
