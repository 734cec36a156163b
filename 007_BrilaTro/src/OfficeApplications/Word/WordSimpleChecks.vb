' Probes Word automation objects and reports as a Boolean whether a command bar, a table row, a
' range's cells, a shape's text fields, a shape group or a shape range can be reached. Any
' exception is logged and turned into False rather than passed on. Several probes take Object
' parameters and rely on late binding, which Option Strict Off allows, so a failed member access
' lands in the catch. The last two functions run the precedent save flow.
' CheckPrecedentNeedsFurtherValidation may run the rename step first, then hands off to
' PromptReasonForChange, which shows the modify-precedent dialog and writes the chosen reason back
' onto the document object.
Option Strict Off

Imports ElriZa.Utilities
Imports ElriZa.Services.Logging

Namespace OfficeApplications.Word
Friend Module WordSimpleChecks

    ''' <summary>
    ''' Shared by every function in the module, and each catch block records its exception here.
    ''' </summary>
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordSimpleChecks")

    ''' <summary>
    ''' The result is True only when the Item lookup returns a bar; a lookup that throws is logged
    ''' and the function returns False.
    ''' </summary>
    Public Function CheckIfCommandBarExists(ByVal sCommandBarName As String) As Boolean
        Dim bCheckIfCommandBarExists As Boolean = False
        Try
            If Not IsNothing(WordApplication.CommandBars.Item(sCommandBarName)) Then
                bCheckIfCommandBarExists = True
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return bCheckIfCommandBarExists
    End Function

    ''' <summary>
    ''' Checks all cells in a row collection
    ''' </summary>
    Public Function CanReadTableRowOK(ByVal iTableIndex As Integer, ByVal iRowIndex As Integer, ByVal oTalveRex As TalveRexument) As Boolean
        Dim bCanReadTableRowOK As Boolean = False
        Try
            ' The test accepts a count whether or not it is numeric, so the result is True exactly
            ' when the table, the row and its cells can all be reached by index without an
            ' exception. An out-of-range index lands in the catch and gives False.
            If IsNumeric(oTalveRex.WordDocument.Tables.Item(iTableIndex).Rows.Item(iRowIndex).Cells.Count) Or Not IsNumeric(oTalveRex.WordDocument.Tables.Item(iTableIndex).Rows.Item(iRowIndex).Cells.Count) Then
                bCanReadTableRowOK = True
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return bCanReadTableRowOK
    End Function
    ''' <summary>
    ''' Checks a specific row
    ''' </summary>
    Public Function CanReadTableRowOK(ByVal oRow As Object) As Boolean
        Dim bCanReadTableRowOK As Boolean = False
        Try
            ' Same rule as the indexed overload, but for a row object the caller already holds:
            ' True whenever Cells.Count can be read at all.
            If IsNumeric(oRow.Cells.Count) Or Not IsNumeric(oRow.Cells.Count) Then
                bCanReadTableRowOK = True
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return bCanReadTableRowOK
    End Function
    Public Function CanReadTableRangeOK(ByVal oRange As Object) As Boolean
        Dim bCanReadTableRangeOK As Boolean = False
        Try
            ' Unlike the row checks, only a numeric count counts as success here.
            If IsNumeric(oRange.Cells.Count) Then
                bCanReadTableRangeOK = True
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return bCanReadTableRangeOK
    End Function
    Public Function FieldsWithinShapeRange(ByVal oShape As Object) As Boolean
        Dim bFieldsWithinShapeRange As Boolean = False
        Try
            ' Not applies to the whole comparison, so fields are only examined when HasText is not
            ' False; a shape without text returns False without touching TextRange.
            If Not oShape.TextFrame.HasText = False Then
                ' True whenever the Fields count of the text frame can be read.
                If IsNumeric(oShape.TextFrame.TextRange.Fields.Count) Or Not IsNumeric(oShape.TextFrame.TextRange.Fields.Count) Then
                    bFieldsWithinShapeRange = True
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return bFieldsWithinShapeRange
    End Function
    Public Function ShapesWithinGroup(ByVal oShape As Object) As Boolean
        Dim bShapesWithinGroup As Boolean = False
        Try
            If Not IsNothing(oShape) Then
                ' This outer test passes whenever GroupItems.Count is readable, so the
                ' positive-count test below alone decides the result.
                If IsNumeric(oShape.GroupItems.Count) Or Not IsNumeric(oShape.GroupItems.Count) Then
                    If oShape.GroupItems.Count > 0 Then bShapesWithinGroup = True
                End If
            End If
        Catch ex As UnauthorizedAccessException
            ' This exception is logged only at debug level, and the function still returns False.
            _logger.Debug(ex, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return bShapesWithinGroup
    End Function
    Public Function ShapeRangeExists(ByVal oTempRange As Object) As Boolean
        Dim bShapeRangeExists As Boolean = False
        Try
            ' True when the ShapeRange property returns an object; an access that throws gives
            ' False.
            If Not IsNothing(oTempRange.ShapeRange) Then
                bShapeRangeExists = True
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return bShapeRangeExists
    End Function
    Public Function CheckPrecedentNeedsFurtherValidation(ByVal oTalveRex As TalveRexument) As LEAPFunctionResult
        ' Starts as Failure, so both the early exit below and any exception return Failure.
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            ' AndAlso short-circuits, so the rename dialog is launched only when every earlier
            ' condition holds. A nonzero return from it abandons the flow with Failure and skips
            ' the reason prompt.
            If Not oTalveRex.UseRenraRiaServices AndAlso (oTalveRex.IsPrecedent Or oTalveRex.ReplaceDefaultReference) _
                AndAlso oTalveRex.ForceRenameDocument AndAlso WordInterfaceToUI.LaunchRenameDocument(oTalveRex) <> 0 Then
                Exit Try
            End If

            ' PromptReasonForChange returns a String, which is converted back to the enum under
            ' Option Strict Off.
            result = PromptReasonForChange(oTalveRex)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        ' Runs after the Try block, so the outcome is logged on every path, including after an
        ' exception.
        _logger.Debug("CheckPrecedentNeedsFurtherValidation: " + result.ToString())
        Return result
    End Function
    Public Function PromptReasonForChange(ByVal oTalveRex As TalveRexument) As String
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            ' Two cases show the dialog. One is a precedent with both ShowReasonForChange and
            ' UpdateWarning set. The other is a non-precedent when the save-prompt setting is on
            ' and Origin is "Existing" or "Saved to Matter".
            Dim showModifyPrecedent As Boolean =
                    (oTalveRex.IsPrecedent AndAlso oTalveRex.ShowReasonForChange AndAlso oTalveRex.UpdateWarning) _
                    OrElse (Not oTalveRex.IsPrecedent AndAlso My.WordSettings.PromptForReasonOnDocumentSave AndAlso (oTalveRex.Origin = "Existing" OrElse oTalveRex.Origin = "Saved to Matter"))
            ' When no dialog is needed, the document is left untouched and the result is still
            ' Success.
            If showModifyPrecedent Then
                Dim uiApp As New ElriZa.Robin.Facade.UIApplicationFacadeService
                Dim input = New ElriZa.Robin.ModifyPrecedent.ModifyPrecedentInput With {
                    .WindowTitle = My.AutomationSettings.ApplicationName,
                    .AutomatedCloseInProgress = False,
                    .UpdateWarning = showModifyPrecedent,
                    .IsPrecedent = oTalveRex.IsPrecedent
                }

                Dim output = uiApp.ShowModifyPrecedentDialog(input)
                ' A dialog that returns Nothing gives Failure and leaves both change fields
                ' unchanged.
                If output Is Nothing Then
                    Return LEAPFunctionResult.Failure
                End If

                oTalveRex.PrecedentChangeFlag = output.PrecedentChangeFlag
                oTalveRex.PrecedentOrDocumentChangeReason = output.ChangeReason
            End If

            result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        ' On the normal path the enum goes through CInt and then into the String return type, so
        ' callers receive its numeric value as text.
        Return CInt(result)
    End Function

End Module

End Namespace
