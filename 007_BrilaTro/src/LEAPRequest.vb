' Builds XML request documents and exchanges them through files: the request is written under a
' path keyed by this instance's ID, and a response file under the same ID is polled for and
' loaded. Each public method starts from the shared header made by ConstructReqest, appends its
' own items and calls PerformRequest, which hashes, saves, waits, checks the ActionResult and
' finally queues the working files for deletion. ID is generated once in the constructor, so every
' request made through one instance uses the same request and response file names. PerformRequest
' logs its own errors and reports them as Failure, so the callers' catch blocks handle mainly
' their own argument checks.
Imports System.IO
Imports ElriZa.Services.Utils

Friend Class LEAPRequest
    Implements IDisposable

    ''' <summary>
    ''' Created in the constructor under the class name, and used by PerformRequest and the
    ''' DownloadRecord overloads to log errors.
    ''' </summary>
    Private ReadOnly _logger As Global.ElriZa.Services.Logging.ILogger

    ''' <summary>
    ''' Collects the working request and response paths that PerformRequest queues in its Finally
    ''' block and then starts, whatever the outcome of the request.
    ''' </summary>
    Private Property Deletetor As New Deletetor

    ''' <summary>
    ''' Set once per instance; it fills RequestId and is the key for both the request file written
    ''' and the response file waited for.
    ''' </summary>
    Private Property ID As Guid

    ''' <summary>
    ''' The parsed response from the latest PerformRequest call; its ActionResult attribute and
    ''' NetworkStatus element decide the result.
    ''' </summary>
    Private Property ResponseXML As XElement

#Region "Send Requests"
    Public Sub New()
        ID = Guid.NewGuid
        _logger = Global.ElriZa.Services.Logging.LoggerFactory.Create(NameOf(LEAPRequest))
    End Sub

    ''' <summary>
    ''' Returns a Request root whose Action attribute names the operation, with request, firm, user
    ''' and instance identifiers and a UTC timestamp; callers append their own child elements to it
    ''' before sending.
    ''' </summary>
    Private Function ConstructReqest(sAction As String) As XElement
        Return <Request Action=<%= sAction %>>
                   <RequestId><%= ID.ToString %></RequestId>
                   <FirmId><%= My.AutomationSettings.FirmGUID.ToString %></FirmId>
                   <UserId><%= My.UserInformation.UserInformation.UserGUID.ToString %></UserId>
                   <InstanceGuid><%= My.UserInformation.UserInformation.InstanceGUID %></InstanceGuid>
                   <RequestDate><%= Now.ToUniversalTime %></RequestDate>
               </Request>
    End Function

    ''' <summary>
    ''' Returns Success only when a response arrives, loads and has ActionResult equal to "Success"
    ''' ignoring case; a timeout the user cancels, a load failure, an offline reply or any exception
    ''' all return Failure, with exceptions logged here rather than passed to the caller.
    ''' </summary>
    Private Function PerformRequest(oRequestXML As XElement, sDisplayMessage As String) As LEAPFunctionResult
        Dim iTimouCount As Integer = 0
        Dim oResponse As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' The hash is added before any file is written, so both the debug copy and the working
            ' copy carry it.
            oRequestXML = LeapEncryption.AddHash(oRequestXML)
            _logger.Debug($"Performing request. DisplayMessage: {sDisplayMessage}")

            If Not String.IsNullOrEmpty(sDisplayMessage) Then
                Tools.StatusForm.StatusFormAddMessage(sDisplayMessage)
            End If

            If My.Debug.Debug.InDebugMode Then
                ' The True path is a debug copy that is kept; only the False paths are queued for
                ' deletion in Finally.
                Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.RequestXML(ID.ToString, True).FullName, oRequestXML)
            End If
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.RequestXML(ID.ToString, False).FullName, oRequestXML)


            ' wait for up to x seconds for a response
            Do While Not My.FilePaths.FilePaths.ResponseXML(ID.ToString, False).Exists
                ' Each pass sleeps one second, so the prompt appears after about 30 seconds; Retry
                ' resets the count for another 30 seconds, and the message text uses the same 30.
                If iTimouCount >= 30 Then
                    If Not String.IsNullOrEmpty(sDisplayMessage) Then
                        ' The status message is taken down while the dialog shows and put back
                        ' only if the user retries.
                        Tools.StatusForm.StatusFormRemoveLastMessage()
                    End If

                    Dim oResult As MsgBoxResult = MsgBox(String.Format("It has been {1} seconds since the request to {0} was made without a response.", My.AutomationSettings.ApplicationName, 30), MsgBoxStyle.Exclamation Or MsgBoxStyle.RetryCancel Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                    If oResult = MsgBoxResult.Retry Then
                        iTimouCount = 0
                        If Not String.IsNullOrEmpty(sDisplayMessage) Then
                            Tools.StatusForm.StatusFormAddMessage(sDisplayMessage)
                        End If
                    Else
                        _logger.Debug($"RequestFromServer: Waiting for request time out. User did not want to wait a little longer")
                        ' Leaves the wait without loading anything; Finally still queues the files
                        ' and oResponse stays Failure.
                        Exit Try
                    End If

                End If

                System.Threading.Thread.Sleep(1000)
                iTimouCount += 1
            Loop

            If My.Debug.Debug.InDebugMode Then
                ' Keeps a copy of the response under the debug path before the working file is
                ' queued for deletion.
                File.Copy(My.FilePaths.FilePaths.ResponseXML(ID.ToString, False).FullName, My.FilePaths.FilePaths.ResponseXML(ID.ToString, True).FullName)
            End If

            ' Only a Success from the loader leads to the checks below; any other result falls
            ' through and returns Failure without an exception.
            If Tools.XML.XML.LoadXMLFile(ResponseXML, My.FilePaths.FilePaths.ResponseXML(ID.ToString, False).FullName, True, 5, True) = LEAPFunctionResult.Success Then
                If Not IsNothing(ResponseXML) Then
                    ' Case-insensitive, so "success" also counts. A non-success reply with
                    ' NetworkStatus "Offline" returns Failure quietly; if the element is missing
                    ' its Value is Nothing, which differs from "Offline", so the error is thrown.
                    If String.Compare(ResponseXML.@ActionResult, "Success", True) <> 0 Then
                        If ResponseXML.<NetworkStatus>.Value <> "Offline" Then
                            ' The inner exception carries the whole response XML, so it appears
                            ' when the error is logged just below.
                            Throw New BrilaTroException(String.Format("The following error was returned by the request: {0}", ResponseXML.@ActionResult), New BrilaTroException(ResponseXML.ToString))
                        End If
                    Else
                        oResponse = LEAPFunctionResult.Success
                    End If
                End If
            End If


        Catch ex As Exception
            ' Catches the error thrown above as well, so the caller sees only Failure.
            _logger.Error(ex, Nothing)
        Finally
            ' Runs on every path, including cancel and error, so the working files are always
            ' queued.
            Deletetor.AddFile(My.FilePaths.FilePaths.RequestXML(ID.ToString, False).FullName)
            Deletetor.AddFile(My.FilePaths.FilePaths.ResponseXML(ID.ToString, False).FullName)

            Deletetor.Start()

            If Not String.IsNullOrEmpty(sDisplayMessage) Then
                Tools.StatusForm.StatusFormRemoveLastMessage()
            End If
        End Try

        Return oResponse
    End Function

    ''' <summary>
    ''' Errors, including the argument checks, are rethrown as BrilaTroException. The Guid
    ''' DownloadRecord overload shows a dialog instead, and the list overload only logs.
    ''' </summary>
    Public Function DownloadFile(sFileExtension As String, oFileId As Guid, sDisplayMessage As String, Optional oEntityType As LEAPRequestDownloadFileEntityTypes = LEAPRequestDownloadFileEntityTypes.Unknown) As LEAPFunctionResult
        Dim oRequestXML As XElement = ConstructReqest("DownloadFile")
        Dim oResponse As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If String.IsNullOrEmpty(sFileExtension) Then
                Throw New BrilaTroInvalidArgumentException("Request File extension can not be empty")
            End If

            If oFileId = Guid.Empty Then
                Throw New BrilaTroInvalidArgumentException("Request File Id can not be empty")
            End If

            ' Only one leading dot is removed, so ".pdf" is sent as "pdf" and "..pdf" as ".pdf".
            If sFileExtension.StartsWith(".") Then
                sFileExtension = sFileExtension.Substring(1)
            End If

            ' With the default Unknown type, no Entity element is sent.
            If oEntityType <> LEAPRequestDownloadFileEntityTypes.Unknown Then
                oRequestXML.Add(<Entity><%= oEntityType.ToString %></Entity>)
            End If

            oRequestXML.Add(<RequestItems Type=<%= sFileExtension %>>
                                <RequestItem Id=<%= oFileId.ToString %>></RequestItem>
                            </RequestItems>)


            ' A failed exchange comes back as Failure rather than an exception, so the catch below
            ' mostly sees the argument errors.
            oResponse = PerformRequest(oRequestXML, sDisplayMessage)

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        Return oResponse
    End Function

    ''' <summary>
    ''' An empty Id raises ArgumentException and is shown as an expected error, while anything else
    ''' is shown as unexpected; in both cases the caller then gets Failure.
    ''' </summary>
    Public Function DownloadRecord(oType As LEAPRequestDownloadRecordTypes, oRecordId As Guid, sDisplayMessage As String) As LEAPFunctionResult
        Dim oRequestXML As XElement = ConstructReqest("DownloadRecord")
        Dim oResponse As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If oRecordId = Guid.Empty Then
                Throw New ArgumentException("Request Record Id can not be empty")
            End If

            oRequestXML.Add(<RequestItems Type=<%= oType.ToString %>>
                                <RequestItem Id=<%= oRecordId.ToString %>></RequestItem>
                            </RequestItems>)

            oResponse = PerformRequest(oRequestXML, sDisplayMessage)

        Catch ex As ArgumentException
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oResponse
    End Function

    ''' <summary>
    ''' The record text is not checked and is sent as the Id exactly as given. Errors are rethrown
    ''' as BrilaTroException.
    ''' </summary>
    Public Function DownloadRecord(oType As LEAPRequestDownloadRecordTypes, sRecord As String, sDisplayMessage As String) As LEAPFunctionResult
        Dim oRequestXML As XElement = ConstructReqest("DownloadRecord")
        Dim oResponse As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' The Type attribute is the enum member's name, and the record text becomes the single
            ' item's Id.
            oRequestXML.Add(<RequestItems Type=<%= oType.ToString %>>
                                <RequestItem Id=<%= sRecord %>></RequestItem>
                            </RequestItems>)

            oResponse = PerformRequest(oRequestXML, sDisplayMessage)

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        Return oResponse
    End Function

    ''' <summary>
    ''' Each string becomes one RequestItem in list order, so {"a","b"} sends two items under one
    ''' RequestItems element; a Nothing or empty list is rejected before anything is sent.
    ''' </summary>
    Public Function DownloadRecord(oType As LEAPRequestDownloadRecordTypes, oRecords As List(Of String), sDisplayMessage As String) As LEAPFunctionResult
        Dim oRequestItemsXML As XElement = Nothing
        Dim oRequestXML As XElement = ConstructReqest("DownloadRecord")
        Dim oResponse As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If IsNothing(oRecords) Then
                Throw New BrilaTroInvalidArgumentException("Request records can not be Nothing")
            End If

            If oRecords.Count = 0 Then
                Throw New BrilaTroInvalidArgumentException("We need at least one record to request")
            End If

            oRequestItemsXML = <RequestItems Type=<%= oType.ToString %>></RequestItems>

            For Each sRecord As String In oRecords
                oRequestItemsXML.Add(<RequestItem Id=<%= sRecord %>></RequestItem>)
            Next

            oRequestXML.Add(oRequestItemsXML)

            oResponse = PerformRequest(oRequestXML, sDisplayMessage)

        Catch ex As Exception
            ' Errors here are logged only, and the caller receives Failure.
            _logger.Error(ex, Nothing)
        End Try

        Return oResponse
    End Function

    ''' <summary>
    ''' The person is sent in a PersonId element rather than RequestItems, and the status text is
    ''' fixed.
    ''' </summary>
    Public Function SubscribePerson(oPersonId As Guid) As LEAPFunctionResult
        Dim oRequestXML As XElement = ConstructReqest("SubscribePerson")
        Dim oResponse As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If oPersonId = Guid.Empty Then
                Throw New BrilaTroInvalidArgumentException("Request Person Record Id can not be empty")
            End If

            ' Unlike the download requests, this one adds no RequestItems or Entity element.
            oRequestXML.Add(<PersonId><%= oPersonId.ToString %></PersonId>)

            oResponse = PerformRequest(oRequestXML, "Downloading Person...")

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        Return oResponse
    End Function

#End Region

    ' To detect redundant calls
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the flag changes and nothing is released, so later calls have no further effect.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
