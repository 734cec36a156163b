' Sets up the Outlook mail item behind a PelvaVik and manages the reference tag and Word
' mail-merge content in its body. CreateMailItem removes any draft matching the XML's document
' GUID and makes a fresh item, either from a template file or blank. Initialise then attaches a
' MAPI property accessor and converts older identifiers. InsertAutoroutingTagToBody and
' RemoveEmailRoutingTag build the tag from the same firm, matter and origin GUIDs, so removal only
' finds a tag whose GUIDs still match. Merge and InsertField act on the Word document returned by
' GetWordDocumentObject and release it when they finish.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Logging
Imports BrilaTro.Services
Imports ElriZa.Services.Dependency
Imports ElriZa.Robin

Partial Public Class PelvaVik
    Implements IDisposable, IMatterContactsOutlookItem

#Region "Member Variables"

#End Region

#Region "Public Properties"


#End Region

#Region "Private Functions / Subs"

    ''' <summary>
    ''' Returns Failure without touching Word when there is no merge file, the file is missing, or
    ''' the item is not HTML (BodyFormat 2); wraps any thrown error in BrilaTroException.
    ''' </summary>
    Private Function Merge() As LEAPFunctionResult
        Dim oWordDocument As Object = Nothing
        Merge = LEAPFunctionResult.Failure
        Try
            If IsNothing(Me.MergeFilePath) Then
                _logger.Debug("Merge File Path is nothing")
                Exit Function
            End If

            If MergeFilePath.Exists = False Then
                _logger.Debug("Merge file not found (" & MergeFilePath.FullName & ")")
                Exit Function
            End If

            If Me.MailItem.BodyFormat <> 2 Then
                ' Outlook constant for HTML view
                _logger.Debug(My.Resources.Resources.MessageEmailMergeIncorrectFormat)
                Exit Function
            End If

            oWordDocument = GetWordDocumentObject()

            ' Document variables are updated before the data source is attached, so the merge sees
            ' the current matter's values.
            BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.UpdateJSDocumentVariables(oWordDocument, Me.MatterGUID)

            ' The document is made a merge main document only long enough to open the data source,
            ' then set back to wdNotAMergeDocument, so the merged fields stay in a normal email
            ' body.
            oWordDocument.MailMerge.MainDocumentType = 0
            oWordDocument.MailMerge.OpenDataSource(Name:=MergeFilePath.FullName, Format:=4, _
                  LinkToSource:=False, AddToRecentFiles:=False)
            oWordDocument.MailMerge.ViewMailMergeFieldCodes = False
            oWordDocument.MailMerge.MainDocumentType = -1 ' wdNotAMergeDocument
            Return LEAPFunctionResult.Success
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            ' Runs on success, early exit and exception alike, so the COM reference to the Word
            ' document is always released.
            If Not IsNothing(oWordDocument) Then
                ElriZa.Services.Utils.ComObjects.Release(oWordDocument)
                oWordDocument = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replaces any existing reference tag with one built from the current GUIDs, so calling it
    ''' repeatedly leaves exactly one tag.
    ''' </summary>
    Private Sub InsertAutoroutingTagToBody(ByVal mailItem As Object)
        Dim nSearchPos As Integer = 1
        Dim nInsertPos As Integer
        Dim sTag As String
        Dim sRemoveRegEx As String

        ' Matches any earlier tag whatever its GUID values, because each segment is [^|]* and the
        ' pipes are escaped; whitespace around the tag's text is allowed.
        sRemoveRegEx = "LEAP Email Reference\s*\" & "|F:[^|]*" & "\" & "|M:[^|]*" & "\" & "|O:[^|]*" & "\" & "|\s*" & "\(Please do not delete\)"

        Dim lngBodyFormat As Integer ' olFormatUnspecified = 0, olFormatPlain = 1, olFormatHTML = 2, olFormatRichText = 3
        lngBodyFormat = mailItem.BodyFormat

        ' Called before the tag is formatted, because the tag embeds OriginDocumentGUID.
        BrilaTro.OfficeApplications.Outlook.Outlook.SetOriginGuid(Me, True)
        sTag = String.Format("LEAP Email Reference |F:{0}|M:{1}|O:{2}| (Please do not delete)", My.AutomationSettings.FirmGUID.ToString, Me.MatterGUID.ToString, Me.OriginDocumentGUID.ToString)

        Dim regA As New System.Text.RegularExpressions.Regex(sRemoveRegEx, RegexOptions.IgnoreCase)      ' use to remove old tag

        Dim sHtmlBody As String
        sHtmlBody = mailItem.HTMLBody

        sHtmlBody = regA.Replace(sHtmlBody, String.Empty)
        ' Searching an uppercased copy makes "</body>" in any case match; the position is still
        ' valid in the original because case changes keep the length. For
        ' "<html><body>Hi</body></html>" this gives 15, so the tag goes between "Hi" and
        ' "</body>".
        nInsertPos = InStr(nSearchPos, UCase(sHtmlBody), "</BODY>")

        If lngBodyFormat = 2 Then ' olFormatHTML
            If nInsertPos > 0 Then
                mailItem.HTMLBody = Left(sHtmlBody, nInsertPos - 1) & "<P><FONT SIZE='1'>" & sTag & "</FONT></P>" & Mid(sHtmlBody, nInsertPos)
            Else
                mailItem.HTMLBody = sHtmlBody & "<P><FONT SIZE='1'>" & sTag & "</FONT></P>"
            End If
        Else
            ' olFormatUnspecified = 0, olFormatPlain = 1, olFormatRichText = 3
            Dim bodyText As String
            ' The cleaned HTML from above is not written back on this path; only Body is
            ' rewritten.
            bodyText = mailItem.Body

            ' Will not have an end tag required.
            bodyText = regA.Replace(bodyText, String.Empty)

            mailItem.Body = bodyText & vbCrLf & sTag
        End If

    End Sub

    ''' <summary>
    ''' Adds a mail-merge field named sFieldName at the current Word selection, which is taken from
    ''' the document's Application, not from a range within this document.
    ''' </summary>
    Private Function InsertField(ByVal sFieldName As String) As LEAPFunctionResult
        Dim oWordDocument As Object = Nothing
        Dim oRange As Object = Nothing

        InsertField = LEAPFunctionResult.Failure
        Try
            oWordDocument = GetWordDocumentObject()
            oRange = oWordDocument.Application.Selection.Range
            oWordDocument.MailMerge.Fields.Add(oRange, sFieldName)
            Return LEAPFunctionResult.Success
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            ' Both COM references are released even if adding the field throws.
            If Not IsNothing(oWordDocument) Then
                ElriZa.Services.Utils.ComObjects.Release(oWordDocument)
                oWordDocument = Nothing
            End If
            If Not IsNothing(oRange) Then
                ElriZa.Services.Utils.ComObjects.Release(oRange)
                oRange = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Strips the tag for the current firm, matter and origin GUIDs through the LEAPRedemption
    ''' wrapper objects; errors are logged and shown to the user, not rethrown.
    ''' </summary>
    Private Sub RemoveEmailRoutingTag()
        Dim oLEAPUtils As Object = Nothing
        Dim oSafeMailItem As Object = Nothing

        Try
            oLEAPUtils = CreateObject("LEAPRedemption.LEAPMAPIUtils")
            oSafeMailItem = CreateObject("LEAPRedemption.LEAPSafeMailItem")
            ' Wrapping MailItem lets the body and format be read through the safe item.
            oSafeMailItem.Item = Me.MailItem

            Dim nSearchPos As Integer = 1
            Dim sTag As String

            'UCased as of June 2015
            Dim iLEAPToOutlook As Integer
            iLEAPToOutlook = InStr(nSearchPos, UCase(oSafeMailItem.HTMLBody), "</BODY>")
            Dim lngBodyFormat As PelvaVikFormat ' olFormatUnspecified = 0, olFormatPlain = 1, olFormatHTML = 2, olFormatRichText = 3
            lngBodyFormat = oSafeMailItem.BodyFormat

            sTag = "LEAP Email Reference |F:{0}|M:{1}|O:{2}| (Please do not delete)"
            sTag = String.Format(sTag, My.AutomationSettings.FirmGUID, Me.MatterGUID.ToString, OriginDocumentGUID)

            If lngBodyFormat = PelvaVikFormat.FormatHTML Then
                ' If the item is HTML but HTMLBody is missing while the plain body still holds the
                ' tag, the item is saved before HTMLBody is read again.
                If IsNothing(oSafeMailItem.HTMLBody) AndAlso Not IsNothing(oSafeMailItem.Body) AndAlso oSafeMailItem.Body.ToString.Contains(sTag) Then
                    ' For whatever reason the body HTML has gone missing.
                    oSafeMailItem.Save()
                End If

                If Not IsNothing(oSafeMailItem.HTMLBody) Then
                    EmailRoutingReplaceHTML(oSafeMailItem.HTMLBody, sTag)
                End If

            Else ' olFormatUnspecified = 0, olFormatPlain = 1, olFormatRichText = 3
                ' Plain-text removal is an exact substring Replace, so a tag broken by line
                ' wrapping or spacing is left in place.
                oSafeMailItem.Body = Replace(oSafeMailItem.Body, sTag, String.Empty)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        ' Kept in its own Try so Cleanup is attempted even after the first block failed; if
        ' CreateObject failed, the null call is caught and only logged.
        Try
            oLEAPUtils.Cleanup()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        oLEAPUtils = Nothing
        oSafeMailItem = Nothing
    End Sub

    ''' <summary>
    ''' Finds the first tag in the HTML while ignoring spaces and line breaks inside it, removes it,
    ''' and writes the result to Me.MailItem.HTMLBody.
    ''' </summary>
    Private Sub EmailRoutingReplaceHTML(ByVal oHTMLBody As Object, ByVal sAutoRoutingTag As String)
        Dim sBody As String = oHTMLBody.ToString
        Dim sTempBody As String = sBody

        Try
            Dim iStart As Integer

            Do
                'UCased as of June 2015
                iStart = InStr(iStart + 1, UCase(sBody), UCase(Left(sAutoRoutingTag, 4)))

                If iStart = 0 Then Exit Do
                Dim x As Integer
                Dim nTagPos As Integer = 1
                Dim bMatchFound As Boolean = False
                Dim sCurrentChar As String
                Dim sFindChar As String

                ' With spaces removed, the tag becomes
                ' "LEAPEmailReference|F:…|M:…|O:…|(Pleasedonotdelete)", which is what the scan
                ' compares against.
                sAutoRoutingTag = Replace(sAutoRoutingTag, " ", String.Empty)

                For x = iStart To Len(sBody)
                    sCurrentChar = Mid(sBody, x, 1)
                    sFindChar = Mid(sAutoRoutingTag, nTagPos, 1)

                    Dim bCheck As Boolean = False
                    ' vbCrLf is two characters, so it never equals a single character; a CR or LF
                    ' on its own is caught by the next two tests.
                    If sCurrentChar <> vbCrLf AndAlso sCurrentChar <> vbCr AndAlso sCurrentChar <> vbLf AndAlso sCurrentChar <> " " Then
                        bCheck = True
                    End If

                    If bCheck Then
                        Select Case sCurrentChar
                            ' Other characters must match the tag exactly and in case, so HTML
                            ' markup inside the tag's text causes a mismatch.
                            Case sFindChar
                                nTagPos = nTagPos + 1
                            Case Else
                                ' Jumps to the Loop line, which searches for the next "LEAP" after
                                ' iStart.
                                GoTo nextPass
                        End Select
                    End If

                    If nTagPos > Len(sAutoRoutingTag) Then
                        bMatchFound = True
                        Exit For
                    End If
                Next

                If bMatchFound = True Then
                    ' Cuts from the anchor through the tag's last matched character x, so
                    ' whitespace inside the tag goes too but text after it stays.
                    sTempBody = Left(sBody, iStart - 1) & Mid(sBody, x + 1)
                End If

                ' Stops after the first full match, or when the body ends before the tag is
                ' complete; only one tag is removed per call.
                Exit Do

nextPass:
            Loop

            Return

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Return
        Finally
            ' Placed in Finally so a body already changed is written to the mail item even if an
            ' exception follows.
            If sTempBody <> sBody Then
                oHTMLBody = sTempBody
                Me.MailItem.HTMLBody = sTempBody
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns a boxed Boolean; it is False when the accessor is Nothing or reading it throws,
    ''' which is logged.
    ''' </summary>
    Private Function IsPropertyAccessible() As Object
        Try
            If IsNothing(MailItem.PropertyAccessor) Then
                Return False
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Each early exit leaves the rest of the setup undone, so callers must not assume the property
    ''' accessor or the UnRead cache exists afterwards.
    ''' </summary>
    Private Sub Initialise()
        Try

            ' Cleared first so an earlier accessor does not survive when this item has none.
            Me.m_oLEAPProperty = Nothing

            If IsNothing(MailItem) Then Exit Sub

            If Not IsPropertyAccessible() Then
                _logger.Debug("PelvaVik Initialise, No MailItem.PropertyAccessor, Exiting.")
                Exit Sub
            End If

            ' The accessor is created before ConvertUserPropertiesToMAPIProperties and
            ' ConvertLegacyIdentifiers run.
            m_oLEAPProperty = New LEAPMAPIPropertyAccessor(My.Resources.Resources.OutlookPropertySchemaEmails, MailItem.PropertyAccessor)

            _logger.Debug("PelvaVik Initialise, Created LEAPMAPIPropertyAccessor.")

            ConvertUserPropertiesToMAPIProperties()

            m_bUnRead = MailItem.UnRead

            If Not CheckMailItemParentIsValid() Then
                Exit Sub
            End If

            ' External messages are only flagged; no legacy conversion is attempted for them.
            If BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.IsExternalMessage(MailItem) = True Then
                IsExternalMessage = True
                Exit Sub
            End If

            If IsMatterBased = False Then
                ' Has legacy identifiers been converted to MAPI property GUIDs.
                If String.IsNullOrEmpty(MailItem.Mileage) = False Then
                    ConvertLegacyIdentifiers()
                End If
                If IsMatterBased = False Then
                End If
            End If

        Catch ex As System.Runtime.InteropServices.COMException
            ' A COMException is rethrown as BrilaTroException unless its message is "The operation
            ' failed." or the current folder is a search folder. If there is no current folder it
            ' is swallowed.
            If BrilaTro.OfficeApplications.Outlook.Outlook.OutlookApplication.ActiveExplorer.CurrentFolder Is Nothing = False Then
                Try
                    If Not BrilaTro.OfficeApplications.Outlook.Outlook.OutlookApplication.ActiveExplorer.CurrentFolder.FullPath Is Nothing AndAlso ex.Message <> "The operation failed." AndAlso Not BrilaTro.OfficeApplications.Outlook.Outlook.OutlookApplication.ActiveExplorer.CurrentFolder.FullPath.ToString.ToUpper.Contains("SEARCH FOLDERS") Then
                        Throw New BrilaTroException(ex.Message, ex)
                    End If
                Catch exx As Exception
                    If ex.Message <> "The operation failed." AndAlso Not BrilaTro.OfficeApplications.Outlook.Outlook.OutlookApplication.ActiveExplorer.CurrentFolder.FullFolderPath.ToString.ToUpper.Contains("SEARCH FOLDERS") Then
                        Throw New BrilaTroException(ex.Message, ex)
                    End If
                End Try
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Sets MailItem to the first item in the folder whose "LEAP Document GUID" equals the XML's
    ''' Code_Document and returns True. It returns False when nothing matches or an error is logged.
    ''' </summary>
    Private Function GetMailItemFromFolder(ByVal oFolder As Object, ByVal oXML As XElement) As Boolean
        Dim bFound As Boolean
        Dim sDocGuid As String = oXML.<Code_Document>.Value

        Try
            For Each Item As Object In oFolder.Items
                If LEAPMAPIPropertyUtils.TryGetPropertyValue(Item, "LEAP Document GUID") = sDocGuid Then
                    MailItem = Item
                    bFound = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return bFound
    End Function

    Private Function CreateMailItem(ByVal oXML As XElement, ByVal oPrecedentPath As IO.FileInfo, ByRef oBody As Object) As LEAPFunctionResult

        CreateMailItem = LEAPFunctionResult.Failure

        Try
            ' And does not short-circuit, so Action is parsed even when IsDraft is false. An
            ' existing draft is looked up unless the action is GetEmail.
            If oXML.<IsDraft>.Value.ToBoolean = True And Not (Tools.Toolbox.ReturnEnum(GetType(ElriZaActions), oXML.<Action>.Value)) = ElriZaActions.GetEmail Then
                GetMailItemFromFolder(BrilaTro.OfficeApplications.Outlook.Outlook.OutlookDrafts, oXML)
            End If
            ' Whatever item is held at this point is deleted, including a draft found above, so
            ' the new item replaces it.
            If Not IsNothing(MailItem) Then
                MailItem.Delete()
                MailItem = Nothing
            End If

            If Not IsNothing(oPrecedentPath) Then
                ' FileInfo caches file state, so Refresh makes Exists reflect the file as it is
                ' now.
                oPrecedentPath.Refresh()
                If oPrecedentPath.Exists = True Then
                    MailItem = BrilaTro.OfficeApplications.Outlook.Outlook.OutlookApplication.CreateItemFromTemplate(oPrecedentPath.FullName)
                    ' The template's HTML is handed back through ByRef oBody.
                    oBody = MailItem.HTMLBody
                End If
            End If

            If IsNothing(MailItem) Then
                ' Falls back to a blank item (0 is olMailItem) when no template path was given or
                ' the file is absent.
                MailItem = BrilaTro.OfficeApplications.Outlook.Outlook.OutlookApplication.CreateItem(0) ' olMailItem
            End If

            Me.IsDraft = oXML.<IsDraft>.Value.ToBoolean
            Me.ConversationId = MailItem.ConversationID

            CreateMailItem = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Function

#End Region

End Class
