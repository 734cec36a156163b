' Reads a matter list XML file, keeps it cached, and filters its Matter records by delete code,
' current status and the signed-in staff member's roles. It also loads per-matter XML and document
' lists from disk or from a server, and runs a text search with AND/OR syntax. LoadMatterList
' holds the parsed list in MatterListXML and reloads it only when the file's last write time
' changes, so every list filter reads through it. Search sends text to ANDSearch, ORSearch or
' PerformSearch. PerformSearch turns each term into a lowercase Like pattern through
' FormatSearchValue and EscapeCharacter. GetDocList picks the file system or the server from
' AutomationSettings.DocListSource, and the server path can fall back to the local file after
' asking the user.
Imports System
Imports System.IO
Imports System.Net
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports XML = BrilaTro.Tools.XML.XML

Namespace My.Matters
    Public Module MatterInformation
        ''' <summary>
        ''' The separators include their surrounding spaces, so a word such as "BRAND" is not split.
        ''' Their TrimEnd forms (" AND", " OR") detect a separator left dangling at the end of the
        ''' text.
        ''' </summary>
        Private Const SEARCH_SYNTAX_AND As String = " AND "
        Private Const SEARCH_SYNTAX_OR As String = " OR "
        ''' <summary>
        ''' Holds the parsed list between calls. It stays Nothing until LoadMatterList first runs.
        ''' </summary>
        Private Property MatterListXML As XElement
        ''' <summary>
        ''' Holds the list file's LastWriteTime as it was at the last load attempt. LoadMatterList
        ''' compares against it to decide whether to reparse.
        ''' </summary>
        Private Property LastMatterListChange As Date
        Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(MatterInformation))

        ''' <summary>
        ''' Keeps only records whose DeleteCode converts to zero. MatterExists, GetMatterFileNumber
        ''' and SearchForAutoRouting all go through here, so deleted matters look absent to them.
        ''' </summary>
        Public Function GetAll() As IEnumerable(Of XElement)
            Return LoadMatterList() _
                .Elements(XName.Get("Matter", "")) _
                .Where(Function(oRecord) CDbl(oRecord.Elements(XName.Get("DeleteCode", "")).Value) = 0)
        End Function

        ''' <summary>
        ''' A record counts as current when FileNumber is not "-1", DeleteCode is zero, and
        ''' IsCurrent is true or has no value. A record with no IsCurrent element therefore counts
        ''' as current.
        ''' </summary>
        Public Function GetCurrent() As IEnumerable(Of XElement)
            Return LoadMatterList() _
                .Elements(XName.Get("Matter", "")) _
                .Where(Function(oRecord) oRecord.Elements(XName.Get("FileNumber", "")).Value <> "-1" And
                                         CDbl(oRecord.Elements(XName.Get("DeleteCode", "")).Value) = 0 And
                                         (oRecord.Elements(XName.Get("IsCurrent", "")).Value.ToBoolean() Or
                                          IsNothing(oRecord.Elements(XName.Get("IsCurrent", "")).Value)))
        End Function

        ''' <summary>
        ''' Returns a DocumentListResult whose FunctionResult is set to Success only when a list was
        ''' actually obtained. FileSystemFailed marks a local load that failed.
        ''' </summary>
        Public Function GetDocList(oMatterGUID As Guid, Optional useLocalResources As Boolean = False) As DocumentListResult
            Dim oResult As New DocumentListResult
            Dim oServerURL As Uri
            Dim oDocList As XElement = Nothing

            Try
                If useLocalResources Then
                    ' This writes to the shared setting rather than to a local variable. After one
                    ' call with useLocalResources, every later call also reads from the file
                    ' system.
                    AutomationSettings.DocListSource = ElvoBexDocListSource.FileSystem
                End If

                Select Case AutomationSettings.DocListSource
                    Case ElvoBexDocListSource.FileSystem
                        ' On any loader result other than Success, Exit Try jumps straight to the
                        ' return and skips the assignment below.
                        Select Case XML.LoadXMLFile(oDocList, FilePaths.FilePaths.DocListXML(oMatterGUID.ToString).FullName, False, 5, True)
                            Case LEAPFunctionResult.Success
                            Case Else
                                oResult.FileSystemFailed = True
                                Exit Try
                        End Select

                        'Return the list or the failed result

                        oResult.DocumentList = oDocList
                        If oResult.DocumentList IsNot Nothing Then
                            oResult.FunctionResult = LEAPFunctionResult.Success
                        End If
                    ' The server branch replaces oResult entirely, so its flags, including
                    ' UseLocalResources, come from GetDocListFromServer.
                    Case ElvoBexDocListSource.Server
                        oServerURL = ElvoBex.CloudInfo.GetDocListURI(oMatterGUID)

                        oResult = GetDocListFromServer(oServerURL.ToString, oMatterGUID)
                End Select

            Catch ex As Exception
                ' Any failure in either branch reaches the caller wrapped in a BrilaTroException.
                Throw New BrilaTroException(ex.Message, ex)
            End Try

            Return oResult
        End Function

        ''' <summary>
        ''' When oMatterGUID is omitted it is Guid.Empty, and the local fallback below then builds
        ''' its path from the empty GUID's string.
        ''' </summary>
        Private Function GetDocListFromServer(oServerURL As String, Optional oMatterGUID As Guid = Nothing) As DocumentListResult
            Dim oResult As New DocumentListResult
            Dim oDocList As XElement = Nothing
            Dim oRequest As HttpWebRequest = Nothing
            Dim oResponse As HttpWebResponse = Nothing
            Dim sResponse As String = String.Empty
            Dim oGetDocListUri As Uri = New Uri(oServerURL)

            Try
                _logger.Debug($"GetDocListFromServer URL: {oGetDocListUri}")

                oRequest = WebRequest.CreateHttp(oGetDocListUri)
                oRequest.Method = "GET"
                Dim tokenService = ServiceLocator.Resolve(Of ITokenService)()
                ' Authentication headers come from the current token held by the resolved
                ' ITokenService.
                ApiRequestHelper.ApplyDefaultRequestHeaders(oRequest, tokenService.CurrentToken.AuthToken, tokenService)
                oRequest.UserAgent = "RenmeNia Automation"
                oRequest.UseDefaultCredentials = True
                ' An empty WebProxy has no address, so it replaces the system default proxy for
                ' this request.
                oRequest.Proxy = New WebProxy()
                oResponse = oRequest.GetResponse()

                Using oReader As New StreamReader(oResponse.GetResponseStream())
                    sResponse = oReader.ReadToEnd()
                    oReader.Close()
                End Using

                ' An empty body leaves the result without Success and without a list.
                If String.IsNullOrEmpty(sResponse) Then Exit Try

                oDocList = XElement.Parse(sResponse)

                oResult.DocumentList = oDocList
                oResult.FunctionResult = LEAPFunctionResult.Success

            Catch ex As WebException

                ' Covers connection failures and non-success HTTP statuses raised by GetResponse.
                _logger.Error(ex, Nothing)

                Dim sConnectionErrorMessage As String = My.Resources.MessageNotConnectedToInternet

                ' A 500 response shows the exception's own message. Every other status, and having
                ' no response at all, keeps the not-connected resource text. The chosen message is
                ' then formatted with the application name as {0}.
                If Not IsNothing(ex.Response) Then
                    Dim oHTTPWebResponse As HttpWebResponse = ex.Response
                    Select Case oHTTPWebResponse.StatusCode
                        Case HttpStatusCode.InternalServerError
                            sConnectionErrorMessage = ex.Message
                    End Select
                End If

                If MsgBox(
                        String.Format(sConnectionErrorMessage, AutomationSettings.ApplicationName),
                        MsgBoxStyle.Question + MsgBoxStyle.YesNo,
                        AutomationSettings.ApplicationName) = MsgBoxResult.Yes Then

                    ' A Yes answer flags the result so callers know the local fallback was chosen.
                    ' The flag is set even if the local load below fails.
                    oResult.UseLocalResources = True

                    Select Case XML.LoadXMLFile(oDocList, FilePaths.FilePaths.DocListXML(oMatterGUID.ToString).FullName, False, 5, True)
                        Case LEAPFunctionResult.Success
                        Case Else
                            oResult.FileSystemFailed = True
                            Exit Try
                    End Select

                    'Return the list or the failed result

                    If oDocList IsNot Nothing Then
                        oResult.DocumentList = oDocList
                        oResult.FunctionResult = LEAPFunctionResult.Success
                    End If
                End If

                ' Holding Ctrl while the error occurs also shows the full exception text.
                If My.Computer.Keyboard.CtrlKeyDown Then MsgBox(ex.ToString, MsgBoxStyle.Critical, AutomationSettings.ApplicationName)
            Catch ex As Exception

                _logger.Error(ex, Nothing)

                ' Other exceptions are reported to the user and swallowed, so the caller gets a
                ' result without Success.
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            Finally
                ' The request is aborted in every outcome so the connection is released.
                If Not IsNothing(oRequest) Then
                    oRequest.Abort()
                    oRequest = Nothing
                End If
                oResponse = Nothing
            End Try

            Return oResult
        End Function

        ''' <summary>
        ''' Returns the placeholder text when the GUID is empty or no non-deleted matter has that
        ''' guid attribute. The comparison uses Guid.ToString's lowercase hyphenated form, so the
        ''' attribute must match it exactly.
        ''' </summary>
        Public Function GetMatterFileNumber(oMatterGlobalID As Guid) As String
            Dim oResult As String = "Unable to return File Number"
            Dim oMatter As XElement = Nothing

            If Not IsNothing(oMatterGlobalID) Then
                If oMatterGlobalID <> Guid.Empty Then
                    oMatter = GetAll().Where(Function(oRecord) oRecord.@guid = oMatterGlobalID.ToString).FirstOrDefault
                    If Not IsNothing(oMatter) Then
                        oResult = oMatter.Elements(XName.Get("FileNumber", "")).Value
                    End If
                End If
            End If
            Return oResult
        End Function

        Public Function GetMatterXML(oMatterGUID As Guid) As XElement
            Dim oMatter As XElement = Nothing

            Try
                ' A missing matter file is logged and the method returns Nothing rather than
                ' throwing.
                If Not FilePaths.FilePaths.MatterXML(oMatterGUID).Exists Then
                    _logger.Debug($"Not subscribed to this matter: {FilePaths.FilePaths.MatterXML(oMatterGUID).FullName}")
                    Exit Try
                End If

                ' The loader's return code is not checked, and whatever oMatter holds afterward is
                ' returned.
                XML.LoadXMLFile(oMatter, FilePaths.FilePaths.MatterXML(oMatterGUID).FullName, True, 5, True)
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
            Return oMatter
        End Function

        Private Function LoadMatterList() As XElement
            Try
                ' A cached list is reused while the file's write time is unchanged. Otherwise the
                ' file is parsed again.
                If Not IsNothing(MatterListXML) Then
                    If LastMatterListChange = FilePaths.FilePaths.MatterListXML.LastWriteTime Then Exit Try
                Else
                    ' The first call seeds the cache with an empty Matters element, so a failed
                    ' first load still gives callers an element to query.
                    Dim oXML As New XElement(XName.Get("Matters", ""))
                    oXML.Add("")
                    MatterListXML = New XElement(oXML)
                End If
                ' On failure the user is told the list is missing and the cache keeps its previous
                ' content.
                Select Case XML.LoadXMLFile(MatterListXML, FilePaths.FilePaths.MatterListXML.FullName, False, 5, True)
                    Case LEAPFunctionResult.Success
                    Case Else
                        _logger.Info($"Matter list does not exist - {FilePaths.FilePaths.MatterListXML.FullName}")
                        MsgBox(String.Format("The {0} matter list does not exist", AutomationSettings.ApplicationName),
                               MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground,
                               AutomationSettings.ApplicationName)
                End Select
                ' The timestamp is recorded even after a failed load, so the failure message is
                ' not repeated until the file changes.
                LastMatterListChange = FilePaths.FilePaths.MatterListXML.LastWriteTime
            Catch ex As Exception

                ' Exceptions are logged and swallowed, and the current cache is returned.
                _logger.Error(ex, Nothing)

            End Try
            Return MatterListXML
        End Function

        ''' <summary>
        ''' Goes through GetAll, so a matter that is only present with a nonzero DeleteCode reports
        ''' False.
        ''' </summary>
        Public Function MatterExists(oMatterGUID As Guid) As Boolean
            Return Not IsNothing(GetAll.Where(Function(oRecord) oRecord.@guid = oMatterGUID.ToString).FirstOrDefault)
        End Function

        ''' <summary>
        ''' Keeps current matters where the staff member's GUID string equals any one of the four
        ''' role elements.
        ''' </summary>
        Public Function GetMyCurrentAll() As IEnumerable(Of XElement)
            Return GetCurrent().Where(Function(oRecord) oRecord.Elements(XName.Get("Responsible", "")).Value = Staff.Staff.StaffGUID.ToString Or
                                                                oRecord.Elements(XName.Get("Acting", "")).Value = Staff.Staff.StaffGUID.ToString Or
                                                                oRecord.Elements(XName.Get("Assisting", "")).Value = Staff.Staff.StaffGUID.ToString Or
                                                                oRecord.Elements(XName.Get("Credit", "")).Value = Staff.Staff.StaffGUID.ToString)
        End Function

        Public Function GetMyCurrentActing() As IEnumerable(Of XElement)
            Return GetCurrent().Where(Function(oRecord) oRecord.Elements(XName.Get("Acting", "")).Value = Staff.Staff.StaffGUID.ToString)
        End Function

        Public Function GetMyCurrentAssisting() As IEnumerable(Of XElement)
            Return GetCurrent().Where(Function(oRecord) oRecord.Elements(XName.Get("Assisting", "")).Value = Staff.Staff.StaffGUID.ToString)
        End Function

        Public Function GetMyCurrentCredit() As IEnumerable(Of XElement)
            Return GetCurrent().Where(Function(oRecord) oRecord.Elements(XName.Get("Credit", "")).Value = Staff.Staff.StaffGUID.ToString)
        End Function

        Public Function GetMyCurrentResponsible() As IEnumerable(Of XElement)
            Return GetCurrent().Where(Function(oRecord) oRecord.Elements(XName.Get("Responsible", "")).Value = Staff.Staff.StaffGUID.ToString)
        End Function

        Public Function SearchForAutoRouting(sMatterFileNumberOrGuid As String) As XElement
            Dim sResult As XElement = Nothing

            Try
                ' Takes the first non-deleted record whose FileNumber or guid attribute equals the
                ' text, so one parameter accepts either form.
                sResult = GetAll.Where(Function(oRecord) oRecord.Elements(XName.Get("FileNumber", "")).Value = sMatterFileNumberOrGuid Or
                                                         oRecord.@guid = sMatterFileNumberOrGuid).FirstOrDefault
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try

            Return sResult
        End Function

        Public Function Search(sSearchText As String, oMatterListToSearch As IEnumerable(Of XElement)) As IEnumerable(Of XElement)
            Dim oResult As IEnumerable(Of XElement) = Nothing

            Try
                oResult = oMatterListToSearch

                ' In VB a Nothing string equals String.Empty, so both empty and Nothing text
                ' return the input list unfiltered.
                If sSearchText = String.Empty Then
                    Exit Try
                End If

                ' Cases are tested in order, so AND wins over OR. For example, "a AND b OR c"
                ' splits only on " AND ", and "b OR c" is searched as one term.
                Select Case True
                    Case sSearchText.Contains(SEARCH_SYNTAX_AND), sSearchText.EndsWith(SEARCH_SYNTAX_AND.TrimEnd)
                        oResult = ANDSearch(sSearchText, oMatterListToSearch)
                    Case sSearchText.Contains(SEARCH_SYNTAX_OR), sSearchText.EndsWith(SEARCH_SYNTAX_OR.TrimEnd)
                        oResult = ORSearch(sSearchText, oMatterListToSearch)
                    Case Else
                        oResult = PerformSearch(sSearchText, oMatterListToSearch)
                End Select

            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try

            Return oResult
        End Function

        Private Function ANDSearch(sSearchText As String, oMatterListToSearch As IEnumerable(Of XElement)) As IEnumerable(Of XElement)
            Dim oResult As IEnumerable(Of XElement) = oMatterListToSearch

            ' Each term narrows the result of the previous one. Because PerformSearch applies Take
            ' each time, the record cap applies at every stage.
            For Each sSearchValue As String In SplitSearchText(sSearchText, SEARCH_SYNTAX_AND)
                oResult = PerformSearch(sSearchValue, oResult)
            Next

            Return oResult
        End Function

        ''' <summary>
        ''' Wraps each occurrence of sChar as "[c]" so Like matches it literally. For example, "x[y"
        ''' with "[" becomes "x[[]y". The next scan starts at position 2, finds the wrapped "[",
        ''' sees "[" before it and leaves it alone. Occurrences that are already wrapped are skipped
        ''' by the three rules below.
        ''' </summary>
        Public Function EscapeCharacter(sText As String, sChar As Char) As String
            Dim position = sText.IndexOf(sChar, 0)
            Dim sStringBeforeCharacter As String
            Dim sStringAfterCharacter As String
            Dim sResult As String = sText

            While position <> -1
                sStringBeforeCharacter = ""
                sStringAfterCharacter = ""

                If position > 0 Then
                    sStringBeforeCharacter = sResult.Substring(0, position)
                End If

                If position < sResult.Length - 1 Then
                    sStringAfterCharacter = sResult.Substring(position + 1)
                End If

                'The rules for inserting a '[' character are:
                '   1. The preceding character is not a '['
                '   2. The following character is not a ']'
                '   3. The following two characters are not a '[]'

                If _
                    Not sStringBeforeCharacter.EndsWith("[") _
                    And Not sStringAfterCharacter.StartsWith("]") _
                    And Not sStringAfterCharacter.StartsWith("[]") Then

                    sResult = String.Format("{0}[{1}]{2}", sStringBeforeCharacter, sChar, sStringAfterCharacter)

                End If

                ' Scanning resumes one past the current position. After a wrap, that lands on the
                ' wrapped copy itself, which the rules then skip.
                position = sResult.IndexOf(sChar, position + 1)
            End While

            Return sResult
        End Function

        ''' <summary>
        ''' Example: " ab_c " trims to "ab_c", escapes to "ab[_]c", and becomes "*ab[_]c*". An empty
        ''' term becomes "*", which matches every record.
        ''' </summary>
        Private Function FormatSearchValue(sSearchValue As String) As String
            Dim sResult As String = String.Empty

            sResult = Trim(sSearchValue)

            'escape all the square brackets
            sResult = EscapeCharacter(sResult, "[")

            'escape all the underscores
            sResult = EscapeCharacter(sResult, "_")

            'escape all the percent signs
            sResult = EscapeCharacter(sResult, "%")

            'Add the wildcard to the beginning of the search value
            If Not sResult.StartsWith("*") Then
                sResult = String.Format("*{0}", sResult)
            End If

            'Add the wildcard to the end of the search value
            If Not sResult.EndsWith("*") Then
                sResult = String.Format("{0}*", sResult)
            End If

            ' The pattern is lowercased here, and PerformSearch lowercases the fields, which makes
            ' the Like comparison case-insensitive.
            Return LCase(sResult)
        End Function

        ''' <summary>
        ''' Each term searches the full input list and the results are combined with Union. Records
        ''' matched by several terms appear once, and the total can exceed the per-term cap. If
        ''' splitting yields no terms, the method returns Nothing.
        ''' </summary>
        Private Function ORSearch(sSearchText As String, oMatterListToSearch As IEnumerable(Of XElement)) As IEnumerable(Of XElement)
            Dim oResult As IEnumerable(Of XElement) = Nothing

            For Each sSearchValue As String In SplitSearchText(sSearchText, SEARCH_SYNTAX_OR)

                If IsNothing(oResult) Then
                    oResult = PerformSearch(sSearchValue, oMatterListToSearch)
                Else
                    oResult = oResult.Union(PerformSearch(sSearchValue, oMatterListToSearch))
                End If

            Next

            Return oResult
        End Function

        ''' <summary>
        ''' The query is lazy. The Where runs only when the caller enumerates it, using the pattern
        ''' already formatted here.
        ''' </summary>
        Private Function PerformSearch(sSearchText As String, oMatterListToSearch As IEnumerable(Of XElement)) As IEnumerable(Of XElement)
            sSearchText = FormatSearchValue(sSearchText)

            Return oMatterListToSearch.Where(
                        Function(oRecord)
                            ' A record matches when any of the eight lowercased fields fits the
                            ' pattern, including the nested Description First and Second values.
                            Return _
                            LCase(oRecord.Elements(XName.Get("FileNumber", "")).Value) Like sSearchText _
                            Or LCase(oRecord.Elements(XName.Get("Description", "")).Elements(XName.Get("First", "")).Value) Like sSearchText _
                            Or LCase(oRecord.Elements(XName.Get("Description", "")).Elements(XName.Get("Second", "")).Value) Like sSearchText _
                            Or LCase(oRecord.Elements(XName.Get("CustomDescription", "")).Value) Like sSearchText _
                            Or LCase(oRecord.Elements(XName.Get("Type", "")).Value) Like sSearchText _
                            Or LCase(oRecord.Elements(XName.Get("Staff", "")).Value) Like sSearchText _
                            Or LCase(oRecord.Elements(XName.Get("Status", "")).Value) Like sSearchText _
                            Or LCase(oRecord.Elements(XName.Get("State", "")).Value) Like sSearchText
                        End Function).Take(AutomationSettings.MaxSearchRecords)
        End Function

        ''' <summary>
        ''' Example: "a AND  AND b AND" gives "a", then an empty piece (skipped), then "b AND". The
        ''' trailing " AND" is stripped, leaving ["a", "b"]. Matching uses String.Contains, so a
        ''' lowercase " and " is not treated as a separator.
        ''' </summary>
        Private Function SplitSearchText(sSearchText As String, sSeparator As String) As List(Of String)
            Dim sRemainingText As String = sSearchText
            Dim index As Integer
            Dim oResult As New List(Of String)
            Dim sSearchValue As String

            While sRemainingText.Contains(sSeparator)
                index = sRemainingText.IndexOf(sSeparator)
                sSearchValue = sRemainingText.Substring(0, index)

                If Not String.IsNullOrEmpty(sSearchValue) Then
                    oResult.Add(sSearchValue)
                End If

                sRemainingText = sRemainingText.Substring(index + sSeparator.Length)
            End While

            ' Strips a dangling separator left after the loop, which is the case that Search's
            ' EndsWith checks send here.
            If sRemainingText.EndsWith(sSeparator.TrimEnd) Then
                sRemainingText = sRemainingText.Substring(0, sRemainingText.Length - sSeparator.TrimEnd.Length)
            End If

            If Not String.IsNullOrEmpty(sRemainingText) Then
                oResult.Add(sRemainingText)
            End If

            Return oResult
        End Function
    End Module
End Namespace
