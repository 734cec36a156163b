' A Word user control for inserting an ASK field. The user picks or types a letters-only bookmark
' name, a prompt and a default answer. PerformAction checks these inputs and anchors the field at
' the current selection of the parent ucInsert's document. It creates the bookmark first when the
' name is new. It then locks the field only if the document is found through the GUID in its
' custom XML part. On success the inputs are cleared and LoadBookmarks refreshes the list so the
' new bookmark appears.
Imports ElriZa.Services.ContentControls
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.OfficeApplications.Word

Friend Class Word_ucInsertAsk

    Private _logger As ILogger
    ''' <summary>
    ''' Looked up from Parent on every access, so its WordDocument is whichever document the hosting
    ''' ucInsert currently holds.
    ''' </summary>
    Private ReadOnly Property ParentInsertField As ucInsert

        Get

            Return My.UserControls.UserControls.GetUserControlInsert(Parent)

        End Get

    End Property

    ''' <summary>
    ''' Tooltip and theme setup always run, but bookmarks are loaded only when a Word application
    ''' exists; any exception is logged and shown rather than rethrown.
    ''' </summary>
    Private Sub Word_ucInsertAsk_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        _logger = LoggerFactory.Create(NameOf(Word_ucInsertAsk))
        Dim toolTip1 As New ToolTip()

        Dim toolTipText_InsertAsk As String = My.Resources.ToolTipText_InsertAsk

        Try

            ThemeColor.SetPrimaryButtonColor(cmdInsert)

            toolTip1.AutoPopDelay = LEAP_TOOLTIP_DELAY
            toolTip1.ToolTipTitle = "Insert LEAP Ask"
            toolTip1.SetToolTip(lblHeader, toolTipText_InsertAsk)
            toolTip1.SetToolTip(pbHeader, toolTipText_InsertAsk)

            pbHeader.Image = My.Resources.Image_Ask

            'Faster creation of LEAP template in Word
            If IsNothing(Word.WordApplication) Then Exit Sub

            LoadBookmarks()

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

    End Sub

    ''' <summary>
    ''' Returns Success only when every check passes, the field is inserted and the owning document
    ''' is resolved; any early Exit Try leaves the result at Failure.
    ''' </summary>
    Friend Function PerformAction() As LEAPFunctionResult

        Dim TalveRexument As TalveRexument = Nothing
        Dim lCharCode As Integer
        Dim lCount As Integer
        Dim vRange As Object
        Dim oWordField As Microsoft.Office.Interop.Word.Field
        Dim oCustomPart As Microsoft.Office.Core.CustomXMLPart

        Dim performActionResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try

            If Trim(cmbBookmarks.Text) = String.Empty Then

                Global_mMiscellaneous.CallMessages(16)
                Exit Try

            End If

            If txtAnswer.Text = String.Empty Then

                Global_mMiscellaneous.CallMessages(18)
                Exit Try

            End If

            ' Each character must be an ASCII letter (codes 65-90 or 97-122), so "Client1" fails
            ' on '1' (code 49) and shows message 19.
            For lCount = 1 To Len(cmbBookmarks.Text)

                lCharCode = Asc(Mid(cmbBookmarks.Text, lCount, 1))

                If Not (lCharCode >= 65 And lCharCode <= 90 Or lCharCode >= 97 And lCharCode <= 122) Then

                    Global_mMiscellaneous.CallMessages(19)
                    Exit Try

                End If

            Next

            vRange = ParentInsertField.WordDocument.Range(ParentInsertField.WordDocument.Application.Selection.Start, ParentInsertField.WordDocument.Application.Selection.End)

            FieldInsertionRangeValidator.ValidateMergefieldInsertionRange(vRange)

            ' SelectedIndex -1 means the typed name matches no listed item, so a bookmark is
            ' created over the selection before the field is placed there.
            If cmbBookmarks.SelectedIndex = -1 Then ParentInsertField.WordDocument.Bookmarks.Add(cmbBookmarks.Text, vRange)

            ' With bookmark Client, prompt Enter name and answer Smith, the field code is Client,
            ' then the quoted prompt, then \d and the quoted answer.
            oWordField = ParentInsertField.WordDocument.Fields.Add(vRange, WordFieldTypes.wdFieldAsk, cmbBookmarks.Text & " " & txtPrompt.Text.EncloseInQuotes() & " \d " & txtAnswer.Text.EncloseInQuotes(), True)

            oCustomPart = WordCustomPart.LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(Word.ActiveDocument, "http://LEAPWordCustomPart.com")
            ' The LEAP_GUID element of the custom XML part identifies which collection entry owns
            ' the active document.
            TalveRexument = WordMiscellaneous.GetDocumentFromCollection(WordCustomPart.LEAPWordCustomPartTools.ReadElementValue(oCustomPart, "LEAP_GUID"))

            ' When no entry is found, the field stays inserted but unlocked and the result remains
            ' Failure.
            If TalveRexument IsNot Nothing Then

                TalveRexument.InvalidateDocumentFields()

                '25/05/2011
                'OOXML SCC fields/form controls are 'locked' so they cannot be edited by the user
                oWordField.Locked = True

                performActionResult = LEAPFunctionResult.Success

            End If

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

        vRange = Nothing

        ' Inputs are cleared and the list reloaded only after success, so a failed attempt keeps
        ' what the user typed.
        If performActionResult = LEAPFunctionResult.Success Then

            cmbBookmarks.Text = ""
            txtPrompt.Text = ""
            txtAnswer.Text = ""

            LoadBookmarks()

        End If

        _logger.Debug("InsertAsk PerformAction: " + performActionResult.ToString)
        Return performActionResult

    End Function

    Private Sub cmbBookmarks_TextChanged(sender As Object, e As EventArgs) Handles cmbBookmarks.TextChanged

        With cmbBookmarks

            ' Spaces are stripped as they are typed. The caret moves back one place to stay after
            ' the removed character; if that position is invalid, the error is only logged.
            If InStr(.Text, " ") > 0 Then

                'If you enter 1 word... pressing space bar between words does not return cursor to end of text
                Dim selectionStart As Integer = .SelectionStart
                .Text = Replace(cmbBookmarks.Text, " ", "")
                Try

                    .SelectionStart = selectionStart - 1

                Catch ex As Exception

                    _logger.Error(ex, Nothing)

                End Try

            End If

        End With

    End Sub

    Private Sub cmdInsert_Click(sender As Object, e As EventArgs) Handles cmdInsert.Click

        PerformAction()

    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch, skipping ENCLOSURES and BODY in any letter case; setting
    ''' Sorted after adding orders the names alphabetically.
    ''' </summary>
    Public Sub LoadBookmarks()

        cmbBookmarks.Items.Clear()

        For Each bkmk As Object In ParentInsertField.WordDocument.Bookmarks

            '19/12/2013 EncloseX Bookmarks must be excluded
            If bkmk.Name.ToString.ToUpper <> "ENCLOSURES" And bkmk.Name.ToString.ToUpper <> "BODY" Then

                '02/07/2012 ---Bookmark.Name is a property that has a get but no set
                '                   Bug Fixed above by adding '.ToString'
                cmbBookmarks.Items.Add(bkmk.Name)

            End If

        Next

        cmbBookmarks.Sorted = True

    End Sub

End Class
