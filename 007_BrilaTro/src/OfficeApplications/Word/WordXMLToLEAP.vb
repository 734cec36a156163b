' Builds the XML request messages that the Word add-in sends to the host application for document
' actions such as save, cancel, delete, field checks, email, PDF and printing. Most messages start
' from CreateStandardXML, which makes a LEAP_Data root with the process id, action, document code,
' path, name and matter ids, and then each caller adds its own elements. The Sub methods write the
' finished element to the automation output file path, and some then call RaiseEventRequestSent.
' The Function methods return the element to the caller instead of saving it. Failures are usually
' logged and shown as an unexpected-error dialog, while the multiple-print and replace-references
' senders rethrow them wrapped in BrilaTroException.
Imports System.Linq
Imports System.Xml.Linq
Imports ElriZa.Content.Models
Imports ElriZa.Content.Repository
Imports ElriZa.Core
Imports ElriZa.Core.Models
Imports ElriZa.Core.Options
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Utils.ErrorHandlerUtils
Imports LanmeVo
Imports BrilaTro.[Public]
Imports BrilaTro.Tools
Imports BrilaTro.Tools.XML
Imports BrilaTro.WordCustomPart
Namespace OfficeApplications.Word
Module WordXMLToLEAP
    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(WordXMLToLEAP))

    Public Sub WriteFeedbackXML(ByVal oTalveRex As TalveRexument)
        Dim oXML As XElement
        Try
            ' Only the standard header is written. No request-sent event is raised afterwards,
            ' unlike the field-check and update writers.
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.Feedback))

            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oXML = Nothing
    End Sub

    ''' <summary>
    ''' Writes one Field_Name element per field, in list order, and saves the message. An empty list
    ''' still produces a valid message that holds only the header and DefaultTable.
    ''' IsFromPasteWithFields is written only when True, so a missing element means False.
    ''' </summary>
    Public Sub WriteCheckNewFieldsXML(ByVal sDocumentFields As List(Of String), ByVal oTalveRex As TalveRexument, Optional IsFromPasteWithFields As Boolean = False)
        Dim oXML As XElement
        Try
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.CheckNewFields))
            For Each sDocumentField As String In sDocumentFields
                Dim oldString As String = String.Empty

                ' Keeps only characters whose code is 32 to 126, which is printable ASCII. For
                ' example, "Client" + Tab + "Name" + CR becomes "ClientName", because Tab (9) and
                ' CR (13) are dropped. A field made only of such characters still adds an empty
                ' Field_Name element.
                For Each myChar As Char In sDocumentField.ToCharArray
                    If Asc(myChar) >= 32 And Asc(myChar) <= 126 Then oldString &= myChar
                Next

                oXML.Add(New XElement(XName.Get("Field_Name"), oldString))
            Next

            If (IsFromPasteWithFields) Then
                oXML.Add(New XElement(XName.Get("IsFromPasteWithFields"), IsFromPasteWithFields))
            End If

            ' DefaultTable is read here from the document's custom part, whereas the other
            ' overload takes it from the caller.
            AddDefaultTableElement(oXML, oTalveRex)

            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

            ' The event is raised only after the file has been saved, so the receiver can read a
            ' complete message. It is never raised if any earlier step throws.
            RaiseEventRequestSent(Toolbox.ReturnEnumDescription(WordActions.WordAutomationAction.UpdateDocument))
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oXML = Nothing
    End Sub

    ''' <summary>
    ''' Does the same as the overload above, with two differences. The header comes from
    ''' CreateStandardXMLUsingDocumentPath, so it uses DocumentPath and reads nothing from the Word
    ''' document object. It also adds no IsFromPasteWithFields element.
    ''' </summary>
    Public Sub WriteCheckNewFieldsXML(ByVal sDocumentFields As List(Of String), ByVal oTalveRex As TalveRexument, ByVal defaultTable As String)
        Dim oXML As XElement
        Try
            oXML = CreateStandardXMLUsingDocumentPath(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.CheckNewFields))
            For Each sDocumentField As String In sDocumentFields
                Dim oldString As String = String.Empty

                For Each myChar As Char In sDocumentField.ToCharArray
                    If Asc(myChar) >= 32 And Asc(myChar) <= 126 Then oldString &= myChar
                Next

                oXML.Add(New XElement(XName.Get("Field_Name"), oldString))
            Next

            AddDefaultTableElement(oXML, defaultTable)

            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

            RaiseEventRequestSent(Toolbox.ReturnEnumDescription(WordActions.WordAutomationAction.UpdateDocument))
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oXML = Nothing
    End Sub

    ''' <summary>
    ''' Maps the record-navigation choice to an action string, saves the message and raises the
    ''' UpdateDocument event. UpdateAction is passed ByRef but is never assigned here. A value
    ''' outside the five handled cases leaves sAction empty, so the message carries an empty Action
    ''' element.
    ''' </summary>
    Public Sub UpdateTalveRexumentXMLONE(ByVal oTalveRex As TalveRexument, ByRef UpdateAction As UpdateRecordType)
        Dim oXML As XElement
        Dim sAction As String = String.Empty

        Try
            '<LEAP_Data>
            '  <Action>Update_Document_ONE</Action>
            '  <PID></PID>
            '  <Code_Document></Code_Document>
            '  <Current_Path></Current_Path>
            '</LEAP_Data>
            Select Case UpdateAction
                Case UpdateRecordType.Standard
                    sAction = Toolbox.ReturnEnumDescription(ElriZaActions.UpdateDocumentTC)
                Case UpdateRecordType.First
                    sAction = "Update_First_Record"
                Case UpdateRecordType.Last
                    sAction = "Update_Last_Record"
                Case UpdateRecordType.Next
                    sAction = "Update_Next_Record"
                Case UpdateRecordType.Previous
                    sAction = "Update_Previous_Record"
            End Select
            oXML = CreateStandardXML(oTalveRex, sAction)
            ' NewMatterGUID is added only when it is set. Guid.Empty means there is no new matter,
            ' and in that case the element is left out rather than written as zeros.
            If oTalveRex.NewMatterGUID <> Guid.Empty Then
                oXML.Add(New XElement(XName.Get("NewMatterGUID"), oTalveRex.NewMatterGUID.ToString))
            End If
            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

            RaiseEventRequestSent(Toolbox.ReturnEnumDescription(WordActions.WordAutomationAction.UpdateDocument))
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oXML = Nothing
    End Sub

    Public Sub SaveFieldListXML(ByVal oTalveRex As TalveRexument)
        Dim oXML As XElement
        Try
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.FieldList))

            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

            ' This writer raises the FieldList event, not UpdateDocument.
            RaiseEventRequestSent(Toolbox.ReturnEnumDescription(WordActions.WordAutomationAction.FieldList))
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oXML = Nothing
    End Sub

    ''' <summary>
    ''' Returns the save header plus document statistics. It returns Nothing only if
    ''' CreateStandardXML throws. If the statistics step fails part of the way through, the element
    ''' is still returned with the parts added before the failure.
    ''' </summary>
    Public Function SaveCrashedTalveRexumentXML(ByVal oWordDocument As Object, ByVal oTalveRex As TalveRexument) As XElement

        Dim oXML As XElement = Nothing

        Try
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.SaveDocument))
            AddDocumentStatsToXML(oTalveRex, oXML)
            'ONLY ADDED FOR TESTING
            oXML.Add(New XElement(XName.Get("VisibleFieldCodes"), "True"))
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Builds a CreateEmail message that names one file attachment, using the document name as both
    ''' the subject and the item name. There is no Try block, so errors from the matter file-number
    ''' lookup or from null arguments reach the caller. The message is not saved here.
    ''' </summary>
    Public Function GetEmailDocumentXML(ByVal oTalveRex As TalveRexument, ByVal oAttachment As IO.FileInfo) As XElement
        Dim oXML As XElement = New XElement(XName.Get("LEAP_Data"))


        'Action
        oXML.Add(New XElement(XName.Get("Action"), Toolbox.ReturnEnumDescription(ElriZaActions.CreateEmail)))

        'MatterId
        oXML.Add(New XElement(XName.Get("MatterId"), oTalveRex.MatterGUID.ToString))

        'File Number
        oXML.Add(New XElement(XName.Get("FileNumber"), My.Matters.MatterInformation.GetMatterFileNumber(oTalveRex.MatterGUID)))

        'Show_SelectNamesDialog
        oXML.Add(New XElement(XName.Get("Show_SelectNamesDialog"), "true"))

        'EMail_Information
        oXML.Add(New XElement(XName.Get("EmailInformation"),
                              New XElement(XName.Get("Subject"), oTalveRex.Name),
                              New XElement(XName.Get("Items"),
                                           <Item Name=<%= oTalveRex.Name %> Type="File"><%= oAttachment.FullName %></Item>)))

        'SaveToFrontEnd
        oXML.Add(New XElement(XName.Get("SaveToFrontEnd"), "True"))

        ' Returns a deep copy made with the XElement copy constructor, so the caller gets a
        ' separate tree from the local one.
        Return New XElement(oXML)

    End Function


    ''' <summary>
    ''' Same shape as GetEmailDocumentXML, but the email body comes from an HTML file path instead
    ''' of an attachment item. CopiedToClipboard is written as the Boolean's text, "true" or
    ''' "false".
    ''' </summary>
    Public Function GetEmailDocumentAsContentXML(ByVal oTalveRex As TalveRexument, ByVal oHTMLFile As IO.FileInfo, copiedToClipboard As Boolean) As XElement
        Dim oXML As XElement = New XElement(XName.Get("LEAP_Data"))


        'Action
        oXML.Add(New XElement(XName.Get("Action"), Toolbox.ReturnEnumDescription(ElriZaActions.CreateEmail)))

        'MatterId
        oXML.Add(New XElement(XName.Get("MatterId"), oTalveRex.MatterGUID.ToString))

        'File Number
        oXML.Add(New XElement(XName.Get("FileNumber"), My.Matters.MatterInformation.GetMatterFileNumber(oTalveRex.MatterGUID)))

        'Show_SelectNamesDialog
        oXML.Add(New XElement(XName.Get("Show_SelectNamesDialog"), "true"))

        'EMail_Information
        oXML.Add(New XElement(XName.Get("EmailInformation"),
                              New XElement(XName.Get("Subject"), oTalveRex.Name),
                              New XElement(XName.Get("PathToHTMLBody"), oHTMLFile.FullName),
                              New XElement(XName.Get("CopiedToClipboard"), copiedToClipboard)))

        'SaveToFrontEnd
        oXML.Add(New XElement(XName.Get("SaveToFrontEnd"), "True"))

        Return New XElement(oXML)

    End Function

    ''' <summary>
    ''' Chooses the save action, builds the header and appends optional invoice, copy-path and
    ''' reason data, followed by the default table, signatures and version id. It returns Nothing
    ''' when any step fails, so callers must check the result before sending.
    ''' </summary>
    Public Function GetSaveTalveRexumentXML(ByVal oTalveRex As TalveRexument) As XElement
        Dim sAction As ElriZaActions = ElriZaActions.SaveDocument
        Dim oXML As XElement = Nothing

        Try
            ' The flags are checked in priority order, and the first one that is set wins. For
            ' example, a document that is both NewDocument and CopyDocument is sent as
            ' SaveNewDocument. When no flag is set, the action stays SaveDocument.
            If oTalveRex.ImportedDocument Then
                sAction = ElriZaActions.ImportDocument
            ElseIf oTalveRex.NewDocument Then
                sAction = ElriZaActions.SaveNewDocument
            ElseIf oTalveRex.CopyDocument Then
                sAction = ElriZaActions.SaveCopyDocument
            ElseIf oTalveRex.SavingLinkCopy Then
                sAction = ElriZaActions.SaveLinkCopyForEmail
            End If
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(sAction))

            If String.IsNullOrWhiteSpace(oTalveRex.InvoiceId) = False Then
                oXML.Add(New XElement(XName.Get("InvoiceId"), oTalveRex.InvoiceId))
            End If

            If IsNothing(oTalveRex.SavedCopyFile) = False Then
                oXML.Add(New XElement(XName.Get("Saved_Copy_Path"), oTalveRex.SavedCopyFile.FullName))
            End If

            ' A reason is sent in two cases: for a precedent when UpdateWarning is set, and for an
            ' ordinary document when the PromptForReasonOnDocumentSave setting is on. A precedent
            ' with no warning gets no Reason element, even if the setting is on.
            If (oTalveRex.IsPrecedent AndAlso oTalveRex.UpdateWarning) OrElse (oTalveRex.IsPrecedent = False AndAlso My.WordSettings.PromptForReasonOnDocumentSave) Then
                oXML.Add(New XElement(XName.Get("Reason"), oTalveRex.PrecedentOrDocumentChangeReason))
            End If

            AddDefaultTableElement(oXML, oTalveRex)

            AddSignaturesToXml(oXML, oTalveRex)

            oXML.Add(New XElement(XName.Get("DocumentVersionId"), oTalveRex.DocumentVersionId))

        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            oXML = Nothing
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Lists the signature entities stored in the open Word document through the repository and
    ''' writes each distinct Path once, inside a Signatures element. The Signatures element is added
    ''' even when there are no signatures, so the receiver always finds it.
    ''' </summary>
    Private Sub AddSignaturesToXml(ByRef oXML As XElement, oTalveRex As TalveRexument)
        Dim xmlConverter As IXmlConverter(Of LeapSignature) = XmlConverterFactory.GetXmlConverter(Of LeapSignature)()
        Dim documentRepository = New EntityRepository(Of LeapSignature, WordDocumentDataStore)(xmlConverter,
           New WordDocumentDataStore(oTalveRex.WordDocument))
        Dim signatures = documentRepository.List()

        ' Distinct removes repeated paths. For example, three signatures with paths A, B and A
        ' give two Signature elements, one for A and one for B.
        Dim uniqueSignatureList As IEnumerable(Of String) = signatures.[Select](Function(a) a.Path).Distinct()

        Dim signaturesXML As New XElement(XName.Get("Signatures"), "")
        Dim signaturesElement = New XElement(signaturesXML)

        For Each path As String In uniqueSignatureList
            signaturesElement.Add(New XElement(XName.Get("Signature"), path))
        Next

        oXML.Add(signaturesElement)
    End Sub

    Private Sub AddDefaultTableElement(ByRef oXML As XElement, oTalveRex As TalveRexument)
        ' The value is read from the document's custom part under the key "LEAPDefaultTable", and
        ' it is written whatever ReadElementValue returns.
        Dim defaultTable = WordCustomPart.LEAPWordCustomPartTools.ReadElementValue(oTalveRex.LEAPWordCustomPart, "LEAPDefaultTable")
        oXML.Add(New XElement(XName.Get("DefaultTable"), defaultTable))
    End Sub

    Private Sub AddDefaultTableElement(ByRef oXML As XElement, defaultTable As String)
        oXML.Add(New XElement(XName.Get("DefaultTable"), defaultTable))
    End Sub

    ''' <summary>
    ''' Builds a PDF_Document message by hand rather than through CreateStandardXML. As a result it
    ''' has no FolderId and no CallBack, and Current_Path points to the PDF file instead of the Word
    ''' document. Returns Nothing on failure.
    ''' </summary>
    Public Function GetSavePDFToMatterXML(ByVal oTalveRex As TalveRexument, ByVal oPDFFile As IO.FileInfo) As XElement
        Dim oXML As XElement = Nothing

        Try
            oXML = New XElement(XName.Get("LEAP_Data"))
            'New PID
            oXML.Add(New XElement(XName.Get("PID"), My.AutomationSettings.HostApplication.Process.Id))

            'ACTION
            oXML.Add(New XElement(XName.Get("Action"), "PDF_Document"))

            'current path
            oXML.Add(New XElement(XName.Get("Current_Path"), oPDFFile.FullName))

            'NAME
            oXML.Add(New XElement(XName.Get("Name"), oTalveRex.Name))

            'MatterId
            oXML.Add(New XElement(XName.Get("MatterId"), oTalveRex.MatterGUID.ToString))

            'DocumentId
            oXML.Add(New XElement(XName.Get("RecordId"), oTalveRex.DocumentId))

            'New GUID
            oXML.Add(New XElement(XName.Get("Code_Document"), Guid.NewGuid.ToString))

        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            oXML = Nothing
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Builds the cancel header and, when asked, adds time-recording activity data. It returns
    ''' Nothing only if the header step throws. A later failure returns the partly built element.
    ''' </summary>
    Public Function GetCancelDocumentXML(ByVal oTalveRex As TalveRexument, addActivityNodes As Boolean) As XElement
        Dim oXML As XElement = Nothing

        Try
            '<LEAP_Data>
            ' <Action>Cancel_Document</Action>
            ' <PID></PID>
            ' <Code_Document></Code_Document>
            ' <Current_Path></Current_Path>
            ' <Name></Name>
            ' <MatterId></MatterId>
            ' </LEAP_Data>
            '
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.CancelDocumentTC))

            ' Activity data needs both the caller's request and a recorded open time.
            ' DateOpened.Value is used below, so this check must come first.
            If addActivityNodes And oTalveRex.DateOpened IsNot Nothing Then
                Dim advancedActivityProperties = oTalveRex.AdvancedActivityProperties

                If (advancedActivityProperties Is Nothing) Then
                    ' Without advanced properties, the time is the seconds before the document was
                    ' added plus the timer's elapsed seconds. For example, 120 + 45.6 = 165.6,
                    ' which CInt rounds to 166. A value exactly halfway rounds to the even
                    ' integer.
                    Dim totalTime = oTalveRex.TimeElapsedBeforeAddedToLeap.TotalSeconds + oTalveRex.TimeEntry.Elapsed.TotalSeconds
                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Total time: {totalTime} s, Before Added To Leap:{oTalveRex.TimeElapsedBeforeAddedToLeap.TotalSeconds} s, TimeEntry: {oTalveRex.TimeEntry.Elapsed.TotalSeconds} s")
                    SetActivityXML(oXML, oTalveRex.DateOpened.Value, DateTime.Now, CInt(totalTime))
                    SetActiveTimeFragmentsXML(oXML, oTalveRex.DateOpened.Value, oTalveRex.ActiveTimeFragments, 0)
                Else
                    ' With advanced properties, their TimeElapsed is used instead. The
                    ' whole-second value goes to SetActivityXML, the millisecond value goes to
                    ' SetActiveTimeFragmentsXML, and a staff id is also added.
                    SetActivityXML(oXML, oTalveRex.DateOpened.Value, DateTime.Now, CInt(advancedActivityProperties.TimeElapsed.TotalSeconds))
                    SetActiveTimeFragmentsXML(oXML, oTalveRex.DateOpened.Value, oTalveRex.ActiveTimeFragments,
                                              CInt(advancedActivityProperties.TimeElapsed.TotalMilliseconds))
                    oXML.Add(New XElement(XName.Get("TimeRecordingStaffId"), advancedActivityProperties.TimeRecordingStaffId))
                End If

            End If


        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Looks up the open document by its internal GUID and adds the precedent id, type and window
    ''' rectangle. There is no Try block, and the lookup result is not checked, so any failure
    ''' reaches the caller.
    ''' </summary>
    Public Function GetPrecedentUsageXML(ByVal internalGUID As String, ByVal precedentId As String,
                                        ByVal precedentType As String, ByVal rect As Drawing.Rectangle) As XElement

        Dim oTalveRex As TalveRexument = WordMiscellaneous.GetDocumentFromCollection(internalGUID)
        Dim action As String = Toolbox.ReturnEnumDescription(ElriZaActions.PrecedentUsage)

        Dim result As XElement = CreateStandardXML(oTalveRex, action)
        result.Add(New XElement(XName.Get("PrecedentId"), precedentId))
        result.Add(New XElement(XName.Get("PrecedentType"), precedentType))

        ' Rectangle.Bottom and Right are Top + Height and Left + Width. For example, a window at
        ' Top 100 with Height 500 gives a Bottom of 600.
        result.Add(New XElement(XName.Get("OfficeWindow"),
                   New XElement(XName.Get("Top"), rect.Top),
                   New XElement(XName.Get("Left"), rect.Left),
                   New XElement(XName.Get("Bottom"), rect.Bottom),
                   New XElement(XName.Get("Right"), rect.Right)))

        Return result
    End Function


    ''' <summary>
    ''' Only the standard header with the ReverseDeletion action is built. Returns Nothing if
    ''' building fails.
    ''' </summary>
    Public Function ReverseDeletionXML(ByVal oTalveRex As TalveRexument) As XElement

        Dim oXML As XElement = Nothing

        Try
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.ReverseDeletion))

        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Adds the caller's deletion reason after the header. If the header fails, Nothing is returned
    ''' and the reason is not used.
    ''' </summary>
    Public Function DeleteDocumentXML(ByVal sReasonForDeletion As String, ByVal oTalveRex As TalveRexument) As XElement
        Dim oXML As XElement = Nothing

        Try
            '<LEAP_Data>
            '  <Action>Delete_Document</Action>
            '  <PID></PID>
            '  <Code_Document></Code_Document>
            '  <Current_Path></Current_Path>
            '  <Name></Name>
            '  <MatterId></MatterId>
            '</LEAP_Data>
            '
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.DeleteDocument))
            oXML.Add(New XElement(XName.Get("Reason"), sReasonForDeletion))
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' The four field values and the signature flag are added directly under LEAP_Data, not inside
    ''' a Field wrapper. The message is saved to the output file, but no request-sent event is
    ''' raised.
    ''' </summary>
    Public Sub InsertFieldXML(ByVal sFileCode As String, ByVal sFileOrder As String, ByVal sFieldCode As String, ByVal sFieldFormat As String, ByVal oTalveRex As TalveRexument, isSignatureField As Boolean)

        Dim oXML As XElement = Nothing

        Try
            '<LEAP_Data>
            '  <PID>9876</PID> this field is generated by the NewBaseXML function
            '  <Action>Insert_Fields</Action> this field is generated by the NewBaseXML function
            '  <Code_Document>286CFE2F-3454-48E8-A3AD-3E910A20206D</Code_Document> this field is generated by the NewBaseXML function
            '  <Current_Path>")C:\Temp\Test.docx</Current_Path> this field is generated by the NewBaseXML function
            '  <Name>Test.docx</ Name> this field is generated by the NewBaseXML function
            '  <Field>
            '    <File_Code>""</File_Code>
            '    <File_Order>""</File_Order>
            '    <Field_Code>""</Field_Code>
            '    <Field_Format>""</Field_Format>
            '  </Field>
            '</LEAP_Data>
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.InsertField))

            ' File_Code
            oXML.Add(New XElement(XName.Get("File_Code"), sFileCode))

            ' File_Order
            oXML.Add(New XElement(XName.Get("File_Order"), sFileOrder))

            ' Field_Code
            oXML.Add(New XElement(XName.Get("Field_Code"), sFieldCode))

            ' Field_Format
            oXML.Add(New XElement(XName.Get("Field_Format"), sFieldFormat))

            ' SingatureField
            oXML.Add(New XElement(XName.Get("Field_IsSignatureField"), isSignatureField))


            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oXML = Nothing
    End Sub

    ''' <summary>
    ''' Adds the container code after the header and returns the element without saving it. Returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function SelectContainerXML(ByVal sCodeContainer As String, ByVal oTalveRex As TalveRexument) As XElement
        Dim oXML As XElement = Nothing

        Try
            '<LEAP_Data>
            '  <Action>Select_Container</Action>
            '  <PID></PID>
            '  <Code_Document></Code_Document>
            '  <Current_Path></Current_Path>
            '  <Name></Name>
            '  <MatterId></MatterId>
            '  <Code_Container>13</Code_Container>
            '</LEAP_Data>
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.SelectContainer))
            oXML.Add(New XElement(XName.Get("Code_Container"), sCodeContainer))

        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Saves a MultiplePrintCompleted message made only of the standard header, with no extra
    ''' elements and no event.
    ''' </summary>
    Public Sub SendNorvoRaingCompletedMessage(oTalveRex As TalveRexument)
        Dim oXML As XElement = Nothing
        Try
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.MultiplePrintCompleted))

            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oXML = Nothing
    End Sub

    Public Sub SendMultiplePrintRequest(oTalveRex As TalveRexument, oMultiplePrintXML As XElement)

        Dim oXML As XElement = Nothing
        Try
            If IsNothing(oTalveRex) Then
                Throw New BrilaTroInvalidArgumentException($"The {PublicInformation.ApplicationName} Document Object Is NOTHING")
            End If

            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.MultiplePrint))
            ' Only the children of oMultiplePrintXML are appended, not the wrapper element itself.
            ' Because those children already have a parent, LINQ to XML adds copies of them.
            oXML.Add(oMultiplePrintXML.Elements)

            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)
        Catch ex As Exception
            ' This method does not log or show a dialog. Every failure, including the argument
            ' check, reaches the caller wrapped in BrilaTroException.
            Throw New BrilaTroException(ex.Message, ex)
        End Try

    End Sub

    Public Sub SendReplaceReferenceRequest(oTalveRex As TalveRexument, oReplaceReferencesXML As XElement)

        Dim oXML As XElement = Nothing
        Try
            ' The null check comes first because CreateStandardXML reads oTalveRex members and
            ' would fail without a clear message.
            If IsNothing(oTalveRex) Then
                Throw New BrilaTroInvalidArgumentException($"The {PublicInformation.ApplicationName} Document Object Is NOTHING")
            End If

            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.ReplaceReferences))
            ' As in SendMultiplePrintRequest, only the child elements of the passed element become
            ' part of the message.
            oXML.Add(oReplaceReferencesXML.Elements)

            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

            ' The in-progress action is marked as RequestingMoreInformation only after the file
            ' has been saved. A failed save leaves the current action unchanged.
            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.RequestingMoreInformation
        Catch exBrilaTro As BrilaTroException
            Throw
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' All seven base elements are always written, in a fixed order. The root is then copied, and
    ''' action-specific auto-time elements and the CallBack element are added to the copy. Every
    ''' member of oTalveRex that is read here must be non-null, including WordDocument, or the call
    ''' throws.
    ''' </summary>
    Private Function CreateStandardXML(oTalveRex As TalveRexument, ByVal sAction As String) As XElement

        Dim oXML As XElement = New XElement(XName.Get("LEAP_Data"))

        'New PID
        oXML.Add(New XElement(XName.Get("PID"), My.AutomationSettings.HostApplication.Process.Id))

        'ACTION
        oXML.Add(New XElement(XName.Get("Action"), sAction))

        'CODE DOCUMENT
        oXML.Add(New XElement(XName.Get("Code_Document"), oTalveRex.CodeUnique))

        'current path
        oXML.Add(New XElement(XName.Get("Current_Path"), oTalveRex.WordDocument.FullName))

        'NAME
        oXML.Add(New XElement(XName.Get("Name"), oTalveRex.Name))

        'MatterId
        oXML.Add(New XElement(XName.Get("MatterId"), oTalveRex.MatterGUID.ToString))

        'FolderId
        oXML.Add(New XElement(XName.Get("FolderId"), oTalveRex.FolderId))

        Dim xmlDocument = New XElement(oXML)

        ' These checks compare against exact literals. Billable and ActionType are added only when
        ' the action text passed in is exactly "Cancel_Document" or "Save_Document". Billable also
        ' needs auto-time to be on and the document to not be a precedent. ActionType is written
        ' as the enum's integer value.
        If sAction = "Cancel_Document" Then
            If PublicInformation.AutoTimeEnabled AndAlso oTalveRex.IsPrecedent = False Then
                xmlDocument.Add(New XElement("Billable", oTalveRex.IsBillable.ToString))
            End If
            xmlDocument.Add(New XElement("ActionType", CInt(oTalveRex.AutoTimeAction)))
        ElseIf sAction = "Save_Document" Then
            If PublicInformation.AutoTimeEnabled AndAlso oTalveRex.IsPrecedent = False Then
                xmlDocument.Add(New XElement("Billable", oTalveRex.IsBillable.ToString))
            End If
        End If

        ' The CallBack element is added only when the document has one, so most messages do not
        ' carry it.
        If Not IsNothing(oTalveRex.CallBack) Then
            xmlDocument.Add(oTalveRex.CallBack)
        End If

        Return xmlDocument
    End Function

    ''' <summary>
    ''' Builds the same header as CreateStandardXML, except that Current_Path comes from
    ''' DocumentPath. It leaves out FolderId and the Billable and ActionType elements, but still
    ''' appends CallBack when one is present.
    ''' </summary>
    Private Function CreateStandardXMLUsingDocumentPath(oTalveRex As TalveRexument, ByVal sAction As String) As XElement
        Dim oXML As XElement = New XElement(XName.Get("LEAP_Data"))

        'New PID
        oXML.Add(New XElement(XName.Get("PID"), My.AutomationSettings.HostApplication.Process.Id))

        'ACTION
        oXML.Add(New XElement(XName.Get("Action"), sAction))

        'CODE DOCUMENT
        oXML.Add(New XElement(XName.Get("Code_Document"), oTalveRex.CodeUnique))

        'current path
        oXML.Add(New XElement(XName.Get("Current_Path"), oTalveRex.DocumentPath))

        'NAME
        oXML.Add(New XElement(XName.Get("Name"), oTalveRex.Name))

        'MatterId
        oXML.Add(New XElement(XName.Get("MatterId"), oTalveRex.MatterGUID.ToString))

        Dim xmlDocument = New XElement(oXML)

        If Not IsNothing(oTalveRex.CallBack) Then
            xmlDocument.Add(oTalveRex.CallBack)
        End If

        Return xmlDocument
    End Function

    ''' <summary>
    ''' Returns Success only when the message has been saved, and Failure on any error. Time_Entry
    ''' holds the timer's elapsed seconds with fractions, for example 90.5.
    ''' </summary>
    Public Function SendSaveNewTimeEntryXML(ByVal oTalveRex As TalveRexument) As LEAPFunctionResult
        Dim iResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oXML As XElement = Nothing

        Try
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.SaveNewTimeEntry))

            oXML.Add(New XElement(XName.Get("Time_Entry"), oTalveRex.TimeEntry.Elapsed.TotalSeconds))

            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

            iResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return iResult
    End Function

    ''' <summary>
    ''' Adds whether a bookmark named "BODY" exists, written in upper case as "TRUE" or "FALSE",
    ''' followed by five Word statistics. In each ComputeStatistics call, the second argument True
    ''' makes the count include footnotes and endnotes.
    ''' </summary>
    Private Sub AddDocumentStatsToXML(ByVal oTalveRex As TalveRexument, ByRef oXML As XElement)
        oXML.Add(New XElement(XName.Get("Body_Bookmark_Exists"), oTalveRex.WordDocument.Bookmarks.Exists("BODY").ToString.ToUpper))

        'Character Count
        oXML.Add(New XElement(XName.Get("DocumentCharacterCount"), oTalveRex.WordDocument.ComputeStatistics(3, True)))

        'Line Count
        oXML.Add(New XElement(XName.Get("DocumentLineCount"), oTalveRex.WordDocument.ComputeStatistics(1, True)))

        'Page Count
        oXML.Add(New XElement(XName.Get("DocumentPageCount"), oTalveRex.WordDocument.ComputeStatistics(2, True)))

        'Paragraph Count
        oXML.Add(New XElement(XName.Get("DocumentParagraphCount"), oTalveRex.WordDocument.ComputeStatistics(4, True)))

        'Word Count
        oXML.Add(New XElement(XName.Get("DocumentWordCount"), oTalveRex.WordDocument.ComputeStatistics(0, True)))
    End Sub

    ''' <summary>
    ''' Saves an OpenMatter message made only of the standard header. No event is raised, and errors
    ''' are logged and shown.
    ''' </summary>
    Public Sub SendBringMatterToFrontRequest(ByVal oTalveRex As TalveRexument)

        Dim oXML As XElement = Nothing
        Try

            'New PID
            oXML = CreateStandardXML(oTalveRex, Toolbox.ReturnEnumDescription(ElriZaActions.OpenMatter))


            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

End Module
End Namespace
