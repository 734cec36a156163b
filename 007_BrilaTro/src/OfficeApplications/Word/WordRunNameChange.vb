' Renames Word mail-merge fields across a document. ChangeWordNameReference gathers old-to-new
' name pairs, optionally adding ones read from the merge data file. It then walks every text story
' and every header or footer shape, and passes each range to CheckNameReferenceWithinRange. That
' method replaces each matching MERGEFIELD with a new field at the same spot. Errors in either
' method are logged and shown to the user rather than thrown.
Imports BrilaTro.OfficeApplications.Word
Imports ElriZa.Content

Namespace OfficeApplications.Word
    Friend Module WordRunNameChange

        ''' <summary>
        ''' Shared by both methods so that their errors go to one log category.
        ''' </summary>
        Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("WordRunNameChange")

        ''' <summary>
        ''' Callers may pass pairs, read more from the merge file, or do both; with neither, no
        ''' fields change.
        ''' </summary>
        Public Sub ChangeWordNameReference(ByVal oTalveRex As TalveRexument, ByVal bReadMergeFile As Boolean, Optional ByVal oNamesToChangeCollection As List(Of NameChange) = Nothing)
            Dim StoryRange As Object
            Dim Section As Object
            Dim oHeaderFooter As Object
            Dim oShape As Object
            Dim sh As Object
            Try
                ' A list passed by the caller is the one appended to, so pairs read from the merge
                ' file stay in the caller's list after the call.
                If IsNothing(oNamesToChangeCollection) Then oNamesToChangeCollection = New List(Of NameChange)
                If bReadMergeFile Then
                    ' Disposing the merge file reader here closes it even if reading throws.
                    Using oMergeFile = New DorvoVio(oTalveRex.MergeFilePath)
                        For Each oMergeField In oMergeFile.Fields
                            For Each sFieldValue In oMergeField.FieldValues
                                ' Upper-casing finds the marker in any letter case. Every value
                                ' holding it adds a pair, even a repeated one, but only the first
                                ' matching pair is applied per field later.
                                If UCase(sFieldValue).Contains("XNAMETOBECHANGEDTOX") Then
                                    ' The new name is the text that follows the marker
                                    ' "XNAMETOBECHANGEDTOX" (19 characters), wherever it sits, so
                                    ' "XNAMETOBECHANGEDTOXClient" yields "Client" paired with this
                                    ' merge field's name.
                                    Dim idx As Integer = UCase(sFieldValue).IndexOf("XNAMETOBECHANGEDTOX", StringComparison.Ordinal) 'position of the marker chars to be hidden in the field value
                                    oNamesToChangeCollection.Add(New NameChange(sFieldValue.Substring(idx + 19), oMergeField.FieldName))
                                End If
                            Next
                        Next
                    End Using
                End If

                ' StoryRanges yields only the first story of each kind; further ones of that kind
                ' are reached through NextStoryRange.
                For Each StoryRange In oTalveRex.WordDocument.StoryRanges
                    If Not StoryRange Is Nothing Then
                        CheckNameReferenceWithinRange(oNamesToChangeCollection, oTalveRex, StoryRange)

                        Do Until StoryRange.NextStoryRange Is Nothing
                            StoryRange = StoryRange.NextStoryRange

                            If Not StoryRange Is Nothing Then CheckNameReferenceWithinRange(oNamesToChangeCollection, oTalveRex, StoryRange)
                        Loop
                    End If
                Next

                ' Shapes in headers and footers are searched here on their own, through their text
                ' frames. A group is opened one level down to its items, and only shapes passing
                ' FieldsWithinShapeRange are searched.
                For Each Section In oTalveRex.WordDocument.Sections
                    If Not Section Is Nothing Then
                        For Each oHeaderFooter In Section.Headers
                            If Not oHeaderFooter Is Nothing Then
                                For Each oShape In oHeaderFooter.Shapes
                                    If Not oShape Is Nothing Then
                                        If WordSimpleChecks.ShapesWithinGroup(oShape) Then
                                            For Each sh In oShape.GroupItems
                                                If Not sh Is Nothing Then
                                                    If WordSimpleChecks.FieldsWithinShapeRange(sh) Then CheckNameReferenceWithinRange(oNamesToChangeCollection, oTalveRex, sh.TextFrame.TextRange)
                                                End If
                                            Next
                                        Else
                                            If WordSimpleChecks.FieldsWithinShapeRange(oShape) Then CheckNameReferenceWithinRange(oNamesToChangeCollection, oTalveRex, oShape.TextFrame.TextRange)
                                        End If
                                    End If
                                Next
                            End If
                        Next

                        For Each oHeaderFooter In Section.Footers
                            If Not oHeaderFooter Is Nothing Then
                                For Each oShape In oHeaderFooter.Shapes
                                    If Not oShape Is Nothing Then
                                        If WordSimpleChecks.ShapesWithinGroup(oShape) Then
                                            For Each sh In oShape.GroupItems
                                                If Not sh Is Nothing Then
                                                    If WordSimpleChecks.FieldsWithinShapeRange(sh) Then CheckNameReferenceWithinRange(oNamesToChangeCollection, oTalveRex, sh.TextFrame.TextRange)
                                                End If
                                            Next
                                        Else
                                            If WordSimpleChecks.FieldsWithinShapeRange(oShape) Then CheckNameReferenceWithinRange(oNamesToChangeCollection, oTalveRex, oShape.TextFrame.TextRange)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next

            Catch ex As Exception
                ' Any failure ends the rest of the walk, but renames already made stay in the
                ' document.
                _logger.Error(ex)
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try
            ' Reached after success and after a handled error alike, dropping the Word object
            ' references held by the loops.
            oShape = Nothing
            sh = Nothing
            Section = Nothing
            StoryRange = Nothing
            oHeaderFooter = Nothing
        End Sub

        ''' <summary>
        ''' Renames the merge fields in one range. For each MERGEFIELD, the name is compared without
        ''' case against OriginalFieldName, and the field is rebuilt under NewFieldName.
        ''' </summary>
        Public Sub CheckNameReferenceWithinRange(ByVal oNamesToChangeCollection As List(Of NameChange), ByVal oTalveRex As TalveRexument, ByVal oRange As Object)
            Dim oField As Object
            Dim oCodeRange As Object
            Try
                Dim oNameChangeObject As NameChange = Nothing
                Dim strFieldName As String
                Dim strSwitch As String
                For Each oField In oRange.Fields
                    If Not oField Is Nothing Then
                        ' Only merge fields are renamed; other field types in the range are left
                        ' alone.
                        If oField.Type = WordFieldTypes.wdFieldMergeField Then
                            strSwitch = String.Empty
                            strFieldName = oField.Code.Text
                            ' After this call, strFieldName is compared as the bare field name and
                            ' strSwitch is carried over as the field's switch text.
                            GetFieldNameAndFormatSwitch(strSwitch, strFieldName)

                            For Each oNameChangeObject In oNamesToChangeCollection
                                If UCase(strFieldName) = UCase(oNameChangeObject.OriginalFieldName) Then
                                    ' The code range is kept before Delete so that the new field
                                    ' is inserted where the old one was.
                                    oCodeRange = oField.Code
                                    oField.Delete()

                                    Dim strNewFieldCode As String = oNameChangeObject.NewFieldName
                                    ' The old switch is kept only when the new name brings none of
                                    ' its own. With strSwitch " \* Upper" and NewFieldName
                                    ' "Customer", the code becomes "Customer \* Upper", and
                                    ' Fields.Add puts the MERGEFIELD keyword in front.
                                    If Not oNameChangeObject.HasFormatSwitch And Not String.IsNullOrEmpty(strSwitch) Then strNewFieldCode = oNameChangeObject.NewFieldName & strSwitch
                                    oTalveRex.WordDocument.Fields.Add(oCodeRange, WordFieldTypes.wdFieldMergeField, strNewFieldCode, False)
                                    ' Stops at the first matching pair, so a field is renamed at
                                    ' most once per pass.
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            Catch ex As Exception
                ' An error stops only this range; because it is not rethrown, the caller goes on
                ' to the next range.
                _logger.Error(ex)
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Finally
                oCodeRange = Nothing
                oField = Nothing
            End Try
        End Sub

    End Module
End Namespace
