Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Word drops or moves the bookmarks that touch a range when XML is inserted there. This records them
''' (name, start, end) when created, and PerformFix adds back any of them that is gone.
''' </summary>
Friend Class BookmarkFix
    Private ReadOnly m_oDocument As Word.Document
    Private ReadOnly m_oBookmarks As New List(Of Tuple(Of String, Integer, Integer))

    Public Sub New(ByVal oRange As Word.Range)
        m_oDocument = oRange.Document
        For Each oBookmark As Word.Bookmark In m_oDocument.Bookmarks
            If oBookmark.Start <= oRange.End AndAlso oBookmark.End >= oRange.Start Then
                m_oBookmarks.Add(Tuple.Create(oBookmark.Name, oBookmark.Start, oBookmark.End))
            End If
        Next
    End Sub

    Public Sub PerformFix()
        For Each oBookmark In m_oBookmarks
            If Not m_oDocument.Bookmarks.Exists(oBookmark.Item1) Then
                m_oDocument.Bookmarks.Add(oBookmark.Item1, m_oDocument.Range(oBookmark.Item2, oBookmark.Item3))
            End If
        Next
    End Sub
End Class
