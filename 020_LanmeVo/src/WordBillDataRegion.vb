' Manages one bookmarked region of a Word bill document. The bookmark name identifies the region
' and also fixes its type. InsertRegionDocument is the main path: it saves the current tables'
' formatting, clears the region through Reset, builds one WordBillTable per XML record in
' SectionData, inserts each table after the previous one, and re-bookmarks the whole span. Every
' step finds the region through GetRange, so the bookmark must survive each edit. The user's
' cursor offset is captured before the rebuild and restored afterwards.
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports System.Linq
Imports ElriZa.Services.Logging
Imports System.Xml.Linq
Imports ElriZa.Services.Utils

Partial Public Class WordBillDataRegion
#Region "Member Variables"
    ''' <summary>
    ''' Set only by the constructor; it is both the Word bookmark name and the key that selects
    ''' Type.
    ''' </summary>
    Private m_sBookmarkName As String = ""
    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of WordBillDataRegion).AddApplicationName("LWB")
#End Region

#Region "Properties"
    Friend ReadOnly Property BookmarkName() As String
        Get
            Return m_sBookmarkName
        End Get
    End Property

    ''' <summary>
    ''' Stored as a plain character offset rather than a Range object, so restoring selects whatever
    ''' sits at that offset after the rebuild.
    ''' </summary>
    Private Property CursorPosition As Long

    Public ReadOnly Property IsInDocument() As Boolean
        Get
            Return BookmarkExists(ParentWordbill.WordDocument, Me.BookmarkName)
        End Get
    End Property

    Friend Property ParentWordbill() As Wordbill

    Public Property SectionData() As System.Collections.Generic.IEnumerable(Of System.Xml.Linq.XElement)

    ''' <summary>
    ''' Replaced by a new list on each insert; SaveTablesFormatting matches Word tables against this
    ''' list by Id.
    ''' </summary>
    Friend Property Tables As New List(Of WordBillTable)
    Friend Property Type() As WordbillDataRegionType = WordbillDataRegionType.Unkown
#End Region

#Region "Class Methods"

    ''' <summary>
    ''' Any bookmark name other than the three recognised ones leaves Type at its Unkown default.
    ''' </summary>
    Public Sub New(ByVal oWordbill As Wordbill, ByVal sBookmarkName As String)
        Me.m_sBookmarkName = sBookmarkName
        Me.ParentWordbill = oWordbill
        Select Case Me.BookmarkName
            Case "LEAPWordbillFeeSummary"
                Me.Type = WordbillDataRegionType.FeeSummary
            Case "LEAPWordbillSectionSummary"
                Me.Type = WordbillDataRegionType.SectionSummary
            Case "LEAPWordbillData"
                Me.Type = WordbillDataRegionType.InvoiceDisplayItems
        End Select
    End Sub

    Private Sub CursorPositonCapture()
        CursorPosition = ParentWordbill.WordApplication.Selection.Range.Start
    End Sub

    ''' <summary>
    ''' A failure to select is only logged at debug level, so restoring the cursor never throws out
    ''' of the Finally block in InsertRegionDocument.
    ''' </summary>
    Private Sub CursorPositonRestore()
        Try
            Dim oRange As Global.Microsoft.Office.Interop.Word.Range = ParentWordbill.WordDocument.Range(Start:=CursorPosition, End:=CursorPosition)
            oRange.[Select]()
        Catch ex As Exception
            _logger.Debug(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' When the region's range also covers one of the other two region bookmarks, the start moves
    ''' to that bookmark's end, so the delete in Reset cannot remove a neighbouring region's
    ''' content. Other bookmark names are ignored, and the change reaches the caller's Range object.
    ''' </summary>
    Private Sub EnsureRangeIsValid(ByRef oRange As Word.Range)
        Try
            For Each oBookmark As Bookmark In oRange.Bookmarks
                If oBookmark.Name = "LEAPWordbillFeeSummary" Or
                    oBookmark.Name = "LEAPWordbillSectionSummary" Or
                    oBookmark.Name = "LEAPWordbillData" Then
                    If oBookmark.Name <> Me.BookmarkName Then
                        oRange.Start = oBookmark.Range.End
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty region skips the delete but still has its bookmark re-added. Adding a bookmark
    ''' under an existing name redefines it, so the name spans the collapsed range and GetRange
    ''' keeps finding the region. If the bookmark is missing, the method returns before disposing
    ''' Tables.
    ''' </summary>
    Private Sub Reset()
        Dim oRange As Word.Range = Nothing
        Try
            oRange = Me.GetRange
            If IsNothing(oRange) Then Exit Sub
            If (oRange.Start = oRange.End) Then
            Else
                EnsureRangeIsValid(oRange)
                'Delete all content within this range
                oRange.Delete(System.Reflection.Missing.Value, System.Reflection.Missing.Value)
            End If
            oRange.Bookmarks.Add(Me.BookmarkName, Range:=oRange)
            Me.ParentWordbill.WordApplication.ScreenRefresh()
            'Dispose the current tables objects for this region. 
            For Each oTable In Me.Tables
                oTable.Dispose()
            Next
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        End Try
    End Sub

    Public Sub InsertRegionDocument(bSaveTableFormatting As Boolean)
        Dim oRange As Word.Range = Nothing
        Dim lEndOfLastTable As Long = 0
        Try
            CursorPositonCapture()
            ' Returning here still runs the Finally block, so the cursor is restored even though
            ' nothing changed.
            If IsNothing(Me.SectionData) Then Exit Sub
            ' This must run before Reset deletes the region's tables and before Tables is replaced
            ' below, because it matches the Word tables against the current list by Id.
            If bSaveTableFormatting Then Me.SaveTablesFormatting()
            Me.Reset()
            ' On the record collection, the XML attribute axis reads Include from the first record
            ' that carries it. A missing or empty value means include; any value other than "1"
            ' leaves the region empty after Reset.
            If Not String.IsNullOrEmpty(Me.SectionData.@Include) Then
                If Me.SectionData.@Include <> "1" Then
                    _logger.Debug("We aren't including this section")
                    Exit Sub
                End If
            End If

            oRange = Me.GetRange
            If IsNothing(oRange) Then Exit Sub
            ' Despite its name, this keeps the start of the region, so the final bookmark can span
            ' from the first table to the end of the last one.
            lEndOfLastTable = oRange.Start
            Me.Tables = New List(Of WordBillTable)

            For Each oChildRecord As XElement In Me.SectionData
                Dim oTable As New WordBillTable(Me, oChildRecord)
                oTable.InsertIntoDocument(oRange)
                Me.Tables.Add(oTable)
                ' Collapsing the range to its end makes the next table insert after the one just
                ' added; for example, tables ending at 120 and 260 put the third at 260.
                oRange.Start = oRange.End
            Next
            ' Re-adding redefines the bookmark over every inserted table, so a later GetRange,
            ' Reset or SaveTablesFormatting covers all of them.
            Me.ParentWordbill.WordDocument.Bookmarks.Add(Me.BookmarkName, Me.ParentWordbill.WordDocument.Range(Start:=lEndOfLastTable, End:=oRange.End))
            Dim rngText As Range = Me.ParentWordbill.WordDocument.Range(Start:=lEndOfLastTable, End:=oRange.End)
            My.Debug.Debug.SaveRangeXML(rngText, Me.BookmarkName)
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        Finally
            Me.CursorPositonRestore()
        End Try
    End Sub

    ''' <summary>
    ''' The range of the region's bookmark, or Nothing when the document has no such bookmark.
    ''' </summary>
    Friend Function GetRange() As Word.Range
        If Not BookmarkExists(ParentWordbill.WordDocument, Me.BookmarkName) Then Return Nothing
        Return ParentWordbill.WordDocument.Bookmarks(Me.BookmarkName).Range
    End Function

    ''' <summary>
    ''' Errors here are logged and shown to the user but not rethrown, so a failure to save
    ''' formatting does not stop InsertRegionDocument from rebuilding the region.
    ''' </summary>
    Public Sub SaveTablesFormatting()
        'Store any modifications to the data
        Dim oRange As Word.Range = Nothing
        Try
            ' Before any insert there are no WordBillTable objects to match, so there is nothing
            ' to save.
            If Me.Tables.Count = 0 Then Exit Sub
            oRange = Me.GetRange
            If IsNothing(oRange) Then Exit Sub
            If oRange.Tables.Count = 0 Then Exit Sub

            For Each oTable As Word.Table In oRange.Tables
                If IsWordBillTable(oTable) Then
                    Dim oWBTable As WordBillTable
                    Dim sID As String = mCommon.ReturnTableID(oTable)
                    oWBTable = (From oRecord In Me.Tables Where oRecord.Id = sID).FirstOrDefault
                    If Not IsNothing(oWBTable) Then
                        'We MUST use the Id's on this rather than the word table names
                        'Due to the ListTitle getting modified in some cases
                        'The word tables still keep the original id after the list title change
                        oWBTable.FormattingSave()
                    End If
                End If
            Next

            ' In precedent modify mode each matched table's FormattingSave still runs, but
            ' SaveData is skipped.
            If Me.ParentWordbill.ModifyingPrecedent Then
                _logger.Debug("Not saving the table formatting to disk as we are in precedent modify mode")
                Exit Sub
            End If
            Me.ParentWordbill.SaveData()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

#End Region

End Class
