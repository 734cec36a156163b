Imports ElriZa.Services.Utils
Imports Word = Microsoft.Office.Interop.Word

Partial Public Class Wordbill

    ''' <summary>
    ''' Makes sure the document holds the table style that marks Wordbill tables, adding it when missing.
    ''' </summary>
    Private Sub EnsureZendaLiotyleExists()
        For Each oStyle As Word.Style In m_oWordDocument.Styles
            If oStyle.NameLocal = LEAP_TABLE_STYLE Then Exit Sub
        Next
        m_oWordDocument.Styles.Add(LEAP_TABLE_STYLE, Word.WdStyleType.wdStyleTypeTable)
    End Sub

    ''' <summary>
    ''' Draws the RapidPay table (Id RapidPayTable: a label and the RapidPay reference) where the RapidPay
    ''' bookmark stands or, without one, at the end of the first section's first-page footer.
    ''' </summary>
    Private Function DrawRapidPayImage() As LEAPFunctionResult
        Dim oRange As Word.Range = Nothing

        ClearFirstPageFooter()
        If BookmarkExists(m_oWordDocument, BOOKMARK_NAME_RAPIDPAY) Then
            RapidPayBookmarkExistingRange = m_oWordDocument.Bookmarks(BOOKMARK_NAME_RAPIDPAY).Range
            oRange = RapidPayBookmarkExistingRange
        Else
            oRange = m_oWordDocument.Sections(1).Footers(Word.WdHeaderFooterIndex.wdHeaderFooterFirstPage).Range
            oRange.Start = oRange.End
        End If

        Dim oTable As Word.Table = oRange.Tables.Add(oRange, 1, 2)
        oTable.ID = TABLE_ID_RAPIDPAY
        oTable.Cell(1, 1).Range.Text = "RapidPay"
        oTable.Cell(1, 2).Range.Text = DataXML.<RapidPay_Ref>.Value
        oTable.Columns(1).SetWidth(ConvertCMtoPoints(3), Word.WdRulerStyle.wdAdjustSameWidth)

        RapidPayDrawnInFooter = True
        ResetFooterView()
        Return LEAPFunctionResult.Success
    End Function

    ''' <summary>
    ''' Marks the selection with the RapidPay bookmark (moved when it stands elsewhere), where
    ''' DrawRapidPayImage draws the table; bDraw draws it at once.
    ''' </summary>
    Public Sub AddRapidPayBookmark(ByVal bDraw As Boolean)
        Try
            Dim oRange As Word.Range = WordApplication.Selection.Range
            If oRange Is Nothing Then Exit Try
            If BookmarkExists(m_oWordDocument, BOOKMARK_NAME_RAPIDPAY) Then m_oWordDocument.Bookmarks(BOOKMARK_NAME_RAPIDPAY).Delete()
            m_oWordDocument.Bookmarks.Add(BOOKMARK_NAME_RAPIDPAY, oRange)
            If bDraw Then InsertRapidPay()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

End Class
