Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.OfficeApplications.Word.Word
Imports ElriZa.Services.ContentControls
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

''' <summary>
''' User control for inserting the Ask Result into a Word document.
''' </summary>
Friend Class Word_ucInsertAskResult

    Private _logger As ILogger
    
    Private ReadOnly Property ParentInsertField() As ucInsert
        Get
            ' Resolved from Parent on every access, so it can be Nothing before the control is
            ' hosted.
            Return My.UserControls.UserControls.GetUserControlInsert(Parent)
        End Get
    End Property

    ''' <summary>
    ''' Inserts a REF field for the selected bookmark at the current selection.
    ''' </summary>
    ''' <remarks> This function is only used for the Ask Result task pane control. </remarks>
    Friend Function PerformAction() As LEAPFunctionResult
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim selected As Object

        Try

            ' Make sure only 1 bookmark is selected.
            If lvBookmarks.SelectedItems.Count <> 1 Then
                MsgBox("Please select 1 bookmark.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                GoTo Cleanup
            End If

            ' Get current insertion point (should be highlighted merge field).
            selected = WordApplication.Selection.Range

            ' Check to ensure the selection is an allowed location for inserting a merge field
            ElriZa.Services.ContentControls.FieldInsertionRangeValidator.ValidateMergefieldInsertionRange(selected)

            ' '************************** Insert fields using our Universal Insert UI **********************

            ParentInsertField.WordDocument.Fields.Add(selected, WordFieldTypes.wdFieldEmpty, "REF " & lvBookmarks.SelectedItems(0).Text.EncloseInQuotes, False)
            result = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

' Both the early exit and the exception path land here, so the result stays Failure unless
' Fields.Add returned normally. Result and result are the same variable.
Cleanup:
        selected = Nothing
        ' _logger is only assigned in Load, so this method relies on Load having run first.
        _logger.Debug("InsertAskResult PerformAction: " & Result.ToString)
        Return Result

    End Function

    Private Sub Word_ucInsertAskResult_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        _logger = LoggerFactory.Create("Word_ucInsertAskResult")

        Dim tt As New ToolTip
        AddHandler Me.Disposed, Sub() tt.Dispose()
        Dim ttinfo As String = My.Resources.ToolTipText_InsertAskResult

        Try
            ThemeColor.SetPrimaryButtonColor(cmdInsert)

            ' 20000 ms keeps the tooltip visible for 20 seconds.
            tt.AutoPopDelay = LEAP_TOOLTIP_DELAY
            tt.ToolTipTitle = "Format LEAP Ask Result"
            tt.SetToolTip(lblHeader, ttinfo)
            tt.SetToolTip(pbHeader, ttinfo)

            pbHeader.Image = My.Resources.Image_Ask

            If IsNothing(ParentInsertField) Then Exit Sub
            If IsNothing(ParentInsertField.WordDocument) Then Exit Sub

            LoadBookmarks()

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' Callers must ensure ParentInsertField and its WordDocument are not Nothing, as Load checks.
    ''' </summary>
    Public Sub LoadBookmarks()

        ' Clearing first keeps repeated calls from duplicating entries.
        lvBookmarks.Items.Clear()

        For Each b As Object In ParentInsertField.WordDocument.Bookmarks
            ' ToUpper makes the exclusion case-insensitive, so "Body" and "body" are both left
            ' out.
            If b.Name.ToString.ToUpper <> "ENCLOSURES" And b.Name.ToString.ToUpper <> "BODY" Then

                lvBookmarks.Items.Add(b.Name)

            End If
        Next

        ' Sort in alphabetical order
        With lvBookmarks
            ' With Sorting set, items added later are also kept in ascending order by name.
            .Sorting = SortOrder.Ascending
            .Sort()
        End With

    End Sub

    Private Sub lvBookmarks_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvBookmarks.MouseDoubleClick

        PerformAction()

    End Sub

    Private Sub cmdInsert_Click(sender As Object, e As EventArgs) Handles cmdInsert.Click

        PerformAction()

    End Sub

End Class
