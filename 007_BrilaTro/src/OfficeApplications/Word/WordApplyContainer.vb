Imports ElriZa.Services
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.Tools.FileSystem

Namespace OfficeApplications.Word

    Public Module WordApplyContainer

#Region "Module Variables"

        Private m_oClipboardContent As DataObject = Nothing
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordApplyContainer")
        Const LEAP_TABLE_STYLE As String = "LEAPWordbill Table Style"
#End Region

#Region "New"

        ''' <summary>
        ''' Renames merge fields across every story range and every header and footer shape of
        ''' oWordDocument. It uses the OriginalFieldName, NewFieldName and HasFormatSwitch members
        ''' of each item in oNamesToChangeCollection. Returns Success only when all ranges are
        ''' walked. Any exception ends the walk with Failure, and fields already renamed stay
        ''' renamed.
        ''' </summary>
        Public Function LCApplyContainerChangeWordNameReference(ByVal oWordDocument As Object,
                                                                ByVal sNameChangeMergeFilePath As String,
                                                                ByVal oNamesToChangeCollection As Collection) As LEAPFunctionResult

            'Purpose: This subroutine will go through the document and change the fields names
            'Inputs:  sNameChangeMergeFilePath: The file path that holds the names to change
            'Outputs: None

            Dim oStoryRange As Object = Nothing
            Dim oSection As Object = Nothing
            Dim oHeaderFooter As Object = Nothing
            Dim oShape As Object = Nothing
            Dim oShapeItem As Object = Nothing
            Dim oDorvoVio As DorvoVio = Nothing
            Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try

                If sNameChangeMergeFilePath <> String.Empty Then

                    Throw New NotImplementedException()

                End If

                If (oWordDocument.StoryRanges IsNot Nothing) Then

                    ' StoryRanges gives only the first story of each type. Later stories of that
                    ' type, such as the headers of later sections, are reached through
                    ' NextStoryRange below.
                    For Each oStoryRange In oWordDocument.StoryRanges

                        If Not oStoryRange Is Nothing Then

                            ' A result that converts to True stops the whole walk through Exit
                            ' Try. Later ranges are then skipped and oReturn stays Failure.
                            If ApplyContainerCheckNameReferenceWithinRange(oNamesToChangeCollection, oStoryRange) Then

                                Exit Try

                            End If

                        End If

                        'this is a second check in case the For...Next loop below does not do anything from some reason
                        Do Until oStoryRange.NextStoryRange Is Nothing

                            ' Reassigning the loop variable does not move the For Each enumerator;
                            ' the next pass still starts at the next story type.
                            oStoryRange = oStoryRange.NextStoryRange

                            If Not oStoryRange Is Nothing Then

                                If ApplyContainerCheckNameReferenceWithinRange(oNamesToChangeCollection, oStoryRange) Then

                                    Exit Try

                                End If

                            End If

                        Loop

                    Next

                End If

                'Remove container fields from the sections of the document as well
                For Each oSection In oWordDocument.Sections

                    If Not oSection Is Nothing Then

                        'this goes through the headers
                        For Each oHeaderFooter In oSection.Headers

                            If Not oHeaderFooter Is Nothing Then

                                'this goes through all shapes in the headers. So this includes text
                                'boxes and pictures, but also Autoshapes like the big arrow up.
                                For Each oShape In oHeaderFooter.Shapes

                                    ' HeaderFooter.Shapes holds the shapes of all headers and
                                    ' footers in the document, not just this one, so each shape is
                                    ' visited once for every header and footer object.
                                    If Not oShape Is Nothing Then

                                        'if the autoshape is part of a group of autoshapes, we desend into the
                                        'group level
                                        If WordSimpleChecks.ShapesWithinGroup(oShape) Then

                                            'a group of shapes does not have a textframe. So we still
                                            'need to go through the individual items
                                            For Each oShapeItem In oShape.GroupItems

                                                If Not oShapeItem Is Nothing Then

                                                    ' Grouped shapes have no text frame of their own, so
                                                    ' only the group items that hold fields are passed
                                                    ' down. Only one level of grouping is walked.
                                                    If WordSimpleChecks.FieldsWithinShapeRange(oShapeItem) Then

                                                        'call the go through all fields in this range
                                                        If ApplyContainerCheckNameReferenceWithinRange(oNamesToChangeCollection, oShapeItem.TextFrame.TextRange) Then

                                                            Exit Try

                                                        End If

                                                    End If

                                                End If

                                            Next

                                        Else

                                            If WordSimpleChecks.FieldsWithinShapeRange(oShape) Then

                                                'call the go through all fields in this range
                                                If ApplyContainerCheckNameReferenceWithinRange(oNamesToChangeCollection, oShape.TextFrame.TextRange) Then

                                                    Exit Try

                                                End If

                                            End If

                                        End If

                                    End If

                                Next

                            End If

                        Next

                        'this goes through the footers
                        For Each oHeaderFooter In oSection.Footers

                            ' The footer pass repeats the header steps for oSection.Footers, so
                            ' the two blocks must be changed together.
                            If Not oHeaderFooter Is Nothing Then

                                'this goes through all shapes in the footers. So this includes text
                                'boxes and pictures, but also Autoshapes like the big arrow up.
                                For Each oShape In oHeaderFooter.Shapes

                                    If Not oShape Is Nothing Then

                                        'if the autoshape is part of a group of autoshapes, we desend into the
                                        'group level
                                        If WordSimpleChecks.ShapesWithinGroup(oShape) Then

                                            'a group of shapes does not have a textframe. So we still
                                            'need to go through the individual items
                                            For Each oShapeItem In oShape.GroupItems

                                                If Not oShapeItem Is Nothing Then

                                                    If WordSimpleChecks.FieldsWithinShapeRange(oShapeItem) Then

                                                        'call the go through all fields in this range
                                                        If ApplyContainerCheckNameReferenceWithinRange(oNamesToChangeCollection, oShapeItem.TextFrame.TextRange) Then

                                                            Exit Try

                                                        End If

                                                    End If

                                                End If

                                            Next

                                        Else

                                            If WordSimpleChecks.FieldsWithinShapeRange(oShape) Then

                                                'call the go through all fields in this range
                                                If ApplyContainerCheckNameReferenceWithinRange(oNamesToChangeCollection, oShape.TextFrame.TextRange) Then

                                                    Exit Try

                                                End If

                                            End If

                                        End If

                                    End If

                                Next

                            End If

                        Next

                    End If

                Next

                ' Reached only when no range check returned True and nothing threw.
                oReturn = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

            oStoryRange = Nothing
            oSection = Nothing
            oHeaderFooter = Nothing

            oShape = Nothing
            oShapeItem = Nothing
            oDorvoVio = Nothing

            _logger.Debug($"{"LCApplyContainerChangeWordNameReference"}: {oReturn}")

            Return oReturn

        End Function

        ''' <summary>
        ''' Rewrites the code of each merge field in oRange whose name matches an OriginalFieldName,
        ''' case-insensitively, so that it uses NewFieldName. Other field types are left alone. An
        ''' empty collection changes nothing and still returns Success.
        ''' </summary>
        Public Function ApplyContainerCheckNameReferenceWithinRange(ByVal oNamesToChangeCollection As Collection,
                                                                    ByVal oRange As Object) As LEAPFunctionResult

            Dim oField As Object = Nothing
            Dim sFieldNameAndFormatSwitch As String = String.Empty
            Dim sFieldName As String = String.Empty
            Dim iCounter As Integer = 0
            Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try

                'Go through each field in the document in the range
                'that has a field name that matches the dealer name
                'then change the field name to the client name
                For Each oField In oRange.Fields

                    If Not oField Is Nothing Then

                        If oField.Type = WordFieldTypes.wdFieldMergeField Then

                            ' Reset for each field so a switch found on the previous field is
                            ' never carried onto this one.
                            sFieldNameAndFormatSwitch = String.Empty
                            ' The helper receives the raw code text in sFieldName; the loop below
                            ' compares whatever sFieldName then holds with OriginalFieldName.
                            sFieldName = oField.Code.Text

                            If WordMiscellaneous.GetFieldNameAndFormatSwitch(sFieldNameAndFormatSwitch, sFieldName) Then

                                ' Leaves the remaining fields of this range untouched and returns
                                ' Failure. Fields already rewritten in this range keep their new
                                ' codes.
                                Exit Try

                            End If

                            ' VB Collection indexes start at 1. The first matching entry wins
                            ' because of the Exit For below.
                            For iCounter = 1 To oNamesToChangeCollection.Count

                                If UCase(sFieldName) = UCase(oNamesToChangeCollection.Item(iCounter).OriginalFieldName) Then

                                    ' When the entry has HasFormatSwitch set, the field's own
                                    ' switch is dropped and only the new name is written.
                                    If oNamesToChangeCollection.Item(iCounter).HasFormatSwitch = True Then

                                        oField.Code.Text = " MERGEFIELD " & oNamesToChangeCollection.Item(iCounter).NewFieldName & " "

                                    ElseIf sFieldNameAndFormatSwitch <> String.Empty Then

                                        ' The switch text is joined directly after the new name,
                                        ' so any space between them must already be in
                                        ' sFieldNameAndFormatSwitch. For example, name "Client"
                                        ' with switch " \* Upper" gives " MERGEFIELD Client \*
                                        ' Upper ".
                                        oField.Code.Text = " MERGEFIELD " & oNamesToChangeCollection.Item(iCounter).NewFieldName & sFieldNameAndFormatSwitch & " "

                                    Else

                                        oField.Code.Text = " MERGEFIELD " & oNamesToChangeCollection.Item(iCounter).NewFieldName & " "

                                    End If

                                    Exit For

                                End If

                            Next

                        End If

                    End If

                Next

                oReturn = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

            oField = Nothing

            _logger.Debug($"{"ApplyContainerCheckNameReferenceWithinRange"}: {oReturn}")

            Return oReturn

        End Function

        ''' <summary>
        ''' Adds the name of every merge field in oRange to sDocumentFields. The list must already
        ''' exist and is never cleared, so names accumulate across calls. Returns Failure if the
        ''' helper result is True or anything throws.
        ''' </summary>
        Public Function ApplyContainerFieldIntegrityCheckWithinRange_GetFieldList(ByRef sDocumentFields As List(Of String),
                                                                                  ByVal oRange As Object) As LEAPFunctionResult

            Dim oField As Object = Nothing
            Dim sFieldNameAndFormatSwitch As String = String.Empty
            Dim sFieldName As String = String.Empty
            Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try

                'Go through each field in the document in the range
                'and collect the names of the merge fields
                For Each oField In oRange.Fields

                    If Not oField Is Nothing Then

                        If oField.Type = WordFieldTypes.wdFieldMergeField Then

                            sFieldNameAndFormatSwitch = String.Empty
                            sFieldName = oField.Code.Text

                            If WordMiscellaneous.GetFieldNameAndFormatSwitch(sFieldNameAndFormatSwitch, sFieldName) Then

                                Exit Try

                            End If

                            ' Contains is case-sensitive, so "Client" and "CLIENT" are stored as
                            ' two entries, while the rename walk matches them as one. It also
                            ' drops the repeats that come from visiting the same header or footer
                            ' shape more than once.
                            If sDocumentFields.Contains(sFieldName) = False Then

                                'store the field names from the document
                                sDocumentFields.Add(sFieldName)

                            End If

                        End If

                    End If

                Next

                oReturn = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

            oField = Nothing

            _logger.Debug($"{"ApplyContainerFieldIntegrityCheckWithinRange_GetFieldList"}: {oReturn}")

            Return oReturn

        End Function

        ''' <summary>
        ''' Marks the template attached to oDocument as having no unsaved changes, so Word does not
        ''' prompt for it; nothing is written to disk. Only the first template whose name matches
        ''' case-insensitively is changed.
        ''' </summary>
        Private Function ApplyContainerSaveLEAPTemplate(ByVal oDocument As Object) As LEAPFunctionResult

            'Purpose: Sets the modified and saved flags to True to indicate that the template is saved

            Dim sAttachedTemplateName As String = String.Empty
            Dim oTemplate As Object = Nothing
            Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try

                sAttachedTemplateName = oDocument.AttachedTemplate.Name

                'this can be smarter. but will do for now
                For Each oTemplate In oDocument.Application.Templates

                    If UCase(oTemplate.Name) = UCase(sAttachedTemplateName) Then

                        oTemplate.Saved = True

                        Exit For

                    End If

                Next

                'everything worked
                oReturn = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            End Try

            oTemplate = Nothing

            _logger.Debug($"{"ApplyContainerSaveLEAPTemplate"}: {oReturn}")

            Return oReturn

        End Function

        ''' <summary>
        ''' Takes request XML with Container and Document elements, each with Document_Path and an
        ''' optional Template_Path, plus IsWordbill. It applies the container and returns LEAP_Data
        ''' XML. Result is -1 unless every step completes, in which case it is 0. Errors add an
        ''' ErrorDescription element. Both documents are always closed without saving before
        ''' returning.
        ''' </summary>
        Public Function LCApplyContainerWorker(ByVal oXML As XElement) As String

            Dim oWordDocument As Object = Nothing
            '------------------------------------------------
            ' Summary:  Re-structure the dll to accomodate the MT command line interface.
            '
            '   This subroutine is based on LCApplyContainer which is part of MDB__Word.
            '
            '------------------------------------------------

            Dim oNamesToChangeCollection As New Collection
            Dim xProcessedData As New XElement("LEAP_Data")
            xProcessedData.Add(New XElement("Result", -1))
            xProcessedData.Add(New XElement("Document_Path", ""))
            ' The XElement copy constructor builds a separate tree, so edits to xResponseData
            ' leave xProcessedData at its defaults.
            Dim xResponseData As XElement = New XElement(xProcessedData)
            Dim sStatus As String = String.Empty
            ' Not initialised here, but an Object local starts as Nothing, which the Finally block
            ' depends on.
            Dim oTemplateDocument As Object

            Try

                _logger.Debug($"LCApplyContainerWorker Input: {vbNewLine}{oXML}")

                ' A missing element gives a Nothing path, which File.Exists treats as not
                ' existing, so this throws as well. Template paths are optional: an empty or
                ' absent one skips its check. Template files are only checked here, never opened.
                If System.IO.File.Exists(oXML.<Container>.<Document_Path>.Value) = False Then Throw New IO.FileNotFoundException($"Document does not exist: {oXML.<Container>.<Document_Path>.Value}")
                If String.IsNullOrEmpty(oXML.<Container>.<Template_Path>.Value) = False AndAlso System.IO.File.Exists(oXML.<Container>.<Template_Path>.Value) = False Then Throw New IO.FileNotFoundException($"Template does not exist: {oXML.<Container>.<Template_Path>.Value}")

                If System.IO.File.Exists(oXML.<Document>.<Document_Path>.Value) = False Then Throw New IO.FileNotFoundException($"Document does not exist: {oXML.<Document>.<Document_Path>.Value}")
                If String.IsNullOrEmpty(oXML.<Document>.<Template_Path>.Value) = False AndAlso System.IO.File.Exists(oXML.<Document>.<Template_Path>.Value) = False Then Throw New IO.FileNotFoundException($"Template does not exist: {oXML.<Document>.<Template_Path>.Value}")

                'open the docs
                oWordDocument = Word.WordApplication.Documents.Open(oXML.<Document>.<Document_Path>.Value, Visible:=False)
                ' Opened after the precedent. If this Open throws, the precedent is still closed
                ' in Finally because it is no longer Nothing.
                oTemplateDocument = Word.WordApplication.Documents.Open(oXML.<Container>.<Document_Path>.Value, Visible:=False)

                'Apply the container to the document
                Dim applyContainerService As IApplyContainerService = ServiceLocator.Resolve(Of IApplyContainerService)()
                applyContainerService.ApplyContainer(oWordDocument, oTemplateDocument, oXML.<IsWordbill>.Value.ToBoolean())

                'make sure that the fields in the precedent document are all in the container
                Dim sDocumentFields As New List(Of String)
                Dim row As XElement
                Dim cell As XElement
                Dim heading As XElement

                'check if the fields in the document match the fields in the container
                If ApplyContainerFieldIntegrityCheck_GetFieldList(oTemplateDocument, sDocumentFields, sStatus) Then

                    ' The field list is taken from the container document after the container has
                    ' been applied. sStatus is passed by reference and carries the status code
                    ' assigned inside.
                    xResponseData.Add(New XElement("ErrorDescription", sStatus))
                    Exit Try

                End If

                'add the missing fields result if there are missing fields
                If sDocumentFields.Count > 0 Then

                    heading = New XElement("Missing_Fields", "")
                    row = New XElement(heading)

                    ' Each distinct name becomes a Field_Name child of Missing_Fields. For
                    ' example, two names give
                    ' <Missing_Fields><Field_Name>A</Field_Name><Field_Name>B</Field_Name></Missing_Fields>.
                    For Each sDocumentField As String In sDocumentFields

                        cell = New XElement("Field_Name", sDocumentField)
                        row.Add(cell)

                    Next

                    xResponseData.Add(row)

                End If

                'everything checks out with the container and the precedent document. So save the template
                'For some reason the template does not get marked as saved when we loaded it up
                'by calling the app directly. So we need to do the saved=true part here
                oTemplateDocument.Saved = True

                'The saved = true must also be set on the document so that the red full screen bar does not show
                oWordDocument.Saved = True


                ' Set only after every earlier step succeeded; any exception leaves Result at -1.
                xResponseData.<Result>.Value = 0
                ' This is the container document's path, not the precedent's. It is read before
                ' Finally closes the document.
                xResponseData.<Document_Path>.Value = oTemplateDocument.FullName.ToString()

            Catch exLEAP As ApplyContainerException

                ' Must stay ahead of the general Catch. These errors get the bare message and no
                ' dialog.
                _logger.Error(exLEAP, Nothing)

                xResponseData.Add(New XElement("ErrorDescription", exLEAP.Message))

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

                xResponseData.Add(New XElement("ErrorDescription", $"Error: {ex.Message}"))

            Finally

                If IsNothing(oTemplateDocument) = False Then

                    ' Close(False) discards unsaved changes, so the applied container is not
                    ' written to disk here. Saved = True above only stops Word from prompting.
                    oTemplateDocument.Close(False)

                End If

                If IsNothing(oWordDocument) = False Then

                    oWordDocument.Close(False)

                End If

            End Try

            oTemplateDocument = Nothing
            oWordDocument = Nothing

            _logger.Debug($"LCApplyContainerWorker: {vbNewLine}{xResponseData}")

            Return xResponseData.ToString()

        End Function

        ''' <summary>
        ''' Collects merge field names from every story range and every header and footer shape of
        ''' oWordDocument into sDocumentFields. Returns Success only if every range reports success.
        ''' sErrorMessage is ByRef, so the codes assigned below reach the caller.
        ''' </summary>
        Public Function ApplyContainerFieldIntegrityCheck_GetFieldList(ByVal oWordDocument As Object,
                                                            ByRef sDocumentFields As List(Of String),
                                                            Optional ByRef sErrorMessage As String = "") As LEAPFunctionResult

            'Purpose: make sure that the document's field names and the container's field names all match up
            'Inputs:  sErrorMessage: The error message to log and show to the user

            Dim oStoryRange As Object = Nothing
            Dim oSection As Object = Nothing
            Dim oHeaderFooter As Object = Nothing
            Dim oShape As Object = Nothing
            Dim oShapeItem As Object = Nothing
            Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try

                For Each oStoryRange In oWordDocument.StoryRanges

                    If Not oStoryRange Is Nothing Then

                        ' Unlike the rename walk, only an explicit Failure result stops this walk.
                        If ApplyContainerFieldIntegrityCheckWithinRange_GetFieldList(sDocumentFields, oStoryRange) = LEAPFunctionResult.Failure Then

                            sErrorMessage = "1138"

                            Exit Try

                        End If

                        'this is a second check in case the For...Next loop below does not do anything from some reason
                        Do Until oStoryRange.NextStoryRange Is Nothing

                            oStoryRange = oStoryRange.NextStoryRange

                            If Not oStoryRange Is Nothing Then

                                If ApplyContainerFieldIntegrityCheckWithinRange_GetFieldList(sDocumentFields, oStoryRange) = LEAPFunctionResult.Failure Then

                                    sErrorMessage = "1144"

                                    Exit Try

                                End If

                            End If

                        Loop

                    End If

                Next

                'Remove container fields from the sections of the document as well
                For Each oSection In oWordDocument.Sections

                    If Not oSection Is Nothing Then

                        'this goes through the headers
                        For Each oHeaderFooter In oSection.Headers

                            If Not oHeaderFooter Is Nothing Then

                                'this goes through all shapes in the headers. So this includes text
                                'boxes and pictures, but also Autoshapes like the big arrow up.
                                For Each oShape In oHeaderFooter.Shapes

                                    If Not oShape Is Nothing Then

                                        'if the autoshape is part of a group of autoshapes, we desend into the
                                        'group level
                                        If WordSimpleChecks.ShapesWithinGroup(oShape) Then

                                            'a group of shapes does not have a textframe. So we still
                                            'need to go through the individual items
                                            For Each oShapeItem In oShape.GroupItems

                                                If Not oShapeItem Is Nothing Then

                                                    If WordSimpleChecks.FieldsWithinShapeRange(oShapeItem) Then

                                                        'call the go through all fields in this range
                                                        If ApplyContainerFieldIntegrityCheckWithinRange_GetFieldList(sDocumentFields, oShapeItem.TextFrame.TextRange) = LEAPFunctionResult.Failure Then

                                                            sErrorMessage = "1165"

                                                            Exit Try

                                                        End If

                                                    End If

                                                End If

                                            Next

                                        Else

                                            If WordSimpleChecks.FieldsWithinShapeRange(oShape) Then

                                                'call the go through all fields in this range
                                                If ApplyContainerFieldIntegrityCheckWithinRange_GetFieldList(sDocumentFields, oShape.TextFrame.TextRange) = LEAPFunctionResult.Failure Then

                                                    sErrorMessage = "1174"

                                                    Exit Try

                                                End If

                                            End If

                                        End If

                                    End If

                                Next

                            End If

                        Next

                        'this goes through the footers
                        For Each oHeaderFooter In oSection.Footers

                            If Not oHeaderFooter Is Nothing Then

                                'this goes through all shapes in the footers. So this includes text
                                'boxes and pictures, but also Autoshapes like the big arrow up.
                                For Each oShape In oHeaderFooter.Shapes

                                    If Not oShape Is Nothing Then

                                        'if the autoshape is part of a group of autoshapes, we desend into the
                                        'group level
                                        If WordSimpleChecks.ShapesWithinGroup(oShape) Then

                                            'a group of shapes does not have a textframe. So we still
                                            'need to go through the individual items
                                            For Each oShapeItem In oShape.GroupItems

                                                If Not oShapeItem Is Nothing Then

                                                    If WordSimpleChecks.FieldsWithinShapeRange(oShapeItem) Then

                                                        'call the go through all fields in this range
                                                        If ApplyContainerFieldIntegrityCheckWithinRange_GetFieldList(sDocumentFields, oShapeItem.TextFrame.TextRange) = LEAPFunctionResult.Failure Then

                                                            sErrorMessage = "1193"

                                                            Exit Try

                                                        End If

                                                    End If

                                                End If

                                            Next

                                        Else

                                            If WordSimpleChecks.FieldsWithinShapeRange(oShape) Then

                                                'call the go through all fields in this range
                                                If ApplyContainerFieldIntegrityCheckWithinRange_GetFieldList(sDocumentFields, oShape.TextFrame.TextRange) = LEAPFunctionResult.Failure Then

                                                    sErrorMessage = "1202"

                                                    Exit Try

                                                End If

                                            End If

                                        End If

                                    End If

                                Next

                            End If

                        Next

                    End If

                Next

                oReturn = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

                sErrorMessage = "ApplyContainerFieldIntegrityCheck_GetFieldList Error: " & Err.Number & " - " & Err.Description

            End Try

            oShapeItem = Nothing
            oShape = Nothing
            oStoryRange = Nothing
            oSection = Nothing
            oHeaderFooter = Nothing

            _logger.Debug($"{"ApplyContainerFieldIntegrityCheck_GetFieldList"}: {oReturn}")

            Return oReturn

        End Function

#End Region

#Region "Clipboard Actions"

        ''' <summary>
        ''' Clipboard calls need the calling thread to be in a single-threaded apartment; the thread
        ''' that runs this decides that. Failures are only logged, never shown.
        ''' </summary>
        <STAThread()>
        Private Sub GetClipboardData()

            Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try

                ' Keeps the returned data object in the module field that SetClipboardData reads.
                m_oClipboardContent = Clipboard.GetDataObject()

                oReturn = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                _logger.Debug($"Problem getting the clipboard: {ex}")

            End Try

            _logger.Debug($"{"GetClipboardData"}: {oReturn}")

        End Sub

        <STAThread()>
        Private Sub SetClipboardData()

            Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try

                ' Does nothing until GetClipboardData has stored content. The field is not cleared
                ' afterwards, so the same content can be set again.
                If IsNothing(m_oClipboardContent) = False Then

                    ' The stored data object goes back on the clipboard with its own formats.
                    My.Computer.Clipboard.SetDataObject(m_oClipboardContent)

                End If

                oReturn = LEAPFunctionResult.Success

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                _logger.Debug($"Problem settings the clipboard: {ex}")

            End Try

            _logger.Debug($"{"SetClipboardData"}: {oReturn}")

        End Sub

#End Region

#Region "Driver"

        ''' <summary>
        ''' Prepares the open precedent for a container change. It stores the precedent's data and
        ''' bookmark content as JSON and saves it. It then asks for the new container's XML, closes
        ''' the precedent, writes that XML to the automation output file, and waits for Word to
        ''' finish closing. Errors are shown to the user, and ActionInProgress is reset in every
        ''' case.
        ''' </summary>
        Public Sub ApplyContainerType(ByRef m_oTalveRex As TalveRexument, ByRef newSelectedContainer As String)
            Dim sFileFullName As String = String.Empty
            Dim iDocumentsCount As Integer = 0
            Dim iApplyContainerDocumentCounter As Integer = 1
            Dim boolShowHiddenText As Boolean = False
            Dim xResponseData As XElement = Nothing

            Try

                ' For precedents only, the reason-for-change display is turned off before anything
                ' is saved.
                If m_oTalveRex.IsPrecedent Then
                    'Currently we cannot remove the container fields
                    'from the document in the flipped state therefore we will disable the show 
                    'reason for change checkbox and set it to false.
                    'we will have a less confusion
                    m_oTalveRex.ShowReasonForChange = False
                End If

                'save a temp file so we can restore if things fail
                m_oTalveRex.SaveDocument(False, False, False)


                'This is set, so that the visibility of the doc is not set
                'to True when it shouldn't be
                WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.ApplyContainer


                boolShowHiddenText = False

                Word.WordApplication.ActiveWindow.View.ShowFieldCodes = False

                'Hide the field codes for {Mail Merge} fields.
                If m_oTalveRex.WordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters Then
                    m_oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = False
                End If
                ' Hide the field codes for { AddressBlock } and { GreetingLine } fields.
                If m_oTalveRex.WordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters Then
                    ' This must stay after the field-code check above. Once the type becomes
                    ' wdNotAMergeDocument, that earlier test would no longer match, so swapping
                    ' the two skips it.
                    m_oTalveRex.WordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument
                End If

                'revert the field names so that the template is set up exactly like the document was
                WordWordXPFieldInconsistency.RunNameChangeInReverse(m_oTalveRex)

                'Temporarily show the hidden text so the content control gets a chance to act

                'show the hidden text or else things may get lost on the apply container
                If (m_oTalveRex.WordDocument.ActiveWindow.View.ShowHiddenText <> True) Then

                    m_oTalveRex.WordDocument.ActiveWindow.View.ShowHiddenText = True

                    ' Records that hidden text was switched on here, so it is switched off again
                    ' only if it was off before.
                    boolShowHiddenText = True

                End If

                ' Checked before the JSON files are written, so a document without BODY leaves no
                ' new data files behind.
                If m_oTalveRex.WordDocument.Bookmarks.Exists("BODY") = False Then Throw New Exception("LEAP cannot find the BODY bookmark")

                ' Both files are written while hidden text is shown and after the reverse name
                ' change, so they record the original field names.
                CreateApplyContainerDataFile(m_oTalveRex)
                CreateApplyContainerBookmarkContentData(m_oTalveRex)


                'Hide the hidden text again so the content control gets a chance to act
                If (boolShowHiddenText = True) Then

                    m_oTalveRex.WordDocument.ActiveWindow.View.ShowHiddenText = False
                    boolShowHiddenText = False

                End If

                'mark the template as saved so that the user does not get prompted to save that
                m_oTalveRex.WordDocument.Saved = True

                'MT Annotations
                'Save the template before we call the addin
                Word.SaveLEAPTemplate(m_oTalveRex.WordDocument)

                ' Requested while the precedent is still open. The response is written to disk
                ' only after the close below.
                xResponseData = WordXMLToLEAP.SelectContainerXML(newSelectedContainer, m_oTalveRex)

                m_oTalveRex.TimeEntry.Stop()

                'Remember how many documents were open before the close so we know how many 
                'documents should be open after the xml was added to the precedent
                iDocumentsCount = Word.WordApplication.Documents.Count

                m_oTalveRex.CloseInProgress = True

                'Shut down the original precedent document. This will stop the prompt from asking if the LEAP document should be saved or not
                'Save the precedent before the apply container gets run since the apply container
                'may not have left the document in the state where it can be saved. So to avoid an error - if
                'the file gets corrupted - the error will be shown. This causes the app not to work correctly for
                'the user. So we save the doc here so that the flipping into the container has a chance to work and
                'we save the precedent before we do that just so that if the document does not save something else
                'can be attempted and the error can be avoided.
                m_oTalveRex.WordDocument.Saved = True
                ' Saved is set first so Close(False) raises no prompt. The count taken above
                ' includes this document, so one fewer document is expected afterwards.
                m_oTalveRex.WordDocument.Close(False)

                m_oTalveRex.CloseInProgress = False


                'write the response data to the Automation_Output.LEAP file
                BrilaTro.Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, xResponseData)

                'Set the document collection object to nothing so that the CheckForFiles does not try to open it again
                m_oTalveRex.WordDocument = Nothing

                'remove the document collection object so the leap user can flip in again
                'Add the doc to the history collection
                Word.DocumentCollectionHistory.Add(m_oTalveRex)
                ' Added to the history before removal, so a lookup during the wait below still
                ' finds it.
                Word.DocumentCollection.Remove(m_oTalveRex)

                WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.None


                'Wait for the word documents to close - we have added the doc to the history so that the lookup
                'to see if it is a mirror doc is correct - otherwise there is some race condition and the user is back in
                'a side normal document instead of a mirrored document. The system says is not normal or mirror and this bug
                'follows
                Do Until iApplyContainerDocumentCounter >= 11

                    ' Polls at most ten times, 500 ms apart (the counter runs 1 to 10), so about 5
                    ' seconds in all. The count must drop by exactly one from the value taken
                    ' before the close. If it never does, the loop simply ends and the sub returns
                    ' without raising.
                    If Word.WordApplication.Documents.Count = iDocumentsCount - 1 Then

                        'everything is done. Now user can flip into the container directly if they want
                        If (Word.DocumentCollection.Count = 0 AndAlso m_oTalveRex.UseRenraRiaServices = False AndAlso My.AutomationSettings.ApplicationRunning(False, "")) Then

                            ' Runs only when no tracked documents remain, design services are off
                            ' and the application reports it is running.
                            BrilaTro.Tools.Toolbox.BringToFront()

                        End If

                        Exit Do
                    End If

                    Threading.Thread.Sleep(500)
                    iApplyContainerDocumentCounter += 1

                Loop

            Catch ex As Exception

                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

            Finally

                ' Also runs after an exception, so the ApplyContainer state never outlives this
                ' sub.
                WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.None

                If (boolShowHiddenText = True) AndAlso m_oTalveRex.WordDocument IsNot Nothing Then

                    m_oTalveRex.WordDocument.ActiveWindow.View.ShowHiddenText = False

                End If


            End Try
        End Sub

#End Region

#Region "Apply Container Data"

        ''' <summary>
        ''' Create the apply container data in JSON format
        ''' </summary>
        ''' <param name="m_oTalveRex">The LEAP document</param>
        Private Sub CreateApplyContainerDataFile(ByRef m_oTalveRex As TalveRexument)

            ' One file per document, named from CodeUnique. For example, CodeUnique "X1" gives
            ' "X1LEAPApplyContainer.json" in the CDEUser folder, and a later call for the same
            ' document targets the same file.
            WriteTextFile(CombinePath(My.DirectoryPaths.DirectoryPaths.CDEUser.FullName, $"{m_oTalveRex.CodeUnique}LEAPApplyContainer.json"),
                          ElriZa.Services.DI.ServiceLocator.Resolve(Of ElriZa.Services.IApplyContainerService).CreateApplyContainerTempFile(m_oTalveRex.WordDocument), False)

        End Sub

        ''' <summary>
        ''' Create the bookmark content to be extracted later
        ''' </summary>
        ''' <param name="m_oTalveRex">The LEAP Doc</param>
        Private Sub CreateApplyContainerBookmarkContentData(ByRef m_oTalveRex As TalveRexument)

            WriteTextFile(CombinePath(My.DirectoryPaths.DirectoryPaths.CDEUser.FullName, $"{m_oTalveRex.CodeUnique}LEAPApplyContainerBookmarkData.json"), ElriZa.Services.DI.ServiceLocator.Resolve(Of ElriZa.Services.IApplyContainerService).CreateApplyContainerBookmarkContentData(m_oTalveRex.WordDocument), False)

        End Sub

#End Region

    End Module

End Namespace
