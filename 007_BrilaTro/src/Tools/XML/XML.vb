' Wraps LINQ to XML for the application's files: loading with retries, saving, child lookups and
' picking the signed-in user's record. LoadXMLFile is the hub that GetUserListXml and
' ReturnUserXML load through, and it reports outcomes as a LEAPFunctionResult rather than
' throwing. When a missing path contains the current instance GUID, it blocks on
' GetUpdatedInstanceGUIDFilepathAsync. That method polls the user list through GetUserListXml
' until a LastInstanceGUID appears, swaps it into the path, and LoadXMLFile then calls itself with
' the new path. ReturnUserXML matches the user by the GUID in the Last file, or else by
' LastUserId.
Imports ElriZa
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace Tools.XML
    Public Module XML
        ''' <summary>
        ''' One logger named "XML" is shared by every member of the module.
        ''' </summary>
        Private ReadOnly _logger As Services.Logging.ILogger = Services.Logging.LoggerFactory.Create("XML")
        ''' <summary>
        ''' ReturnTriValueFromNode maps a stored "true" or "false" to Yes or No, and anything else,
        ''' including a missing element, to Unknown.
        ''' </summary>
        Public Enum TriValue
            No
            Yes
            Unknown
        End Enum
        ''' <summary>
        ''' Only direct children are searched, and XName equality includes the namespace, so a plain
        ''' name never matches a namespaced element. If no child matches, one is appended at the
        ''' end. If several match, every one of them gets the new value.
        ''' </summary>
        Public Sub AddOrChangeElement(ByRef oXML As System.Xml.Linq.XElement, sElementName As String, sElementValue As String)
            Dim arrResult = From oRecord In oXML.Elements Where oRecord.Name = sElementName
            ' The query is deferred, so Count runs it once and the For Each below runs it again.
            If arrResult.Count = 0 Then
                Dim oNewElement = New System.Xml.Linq.XElement(sElementName)
                oXML.Add(oNewElement)
                oNewElement.Value = sElementValue
                oNewElement = Nothing
            Else
                For Each oElement In arrResult
                    oElement.Value = sElementValue
                Next
            End If
        End Sub
        ''' <summary>
        ''' Uses the same lookup as AddOrChangeElement but never overwrites: an existing child keeps
        ''' its value, even an empty one.
        ''' </summary>
        Public Sub AddElementIfItDoesntExist(ByRef oXML As System.Xml.Linq.XElement, sElementName As String, sElementValue As String)
            Dim arrResult = From oRecord In oXML.Elements Where oRecord.Name = sElementName
            If arrResult.Count = 0 Then
                Dim oNewElement = New System.Xml.Linq.XElement(sElementName)
                oXML.Add(oNewElement)
                oNewElement.Value = sElementValue
                oNewElement = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Attempts to load an XML file from a specified path into an XElement object.
        ''' If the file path contains the instance GUID and the file is missing, attempt to update the path's with the correct GUID.
        ''' </summary>
        ''' <param name="oXML">The XElement object to load the XML file into.</param>
        ''' <param name="sPath">The file path of the XML file to load.</param>
        ''' <param name="bShowError">Optional. Indicates whether to show an error message if the file is not found. Default is False.</param>
        ''' <param name="iAttempts">Optional. The number of attempts to load the XML file. Default is 5.</param>
        ''' <param name="bHandleError">Optional. Indicates whether to handle errors that occur during the loading process. Default is True.</param>
        ''' <returns>Returns a LEAPFunctionResult object indicating the success or failure of the operation.</returns>
        Public Function LoadXMLFile(ByRef oXML As System.Xml.Linq.XElement, sPath As String, Optional bShowError As Boolean = False, Optional ByVal iAttempts As Integer = 5, Optional bHandleError As Boolean = True) As LEAPFunctionResult
            ' Stays Failure unless the retry loop reaches a successful load, so every path that
            ' skips the loop reports Failure.
            Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Try
                If Not IO.File.Exists(sPath) Then
                    ' The GUID swap is tried only when the path holds the current InstanceGUID
                    ' string, and RunSync blocks this thread for as long as the helper polls, up
                    ' to ten minutes.
                    If sPath.Contains(My.UserInformation.UserInformation.InstanceGUID.ToString()) Then
                        Dim sUpdatedPath = AsyncUtil.RunSync(Function() GetUpdatedInstanceGUIDFilepathAsync(sPath))
                        If Not String.IsNullOrEmpty(sUpdatedPath) Then
                            ' The helper returns only a path that exists, so the recursive call
                            ' normally goes straight to the load branch. Its result is returned
                            ' as-is, and this call's log line below is skipped.
                            Return LoadXMLFile(oXML, sUpdatedPath, bShowError, iAttempts, bHandleError)
                        End If
                    End If
                    If bShowError Then
                        ' This throw is caught by the outer Catch below, which logs it and shows
                        ' the error only when bHandleError is also set. No exception leaves the
                        ' method, and the result stays Failure.
                        Throw New System.IO.FileNotFoundException($"File not found: {sPath}")
                    End If
                Else
                    ' i counts attempts from 1, and its final value tells the loop's outcome apart
                    ' below.
                    Dim i = 1
                    While (i <= iAttempts)
                        Try
                            Using oStream As New System.IO.StreamReader(sPath, System.Text.Encoding.UTF8)
                                ' Assigns a new element through ByRef, so the caller's variable
                                ' changes only on a successful load and otherwise keeps its
                                ' previous value.
                                oXML = System.Xml.Linq.XElement.Load(oStream)
                            End Using
                            'No file lock - go ahead and Exit this While - we have loaded the XML
                            Exit While
                        Catch ex As System.IO.IOException
                            _logger.Debug(ex)
                            _logger.AddMethodName("LoadXMLFile").Debug("Trying again")
                            ' Backs off linearly. With five attempts that all hit a lock, the
                            ' sleeps are 100, 200, 300, 400 and 500 ms, 1.5 s in total.
                            System.Threading.Thread.Sleep(i * 100)
                        Catch exError As Exception
                            _logger.Error(exError)
                            ' With bHandleError, a parse or other non-IO error stops retrying and
                            ' goes to the outer Catch, which still returns Failure. Without it,
                            ' the loop tries again at once, with no sleep.
                            If bHandleError Then
                                Throw
                            End If
                        End Try
                        i = i + 1
                    End While
                    ' Exit While leaves i within range, and running out of attempts leaves i =
                    ' iAttempts + 1. With iAttempts = 5, a load on the third try gives i = 3 and
                    ' Success, while five failures give i = 6 and Failure. An iAttempts of 0 or
                    ' less never enters the loop and gives Failure.
                    If i <= iAttempts Then
                        oResult = LEAPFunctionResult.Success
                    End If
                End If
            Catch exError As Exception
                _logger.Error(exError)
                If bHandleError Then
                    If bShowError Then
                        Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(exError, My.AutomationSettings.ApplicationName)
                    End If
                End If
            End Try
            ' Logs the outcome and path for every call that does not return through the recursive
            ' branch.
            _logger.AddMethodName("LoadXMLFile").AddResult(CStr(oResult)).ForContext("Path", sPath).Debug($"XML file a{If(oResult = LEAPFunctionResult.Success, "loaded successfully", "failed to load")}")
            Return oResult
        End Function

        ''' <summary>
        ''' Polls the user list about once a second on a pool thread until a non-empty
        ''' LastInstanceGUID is read or the token cancels. It returns the rewritten path only if
        ''' that file exists, and String.Empty otherwise, so the caller falls back to its not-found
        ''' handling.
        ''' </summary>
        Private Async Function GetUpdatedInstanceGUIDFilepathAsync(sPath As String) As Task(Of String)
            Dim sInstanceGUID = My.UserInformation.UserInformation.InstanceGUID.ToString() 'THis GUID may be the one in the filepath which is outdated
            Dim sLastInstanceGUID As String = String.Empty
            Dim oCancellationTokenSource As New System.Threading.CancellationTokenSource
            Dim oCancellationToken As System.Threading.CancellationToken = oCancellationTokenSource.Token
            oCancellationTokenSource.CancelAfter(600000) 'This function can try while a user is logging in, extend the time limit to largely account for that
            Try
                Await Task.Run(Sub()
                                   ' The lambda writes sLastInstanceGUID in the enclosing scope,
                                   ' and that write is what ends the loop on success.
                                   While Not oCancellationToken.IsCancellationRequested AndAlso
                                   String.IsNullOrEmpty(sLastInstanceGUID)
                                       Dim oUserListXML = GetUserListXml() 'This contains the LastInstanceGUID of the signed in user
                                       ' The VB child axis .Value gives Nothing when the element
                                       ' is absent, so the loop keeps polling until a value
                                       ' appears.
                                       If oUserListXML IsNot Nothing Then sLastInstanceGUID = oUserListXML.<LastInstanceGUID>.Value
                                       System.Threading.Thread.Sleep(1000)
                                   End While
                                   ' Reached only after a timeout. The throw turns it into an
                                   ' OperationCanceledException so the Catch returns String.Empty.
                                   ' A token already cancelled before Task.Run starts raises a
                                   ' derived exception that the same Catch handles.
                                   oCancellationToken.ThrowIfCancellationRequested()
                               End Sub, oCancellationToken)
            Catch ex As OperationCanceledException
                _logger.Error(ex)
                Return String.Empty
            Finally
                oCancellationTokenSource.Dispose()
            End Try
            oCancellationTokenSource = Nothing
            ' String.Replace is ordinal and replaces every occurrence of the current GUID in the
            ' path.
            If Not sInstanceGUID.Equals(sLastInstanceGUID) Then
                'The GUID in the filepath may be out of date, replace the GUID we are trying to use with the GUID of
                'the signed in user GUID. If these are the same nothing will be replaced.
                sPath = sPath.Replace(sInstanceGUID, sLastInstanceGUID)
            End If
            If IO.File.Exists(sPath) Then
                Return sPath
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Replaces the first Columns child with a fresh snapshot of the list view's columns. Order
        ''' holds ColumnHeader.Index, the position in the Columns collection. Errors come back
        ''' wrapped in BrilaTroException.
        ''' </summary>
        Friend Sub AddColumnXMLToXML(ByRef oParentXML As System.Xml.Linq.XElement, oListView As System.Windows.Forms.ListView)
            ' Only the first Columns child is removed, so any later ones stay. The fresh Columns
            ' is appended after all existing children. Two columns give two Column elements with
            ' Order 0 and 1 whatever their on-screen DisplayIndex.
            Dim oColumnsXML As System.Xml.Linq.XElement
            Try
                oColumnsXML = oParentXML.<Columns>.FirstOrDefault
                If Not IsNothing(oColumnsXML) Then
                    oColumnsXML.Remove()
                End If
                ' Builds a new element from the literal.
                oColumnsXML = New System.Xml.Linq.XElement(<Columns></Columns>)
                For Each oColumn As System.Windows.Forms.ColumnHeader In oListView.Columns
                    oColumnsXML.Add(<Column Order=<%= oColumn.Index %> Text=<%= oColumn.Text %> Width=<%= oColumn.Width %>/>)
                Next
                oParentXML.Add(oColumnsXML)
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub
        ''' <summary>
        ''' Passing Nothing for bShowError means False, so failures are silent and the result is
        ''' Nothing when the file is missing or cannot be read.
        ''' </summary>
        Public Function GetUserListXml() As System.Xml.Linq.XElement
            Dim oUserListXml As System.Xml.Linq.XElement = Nothing
            LoadXMLFile(oUserListXml, My.FilePaths.FilePaths.UserListXML.FullName, Nothing)
            Return oUserListXml
        End Function
        Public Function GetLastContentFolder(oUserListXML As System.Xml.Linq.XElement) As String
            ' Null-conditional access returns Nothing when either the list or its
            ' LastContentFolder child is missing.
            Return oUserListXML?.Element("LastContentFolder")?.Value
        End Function
        ''' <summary>
        ''' Returns Nothing when oUserListXML is Nothing. Otherwise it looks up the instance GUID in
        ''' the Last file and matches it case-insensitively against each child's InstanceGUID,
        ''' taking the first match. Without a GUID it matches LastUserId against each child's
        ''' UserId.
        ''' </summary>
        Public Function ReturnUserXML(oUserListXML As System.Xml.Linq.XElement) As System.Xml.Linq.XElement
            Dim sInstanceGUID As String = String.Empty
            Dim oLastDatXML As System.Xml.Linq.XElement = Nothing
            Dim oNodeToReturn As System.Xml.Linq.XElement = Nothing
            If Not IsNothing(oUserListXML) Then
                ' A failed load leaves sInstanceGUID empty, which switches the method to the
                ' LastUserId path below.
                If LoadXMLFile(oLastDatXML, My.FilePaths.FilePaths.Last.FullName) = LEAPFunctionResult.Success Then
                    sInstanceGUID = LCase(oLastDatXML.<InstanceGuid>.Value)
                End If
                If Not String.IsNullOrEmpty(sInstanceGUID) Then
                    oNodeToReturn = oUserListXML.Elements.Where(Function(oRecord) LCase(oRecord.<InstanceGUID>.Value) = sInstanceGUID).FirstOrDefault
                    ' An unmatched GUID returns Nothing after logging, with no fallback to the
                    ' user ID. The user-ID path throws instead.
                    If IsNothing(oNodeToReturn) Then
                        _logger.Debug($"The instance GUID from LAST.DAT {sInstanceGUID} cannot be found in this Windows Users UserListXML. We will need to ask the user to login to LEAP.")
                        Return oNodeToReturn
                    End If
                Else
                    Dim sUserId As String = LCase(oUserListXML.<LastUserId>.Value)
                    If String.IsNullOrEmpty(sUserId) Then
                        Throw New BrilaTroException("Unable to identify the User ID")
                    End If
                    oNodeToReturn = oUserListXML.Elements.Where(Function(oRecord) LCase(oRecord.<UserId>.Value) = sUserId).FirstOrDefault
                    If IsNothing(oNodeToReturn) Then
                        Throw New BrilaTroException($"Unable to find a User with the ID: {sUserId}")
                    End If
                End If
            End If
            If Not IsNothing(oNodeToReturn) Then
                _logger.AddMethodName("ReturnUserXML").AddXML(oNodeToReturn).Debug("Succesfully captured user xml")
            End If
            oUserListXML = Nothing
            Return oNodeToReturn
        End Function
        ''' <summary>
        ''' A Nothing element counts as Success with nothing written. Save errors are logged and
        ''' returned as Failure. The saved content is logged for every file except the automation
        ''' settings file.
        ''' </summary>
        Public Function SaveXML(sFileNamePath As String, ByRef oXMLFile As System.Xml.Linq.XElement) As LEAPFunctionResult
            Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            If Not oXMLFile Is Nothing Then
                Try
                    oXMLFile.Save(sFileNamePath)
                    oResult = LEAPFunctionResult.Success
                    If sFileNamePath <> My.FilePaths.FilePaths.AutomationSettingsXML.FullName Then
                        _logger.AddXML(oXMLFile).Info($"SaveXML: {sFileNamePath}")
                    End If
                Catch ex As Exception
                    _logger.Error(ex)
                End Try
            Else
                oResult = LEAPFunctionResult.Success
            End If
            Return oResult
        End Function

        ''' <summary>
        ''' Returns the input unchanged unless a " &amp; " or "&amp;#13;" replacement changed it and
        ''' the text also contains "&amp;#11;". Only then is the text parsed as element content and
        ''' its decoded InnerText returned. For example, "Tom &amp; Jerry" changes to "Tom &amp;amp;
        ''' Jerry" but has no "&amp;#11;", so "Tom &amp; Jerry" comes back. If parsing fails, the
        ''' error is logged and shown, and the original input is returned.
        ''' </summary>
        Public Function XMLEscape(sUnescapedXML As String) As String
            Dim oXmlDoc As New System.Xml.XmlDocument()
            Dim oXmlNode As System.Xml.XmlNode = oXmlDoc.CreateElement("Root")
            Dim sOldEscapedXML As String = sUnescapedXML
            Try
                If (sUnescapedXML.Contains(" & ")) Then
                    sUnescapedXML = sUnescapedXML.Replace(" & ", " &amp; ")
                End If
                sUnescapedXML = sUnescapedXML.Replace("&#13;", "&#10;")
                If sOldEscapedXML = sUnescapedXML Or Not sUnescapedXML.Contains("&#11;") Then
                    Exit Try
                End If
                oXmlNode.InnerXml = sUnescapedXML
                sOldEscapedXML = oXmlNode.InnerText
            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try
            Return sOldEscapedXML
        End Function
        Public Function ReturnTriValueFromNode(oXMLFile As System.Xml.Linq.XElement, elementName As String) As TriValue
            Dim result = ReturnValueFromNode(oXMLFile, elementName, "unknown")
            ' The comparison is case-sensitive, so a stored "True" gives Unknown.
            If result = "true" Then
                Return TriValue.Yes
            ElseIf result = "false" Then
                Return TriValue.No
            Else
                Return TriValue.Unknown
            End If
        End Function
        ''' <summary>
        ''' oXML must not be Nothing. The value comes from the first child with the name, and
        ''' sDefaultResult is returned when there is none.
        ''' </summary>
        Public Function ReturnValueFromNode(oXML As System.Xml.Linq.XElement, sElementName As String, Optional sDefaultResult As String = "") As String
            ReturnValueFromNode = sDefaultResult
            If Not IsNothing(oXML.Element(sElementName)) Then
                ReturnValueFromNode = oXML.Element(sElementName).Value
            End If
        End Function
        ''' <summary>
        ''' Returns the first child with the name, or Nothing when there is none.
        ''' </summary>
        Public Function ReturnXElementFromNode(oXML As System.Xml.Linq.XElement, sElementName As String, Optional sDefaultResult As String = "") As System.Xml.Linq.XElement
            ReturnXElementFromNode = Nothing
            If Not IsNothing(oXML.Element(sElementName)) Then
                ReturnXElementFromNode = oXML.Element(sElementName)
            End If
        End Function
    End Module
End Namespace
