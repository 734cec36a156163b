Imports Aspose.Words
Imports Aspose.Words.Tables
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace RapidPayTools

    ''' <summary>
    ''' Loads the Word file at the given path, puts the decoded table in place of the old bookmarked
    ''' table, in place of the placeholder table, or in the first-page footer, and saves it back
    ''' over the same path. Each step logs and shows its own errors instead of throwing, so those
    ''' errors do not reach the catch blocks in InsertHTMLReference.
    ''' </summary>
    Public Class RapidPayHelper

        Implements IRapidPayHelper

        ' NOTE: there can be a problem with non alphanumeric characters for fonts in processing the string. https://www.aspose.com/docs/display/wordsnet/Inserting+HTML+Content.


        ' The bookmark name that was used in prior versions of LEAP to store the rapid pay table
        Private Const OLD_RAPIDPAY_BOOKMARK As String = "RapidPayBookmark"

        ' The bookmark name that will be used in future versions of LEAP to locate where to insert the html
        Private Const NEW_PLACEHOLDER_BOOKMARK As String = "RapidpayPlaceholder"


        Private Const RAPIDPAY_CELL_IDENTIFIER As String = "177554c9-723a-43db-b45b-c37aa58c1b55"

        ''' <summary>
        ''' These three are set by each InsertHTMLReference call and read by the helpers in place of
        ''' parameters, so one instance works on one document at a time.
        ''' </summary>
        Private Property CurrentDocumentPath As String = String.Empty

        Private Property DataToInject As String = String.Empty

        Private Property Document As Document = Nothing

        Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of RapidPayHelper)()


        Public Sub New()

            ' Runs for every new instance. It is not inside a Try, so a licensing failure is
            ' raised out of the constructor.
            RegisterAspose()

        End Sub


        ''' <summary>
        ''' Called by script. Converts html to word
        ''' </summary>
        ''' <param name="documentPath"></param>
        ''' <param name="base64Data"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function InsertHTMLReference(ByVal documentPath As String, ByVal base64Data As String) As LEAPFunctionResult Implements IRapidPayHelper.InsertHTMLReference

            ' Stays Failure unless the document has been saved.
            Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure

            Try

                ' Both inputs are checked before the file is opened. ArgumentNullException derives
                ' from ArgumentException, so these go to the expected-error handler below.
                If String.IsNullOrEmpty(base64Data) Then
                    Throw New ArgumentNullException("RPHelper - No HTML data provided", "base64Data")
                End If

                If String.IsNullOrEmpty(documentPath) Then
                    Throw New ArgumentNullException("RPHelper - No document path provided", "documentPath")
                End If

                ' A malformed Base64 string is reported inside PrepareHTMLData, which then returns
                ' an empty string. The document is then left as it is and Failure returned.
                DataToInject = PrepareHTMLData(base64Data)
                If String.IsNullOrEmpty(DataToInject) Then Return result
                CurrentDocumentPath = documentPath

                Document = New Document(documentPath)

                ' The old bookmark takes priority. This path saves and returns early, so a
                ' document with both bookmarks never reaches the placeholder path in this call.
                If (OldBookmarkExists()) Then
                    UpgradeOldReference()
                    Document.Save(documentPath)
                    Return LEAPFunctionResult.Success
                End If

                If (PlaceholderExists()) Then
                    InsertHTMLAtPlaceholder()
                Else
                    InsertHTMLInFirstPageFooter()
                End If

                Document.Save(documentPath)
                result = LEAPFunctionResult.Success

            Catch ex As ArgumentException

                _logger.Error(ex)
                ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Concerts base 64 html string to plain text
        ''' </summary>
        ''' <param name="base64Data"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function PrepareHTMLData(ByVal base64Data As String) As String

            Dim result As String = String.Empty
            Dim processed As String = String.Empty

            Try

                ' FormatException on input that is not valid Base64 is caught below and leaves the
                ' result empty.
                Dim binaryData As Byte() = Convert.FromBase64String(base64Data)
                result = System.Text.Encoding.UTF8.GetString(binaryData)
                ' Ordinal and case-sensitive, applied to every "</table>". "</TABLE>" is not
                ' matched, and a payload with two tables gets the appended content twice. The
                ' table lookups below match on the last row's text starting with
                ' RapidpayTableRowId, so the appended content is expected to supply that last row.
                result = result.Replace("</table>", My.Resources.RapidpayHTMLRowToAppend)

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return result

        End Function


        ''' <summary>
        ''' Updates prior version of word templates to new format
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub UpgradeOldReference()

            Dim location As Paragraph = Nothing

            Try

                ' Nothing means the bookmark is not inside an attached table. The table then goes
                ' to the footer instead.
                location = DeleteOldBookmarkedTable()
                If Not location Is Nothing Then
                    InsertHTMLAt(location)
                Else
                    InsertHTMLInFirstPageFooter()
                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try


        End Sub


        ''' <summary>
        ''' Deletes the table identified in the old word template
        ''' </summary>
        ''' <returns>Returns the first paragraph where the table started</returns>
        ''' <remarks></remarks>
        Private Function DeleteOldBookmarkedTable() As Paragraph

            Dim oldTable As Table = Nothing
            Dim location As Paragraph = Nothing
            Dim builder As Aspose.Words.DocumentBuilder

            Try

                builder = New Aspose.Words.DocumentBuilder(Document)
                oldTable = GetOldRapidPayTableUsingBookmark()

                If Not oldTable Is Nothing AndAlso Not oldTable.ParentNode Is Nothing Then

                    ' An empty paragraph is added before the table is removed, so the insertion
                    ' point still exists once the table is gone.
                    location = New Paragraph(Document)
                    oldTable.ParentNode.InsertBefore(location, oldTable)
                    oldTable.Remove()

                End If

                ' Removing the bookmark, whether or not a table was found, keeps the next call
                ' from taking the upgrade path again.
                If OldBookmarkExists() Then
                    Document.Range.Bookmarks.Remove(OLD_RAPIDPAY_BOOKMARK)
                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return location

        End Function

        ''' <summary>
        ''' Inserts the html at the currect cursor position
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertHTML(ByVal builder As Aspose.Words.DocumentBuilder, Optional inFooter As Boolean = False)

            Try


                ' Insert html after current paragraph. It is a good idea to add an empty paragraph at the very end in order to
                ' avoid the appearence in the document of borders of the next element
                builder.InsertParagraph()

                ' False means the HTML keeps its own formatting instead of taking the builder's
                ' current formatting.
                builder.InsertHtml(DataToInject, False)

                builder.InsertParagraph()

                ' Footer content is skipped. This acts on the first matching table
                ' GetNewRapidPayTable finds, not on a reference to the table just inserted.
                If Not inFooter Then StopTableBreakingAcrossPages()

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

        End Sub

        ''' <summary>
        ''' Inserts html in the document at the location specified with the parameter
        ''' </summary>
        ''' <param name="location"></param>
        ''' <remarks></remarks>
        Private Sub InsertHTMLAt(ByVal location As Paragraph)

            Try

                Dim builder As New Aspose.Words.DocumentBuilder(Document)
                ' Puts the cursor in the empty anchor paragraph left where the removed table
                ' stood.
                builder.MoveTo(location)
                InsertHTML(builder)

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

        End Sub

        ''' <summary>
        ''' Updates word document to new format, removing place holder table, and inserting the table at the placeholder location.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertHTMLAtPlaceholder()

            Dim location As Paragraph = Nothing

            Try

                location = DeletePlaceholderTable()
                If Not location Is Nothing Then
                    InsertHTMLAt(location)
                Else
                    InsertHTMLInFirstPageFooter()
                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try


        End Sub

        ''' <summary>
        ''' Deletes the table where the new bookmark was bound
        ''' Returns the first paragraph where the table was located
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function DeletePlaceholderTable() As Paragraph

            Dim placeholderTable As Table = Nothing
            Dim location As Paragraph = Nothing

            Try

                placeholderTable = GetPlaceholderTable()

                ' A detached table cannot be replaced in place, so Nothing is returned and the
                ' caller falls back to the footer.
                If Not placeholderTable Is Nothing AndAlso Not placeholderTable.ParentNode Is Nothing Then

                    location = New Paragraph(Document)
                    placeholderTable.ParentNode.InsertBefore(location, placeholderTable)
                    placeholderTable.Remove()

                End If

                ' Removed so that a later call finds no placeholder and goes to the footer. There,
                ' the earlier table is found by its row id and replaced.
                If PlaceholderExists() Then
                    Document.Range.Bookmarks.Remove(NEW_PLACEHOLDER_BOOKMARK)
                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return location

        End Function

        ''' <summary>
        ''' Returns the parent table where the placeholder bookmark is bound
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetPlaceholderTable() As Table

            Dim placeholderTable As Table = Nothing
            Dim bookmark As Bookmark = Nothing

            Try

                bookmark = Document.Range.Bookmarks(NEW_PLACEHOLDER_BOOKMARK)

                If Not bookmark Is Nothing Then
                    ' GetAncestor returns Nothing when the bookmark start is not inside a table.
                    placeholderTable = bookmark.BookmarkStart.GetAncestor(NodeType.Table)
                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return placeholderTable

        End Function


        ''' <summary>
        ''' Inserts the html in the document's footer
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertHTMLInFirstPageFooter()

            Dim builder As Aspose.Words.DocumentBuilder = Nothing
            Dim oldRapidPayTable As Table

            Try

                ' Any table already in the first-page footer is removed first, so repeated calls
                ' replace it instead of stacking copies.
                oldRapidPayTable = GetNewRapidpayTableInFooter()
                If Not oldRapidPayTable Is Nothing Then oldRapidPayTable.Remove()
                builder = New Aspose.Words.DocumentBuilder(Document)
                builder.MoveToHeaderFooter(HeaderFooterType.FooterFirst)
                InsertHTML(builder, True)

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

        End Sub

        ''' <summary>
        ''' Returns the parent table from the old rapid pay format where the bookmark was bounds
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetOldRapidPayTableUsingBookmark() As Table

            Dim rapidPayTable As Table = Nothing
            Dim bookmark As Bookmark = Nothing

            Try

                bookmark = Document.Range.Bookmarks(OLD_RAPIDPAY_BOOKMARK)

                If Not bookmark Is Nothing Then
                    rapidPayTable = bookmark.BookmarkStart.GetAncestor(NodeType.Table)
                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return rapidPayTable

        End Function

        ''' <summary>
        ''' Checks if bookmark is in document
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function OldBookmarkExists() As Boolean

            ' If an exception is caught, the function ends without a Return and gives the Boolean
            ' default, False.
            Try

                If Not Document.Range.Bookmarks(OLD_RAPIDPAY_BOOKMARK) Is Nothing Then
                    Return True
                End If

                Return False

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

        End Function

        ''' <summary>
        ''' Checks for the existence of the new place holder bookmark in the user's document
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function PlaceholderExists()

            Try

                If Not Document.Range.Bookmarks(NEW_PLACEHOLDER_BOOKMARK) Is Nothing Then
                    Return True
                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return False

        End Function

        ''' <summary>
        ''' Setups the global license file to avoid evaluation fullstop in document
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub RegisterAspose()

            Dim safeLicense As New License()

            ' If this code is needed, it must be run at app startup so that it applies to all code in the application 
            ' Aspose will use a Total license if this code is run
            safeLicense.SetLicense("Aspose.Total.lic")

        End Sub

        ''' <summary>
        ''' Called when the user is using an older version of word docs. 
        ''' Returns the parent table of the rapid pay table in the word footer
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetNewRapidpayTableInFooter() As Table

            Dim primaryBookmark As Row = Nothing
            Dim table As Table = Nothing

            Try

                If Not Document Is Nothing Then

                    Dim builder As New Aspose.Words.DocumentBuilder(Document)
                    builder.MoveToHeaderFooter(HeaderFooterType.FooterFirst)
                    Dim footerStory = builder.CurrentStory

                    ' Scans every table in the first-page footer with no early exit, so the last
                    ' match wins. Only that one is removed by the caller.
                    For Each foundTable As Table In footerStory.GetChildNodes(NodeType.Table, True)

                        If Not foundTable.Rows Is Nothing Then

                            primaryBookmark = foundTable.LastRow

                            ' Row text starts with the first cell's text. StartsWith(String)
                            ' compares case-sensitively using the current culture.
                            If Not primaryBookmark Is Nothing AndAlso primaryBookmark.GetText().StartsWith(My.Resources.RapidpayTableRowId) Then
                                table = foundTable
                            End If

                        End If

                    Next

                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return table

        End Function

        ''' <summary>
        ''' Return the rapid pay table for the revised word template format
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetNewRapidPayTable() As Table

            Dim primaryBookmark As Row = Nothing

            Try

                If Not Document Is Nothing Then

                    ' The deep search covers every section's body, headers and footers. The first
                    ' match in node order is returned.
                    For Each foundTable As Table In Document.GetChildNodes(NodeType.Table, True)

                        If Not foundTable.Rows Is Nothing Then

                            primaryBookmark = foundTable.LastRow

                            If Not primaryBookmark Is Nothing AndAlso primaryBookmark.GetText().StartsWith(My.Resources.RapidpayTableRowId) Then
                                Return foundTable
                            End If

                        End If

                    Next

                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Sets the html inserted in the word document to not break across pages
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub StopTableBreakingAcrossPages()

            Dim ryanTable As Table = Nothing

            Try

                ryanTable = GetNewRapidPayTable()

                If Not ryanTable Is Nothing Then

                    For Each cell As Cell In ryanTable.GetChildNodes(NodeType.Cell, True)

                        For Each paragraph As Paragraph In cell.Paragraphs

                            ' Every paragraph gets keep-with-next except the end-of-cell
                            ' paragraphs of the last row, so rows stay together without tying the
                            ' table to the following text. In a 3-row table with one paragraph per
                            ' cell, rows 1 and 2 are set and row 3 is left unchanged.
                            If Not cell.ParentRow.IsLastRow OrElse Not paragraph.IsEndOfCell Then
                                paragraph.ParagraphFormat.KeepWithNext = True
                            End If

                        Next

                    Next

                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

        End Sub


    End Class

End Namespace
