' Collects a Word document's fields into TalveRex.DocumentFields by wrapping each late-bound field
' object in a TalveRexumentField. EnumerateFields runs ProcessStoryRanges first and then
' ProcessSections, and stops at the first failure. Both of these feed ProcessFields, either
' directly or through ProcessShapes, which descends into grouped shapes. Each step logs and shows
' its own exceptions and reports only Success or Failure. Fields already added stay in the list
' when a later step fails, and nothing here clears the list.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.Tools

''' <summary>
''' Fills TalveRex.DocumentFields with fields from the selected story ranges, then from each
''' section's unlinked headers and footers and the shapes inside them.
''' </summary>
Friend Class WordFieldEnumerator

    ' PRIVATE DATA MEMBERS
    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of WordFieldEnumerator)

    Private _Action As ElriZaActions = ElriZaActions.Unknown
    Private _TalveRex As TalveRexument

    Public Sub New(oTalveRex As TalveRexument, oAction As ElriZaActions)
        TalveRex = oTalveRex
        Action = oAction
    End Sub

    ' PUBLIC PROPERTIES
    Public Property Action As ElriZaActions
        Get
            Return _Action
        End Get
        Set(value As ElriZaActions)
            _Action = value
        End Set
    End Property

    Public Property TalveRex As TalveRexument
        Get
            Return _TalveRex
        End Get
        Set(value As TalveRexument)
            _TalveRex = value
        End Set
    End Property

    ' PUBLIC METHODS
    Public Function EnumerateFields() As LEAPFunctionResult
        ' Starts as Failure so that every early exit, including a missing TalveRex, reports
        ' Failure, and only finishing both passes sets Success.
        EnumerateFields = LEAPFunctionResult.Failure
        Try
            If IsNothing(TalveRex) Then Exit Function
            If ProcessStoryRanges() <> LEAPFunctionResult.Success Then
                Exit Function
            End If
            If ProcessSections() <> LEAPFunctionResult.Success Then
                Exit Function
            End If
            EnumerateFields = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Exit Function
        End Try
    End Function

    ' PRIVATE METHODS
    Private Function ProcessFields(oFieldCollection As Object) As LEAPFunctionResult

        ProcessFields = LEAPFunctionResult.Failure

        Try
            For Each oField In oFieldCollection
                ' Appends fields in collection order, so if one wrap throws, the fields before it
                ' remain in DocumentFields and the result is Failure.
                TalveRex.DocumentFields.Add(New TalveRexumentField(oField))
            Next

            ProcessFields = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Exit Function
        End Try
    End Function

    Private Function ProcessSections() As LEAPFunctionResult

        ProcessSections = LEAPFunctionResult.Failure

        ' One-based section counter for the status bar, so the third of five sections shows as
        ' "Processing section 3 of 5".
        Dim iIndex As Integer = 0
        Dim oElapsedTime = System.Diagnostics.Stopwatch.StartNew()

        Try
            For Each oSection In TalveRex.WordDocument.Sections
                iIndex += 1
                Word.StatusBarText = $"Processing section {iIndex} of {TalveRex.WordDocument.Sections.Count}"
                For Each oHeader In oSection.Headers
                    ' A header or footer linked to the previous section repeats that section's
                    ' content, so only unlinked ones are read, which keeps their fields from being
                    ' added twice.
                    If oHeader.LinkToPrevious = False Then
                        If ProcessFields(oHeader.Range.Fields) <> LEAPFunctionResult.Success Then
                            ' Exit Try skips the Success assignment but still falls through to the
                            ' status-bar reset below.
                            Exit Try
                        End If
                        If ProcessShapes(oHeader.Range.ShapeRange) <> LEAPFunctionResult.Success Then
                            Exit Try
                        End If
                    End If
                Next
                For Each oFooter In oSection.Footers
                    If oFooter.LinkToPrevious = False Then
                        If ProcessFields(oFooter.Range.Fields) <> LEAPFunctionResult.Success Then
                            Exit Try
                        End If
                        If ProcessShapes(oFooter.Range.ShapeRange) <> LEAPFunctionResult.Success Then
                            Exit Try
                        End If
                    End If
                Next
            Next
            ProcessSections = LEAPFunctionResult.Success

        Catch ex As Exception
            oElapsedTime.Stop()
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Exit Try
        End Try
        If oElapsedTime.IsRunning Then
            oElapsedTime.Stop()
        End If
        ' Reached after success, after Exit Try and after a handled exception, so the section
        ' counter never stays on the status bar.
        Word.StatusBarText = Toolbox.ReturnEnumDescription(WordActions.WordAutomationAction.UpdateDocument)
    End Function

    Private Function ProcessShapes(oShapeCollection As Object) As LEAPFunctionResult

        ProcessShapes = LEAPFunctionResult.Failure

        Try

            ' Reads the count once and fetches items by one-based index, which is how Word
            ' collections number their members.
            Dim iCount As Integer = oShapeCollection.Count

            For Index As Integer = 1 To iCount
                Dim oShape As Object = oShapeCollection(Index)
                ' A group is not read directly. Its members are processed by recursing into
                ' GroupItems to any nesting depth, and a failure at any depth returns Failure from
                ' every level.
                If WordSimpleChecks.ShapesWithinGroup(oShape) Then
                    If ProcessShapes(oShape.GroupItems) <> LEAPFunctionResult.Success Then
                        Exit Function
                    End If
                Else
                    ' The shape's TextFrame is read only after FieldsWithinShapeRange accepts the
                    ' shape, so shapes it rejects are skipped.
                    If WordSimpleChecks.FieldsWithinShapeRange(oShape) Then
                        If ProcessFields(oShape.TextFrame.TextRange.Fields) <> LEAPFunctionResult.Success Then
                            Exit Function
                        End If
                    End If
                End If
            Next
            ProcessShapes = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Exit Function
        End Try
    End Function

    Private Function ProcessStoryRanges() As LEAPFunctionResult

        ProcessStoryRanges = LEAPFunctionResult.Failure

        Try
            For Each oStoryRange In TalveRex.WordDocument.StoryRanges
                ' StoryType is compared late-bound. The six header and footer stories are skipped
                ' here: ProcessSections takes them, section by section.
                Dim iStoryType As Object = oStoryRange.StoryType
                If Not (iStoryType = 8 OrElse
                    iStoryType = 6 OrElse
                    iStoryType = 11 OrElse
                    iStoryType = 10 OrElse
                    iStoryType = 9 OrElse
                    iStoryType = 7) Then
                    ' Each story whose type is not in the list above goes to ProcessFields, and
                    ' stopping at the first failure leaves earlier stories' fields in place.
                    If ProcessFields(oStoryRange.Fields) <> LEAPFunctionResult.Success Then
                        Exit Function
                    End If
                End If
            Next
            ProcessStoryRanges = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Exit Function
        End Try

    End Function
End Class
