' Builds the lists of matter tables that document assembly offers for a matter, working from
' matter and table files on disk and requesting missing table files through LEAPRequest. The
' gathering functions wait for the matter file to appear, read its cards and definable tables, add
' fixed required tables chosen by server region, and then pass everything to DownloadTables, which
' drops any table whose file is not present afterwards. AddTables is where each table enters a
' list, and it keeps one entry per table ID and display sequence. Callers then rename tables whose
' ID repeats and sort by name. Errors are logged and shown to the user rather than thrown, so
' callers get whatever list was built before the failure.
Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports System.Threading
Imports BrilaTro.Tools

Namespace My.Matters

    Friend Module LocalZendaLio

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("LocalZendaLio")

        ''' <summary>
        ''' Created on first use by GetDefaultTable and then returned to every caller, so changes a
        ''' caller makes to it are seen by later callers.
        ''' </summary>
        Private _DefaultFileTable As LocalLeapTable = Nothing
        ''' <summary>
        ''' Table ID given to the default table; it is fixed here and not read from any matter file.
        ''' </summary>
        Private Const DEFAULTFILE_TABLEID As String = "-3"

        ''' <summary>
        ''' Returns a list of matter tables from LEAP for linked and repeating sections.
        ''' </summary>
        Public Function GetMatterTablesForRepeatingSection(ByVal oMatterGUID As Guid, ByVal nonSingletonOnly As Boolean, ByVal uniqueTableOnly As Boolean) As List(Of LEAPTable)
            Dim oResults As New List(Of LEAPTable)
            ' GetMatterTables does the waiting, reading and downloading; this function only
            ' filters, renames and sorts what it returns.
            Dim oMatterTables = GetMatterTables(oMatterGUID)

            Try
                If IsNothing(oMatterTables) Then
                    Exit Try
                End If

                If nonSingletonOnly Then
                    ' Filters the list returned by GetMatterTables before it is copied into
                    ' oResults.
                    oMatterTables.RemoveAll(Function(oRecord) Tables.TableInformation.IsSingleton(oRecord.ID))
                End If

                oResults.AddRange(oMatterTables)
                ' Add indices to duplicate tables
                If uniqueTableOnly Then
                    ' Keeps only the first copy of each table, for example a table with fileOrder
                    ' "1" and "2" keeps only the "1" entry, so no renaming is needed on this path.
                    oResults = oResults.Where(Function(oRecord) oRecord.fileOrder = "1").ToList()
                Else
                    ' Only IDs that occur more than once are renamed, and the table objects
                    ' themselves are changed: two entries for one ID named "Client" with fileOrder
                    ' 1 and 2 become "Client 1" and "Client 2", while a table that occurs once
                    ' keeps its name.
                    For Each tables As IGrouping(Of String, LEAPTable) In oResults.GroupBy(Function(oRecord) oRecord.ID).Where(Function(oRecord) oRecord.Count > 1)
                        For Each table In tables
                            table.tableName = String.Format("{0} {1}", table.tableName, table.fileOrder)
                        Next
                    Next
                End If

                ' Sorting happens after renaming, so numbered copies of a table sit next to each
                ' other, "Client 1" before "Client 2".
                oResults = oResults.OrderBy(Function(oRecord) oRecord.tableName).ToList
            Catch ex As Exception
                _logger.[Error](ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            End Try

            ' After an exception this is whatever was built before it, which is empty if the
            ' failure came before AddRange.
            Return oResults
        End Function

        ''' <summary>
        ''' Returns a list of local TalveRexs tables from LEAP for normal docassist and signature documents.
        ''' </summary>
        Public Function GetLocalZendaLio(ByVal oMatterGUID As Guid, ByVal bIsAccountingDocument As Boolean, ByVal oAccountingXML As XElement, ByVal isSignatureMode As Boolean, ByRef cardRelations As List(Of CardRelation)) As List(Of LEAPTable)
            ' Filled by ConstructCardList; each child element describes one card and the table it
            ' belongs to.
            Dim oLeapCardsXML As XElement = Nothing
            Dim oMatterXML As XElement = Nothing
            Dim oResults As New List(Of LEAPTable)
            Dim oLocalTables As New List(Of LocalLeapTable)
            ' Built fresh on each call for the current server region, so changes to it stay local
            ' to this call.
            Dim requiredTables As List(Of String) = GetRequiredTablesList()

            ' Counts the one-second waits since the last prompt; at 30 the user is asked whether
            ' to keep waiting.
            Dim iRequestServerTimerIndex As Integer = 0
            Try
                ' Comparing a Guid with Nothing tests for Guid.Empty, so an empty matter ID is
                ' rejected before any waiting.
                If (oMatterGUID = Nothing) Then Throw New BrilaTroInvalidArgumentException("Matter Id required")

                ' Polls once a second until the matter file exists on disk; nothing below runs
                ' until it does.
                Do Until FilePaths.MatterXML(oMatterGUID).Exists
                    ' Leaving the Try here skips all gathering, but the second Try below still
                    ' runs, so in normal mode the caller can still get the custom fields and
                    ' critical dates tables.
                    If Not AutomationSettings.ApplicationRunning(True, "Insert Field") Then Exit Try
                    StatusForm.StatusFormShow("Downloading Matter...")

                    ' Reached after about 30 seconds of waiting; the status form is hidden first
                    ' so the message box is not covered.
                    If iRequestServerTimerIndex >= 30 Then
                        StatusForm.StatusFormHide()
                        'Stop waiting for file to download. Ask the user which they would like to do now.
                        Dim oResponse As MsgBoxResult = MsgBox(String.Format("It has been {1} seconds since the request to {0} was made without a response.", _
                                                                             AutomationSettings.ApplicationName, _
                                                                             30), _
                                                               MsgBoxStyle.OkCancel Or _
                                                               MsgBoxStyle.YesNo Or _
                                                               MsgBoxStyle.Exclamation Or _
                                                               MsgBoxStyle.DefaultButton1 Or _
                                                               MsgBoxStyle.MsgBoxSetForeground, _
                                                               AutomationSettings.ApplicationName)
                        ' OkCancel Or YesNo gives the same value as RetryCancel, so the box offers
                        ' Retry and Cancel; Retry starts another 30-second wait and any other
                        ' answer stops waiting.
                        If oResponse = MsgBoxResult.Retry Then
                            iRequestServerTimerIndex = 0
                            StatusForm.StatusFormShow("Downloading Matter...")
                        Else
                            _logger.Debug("RequestFromServer: Waiting for request time out. User did not want to wait a little longer")
                            Exit Try
                        End If
                    End If

                    ' Blocks the calling thread for a second between checks; the status form is
                    ' shown again on each pass.
                    Call Thread.Sleep(1000)
                    iRequestServerTimerIndex += 1
                Loop
                StatusForm.StatusFormHide()

                'Load the files 
                Call XML.XML.LoadXMLFile(oMatterXML, FilePaths.MatterXML(oMatterGUID).FullName, False, 5, True)

                'Construct LEAPCards. 
                'If they're Linked Cards, it deduplicates them by using their LEAPCardLinkID.
                If ConstructCardList(oMatterGUID.ToString(), oLeapCardsXML) = LEAPFunctionResult.Failure Then
                    ' When the card list cannot be built no tables are gathered, and the second
                    ' stage continues with an empty list.
                    Exit Try
                End If

                ' Singleton and non-singleton tables
                For Each oField As XElement In oLeapCardsXML.Elements()
                    ' Each card supplies its table ID, display sequence, record ID and matter card
                    ' ID; AddTables turns a missing display sequence into 1 and skips a table ID
                    ' and sequence pair already present.
                    AddTables(oMatterGUID, oLocalTables, oField.<Table_TableId>.Value, oField.<DisplaySequence>.Value, oField.<RecordId>.Value, oField.<MatterCardId>.Value)
                Next

                'If it is not a signature document then download the custom and remaining matter tables
                If Not (isSignatureMode) Then
                    ' Custom tables
                    For Each oTable As XElement In oMatterXML.Elements("DefinableTables").Elements()
                        ' Definable tables carry no matter card ID, so that argument keeps its
                        ' empty default.
                        AddTables(oMatterGUID, oLocalTables, oTable.<DefinableTableId>.Value, oTable.<DisplaySequence>.Value, oTable.<RecordId>.Value)
                    Next

                    For Each table As String In requiredTables
                        ' Required tables always use display sequence "1"; if a card already added
                        ' the same table at sequence 1, AddTables skips it.
                        AddTables(oMatterGUID, oLocalTables, table, "1")
                    Next
                    ' API tables are added at sequence 1 as well and depend on AddTables to skip
                    ' any already listed.
                    Dim tbl As List(Of String) = Tables.TableInformation.GetApiTableIdsFromTableList()
                    For Each table As String In tbl
                        AddTables(oMatterGUID, oLocalTables, table, "1")
                    Next

                    Dim legalRateTables As List(Of String) = Tables.TableInformation.GetLegalRatesTableIdsFromTableList()
                    ' Removes legal rate tables already in the required list, so each one is added
                    ' only once.
                    legalRateTables.RemoveAll(Function(table) requiredTables.Contains(table))
                    For Each legalRateTable As String In legalRateTables
                        AddTables(oMatterGUID, oLocalTables, legalRateTable, "1")
                    Next
                End If

                ' cardRelations works as an opt-in: relations are built only when the caller
                ' passes a list, and that list is then replaced with a new one.
                If cardRelations IsNot Nothing Then
                    cardRelations = GetCardRelations(oLeapCardsXML, oMatterXML)
                End If

                'Current records exist in XML. Download records for all objects
                DownloadTables(oLocalTables)
            Catch ex As Exception
                _logger.[Error](ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            End Try

            ' Runs even when the first stage stopped early, using whatever oLocalTables holds at
            ' that point.
            Try
                'Get the table list
                If IsNothing(oLocalTables) Then Exit Try

                'Join on supporting lists
                oResults.AddRange(oLocalTables)

                ' In normal mode the custom fields table is added before duplicates are renamed,
                ' so it can be renamed too, while the critical dates table is added afterwards; in
                ' signature mode only entries with fileOrder "1" are kept.
                If isSignatureMode = False Then

                    Call GetCustomFieldsTable(oResults, oMatterGUID)

                    'Add indices to duplicate tables
                    For Each tables As IGrouping(Of String, LEAPTable) In oResults.GroupBy(Function(oRecord) oRecord.ID).Where(Function(oRecord) oRecord.Count > 1)
                        For Each table As LEAPTable In tables
                            ' Renames the objects themselves, the same way as in
                            ' GetMatterTablesForRepeatingSection: "Client" with fileOrder 1 and 2
                            ' becomes "Client 1" and "Client 2".
                            table.tableName = String.Format("{0} {1}", table.tableName, table.fileOrder)
                        Next
                    Next

                    ' The critical dates table is left out when the host application is Excel.
                    If AutomationSettings.HostApplication.Type <> HostApplicationTypes.MicrosoftExcel Then
                        'Add Critical Dates table
                        Dim oCriticalDatesTable As New LocalCriticalDatesTable(oMatterGUID)
                        oResults.Add(oCriticalDatesTable)
                    End If

                Else
                    'If this is a signature document, only show first singleton file (no duplicates)
                    oResults = oResults.Where(Function(oRecord) oRecord.fileOrder = "1").ToList
                End If

                'Order by name
                oResults = oResults.OrderBy(Function(oRecord) oRecord.tableName).ToList
            Catch ex As Exception
                _logger.[Error](ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            End Try

            ' Always a list, never Nothing; it may be empty after an early exit or an error.
            Return oResults
        End Function

        Private Function GetCardRelations(ByVal cardXml As XElement, ByVal matterXml As XElement) As List(Of CardRelation)
            Dim cardRelationsService As New CardRelationsService()
            ' Both the card XML and the matter XML's DefinableTables element are passed to the
            ' parser, so this needs both documents loaded.
            Dim definableTables As XElement = matterXml.Element("DefinableTables")
            Dim cardRelations = cardRelationsService.Parse(cardXml, definableTables)
            Return cardRelations
        End Function

        ''' <summary>
        ''' Returns a list of local tables available for the API
        ''' </summary>
        Public Function GetLocalApiTables(ByVal oMatterGUID As Guid) As List(Of LEAPTable)
            ' Does not wait for the matter file and does not download anything; it only lists API
            ' tables at display sequence 1, which callers are expected to load themselves.
            Dim oResults As New List(Of LEAPTable)
            Dim oLocalTables As New List(Of LocalLeapTable)
            Dim apiTableIds As List(Of String) = Tables.TableInformation.GetApiTableIdsFromTableList()
            For Each table As String In apiTableIds
                AddTables(oMatterGUID, oLocalTables, table, "1")
            Next
            ' Copies the tables into a list of the base type so it can be returned as List(Of
            ' LEAPTable).
            oResults.AddRange(oLocalTables)
            oResults = oResults.OrderBy(Function(oRecord) oRecord.tableName).ToList
            Return oResults
        End Function


        Public Function GetLocalApiTableByClassName(ByVal oMatterGUID As System.Guid, ByVal className As String) As LEAPTable
            Dim apiTable As LEAPTable = Nothing

            '' Avoid duplicate code by using the one place where classes and table mappings are stored.
            Dim tableId As String = Tables.TableInformation.GetApiTableIdFromTableList(className)
            ' Returns Nothing when the class name has no mapped table ID, so callers must check
            ' the result.
            If Not String.IsNullOrEmpty(tableId) Then
                ' Builds the table at display sequence 1 with empty record and card IDs, without
                ' checking that its file exists.
                apiTable = New LocalLeapTable(tableId, "1", "", "")
            End If

            Return apiTable
        End Function

        ''' <summary>
        ''' Custom fields does not require matter guid or download - replaces database access with file access.         
        ''' </summary>
        Private Sub GetCustomFieldsTable(ByRef oResults As List(Of LEAPTable), ByVal oMatterGUID As Guid)
            'Does the user have any custom fields? 
            Dim oFirmInfoXml As XElement = Nothing

            Try
                ' A firm info file that fails to load means no custom fields table, and nothing is
                ' shown to the user.
                If XML.XML.LoadXMLFile(oFirmInfoXml, FilePaths.FirmInfoXML.FullName, False, 5, True) <> LEAPFunctionResult.Success Then Exit Try

                'Ignore all Deleted Custom Fields.
                Dim oCustomFields As List(Of XElement) = (From oElement In oFirmInfoXml.Elements("CustomFields").Elements("CustomField") Select oElement).ToList
                ' The table is added only if at least one custom field has DeleteCode 0; a firm
                ' whose fields are all deleted gets no table.
                If oCustomFields.Where(Function(oRecord) oRecord.<DeleteCode>.Value = 0).ToList.Count = 0 Then Exit Try

                ' Added to the caller's list, which is why oResults is passed ByRef; errors below
                ' are shown but do not stop the caller.
                oResults.Add(New CustomFieldsLeapTable(oFirmInfoXml))
            Catch ex As Exception
                _logger.[Error](ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            End Try
        End Sub

        ''' <summary>
        ''' Adds a table into a returned table record.
        ''' </summary>
        Private Sub AddTables(ByVal oMatterGUID As Guid, ByRef oTables As List(Of LocalLeapTable), ByVal sTableID As String, ByVal sDisplaySequence As String, Optional ByVal sCardID As String = "", Optional ByVal matterCardId As String = "")
            Try
                ' A missing display sequence becomes 1, which is the sequence the required and API
                ' tables use.
                If String.IsNullOrEmpty(sDisplaySequence) Then sDisplaySequence = 1
                ' A non-numeric sequence such as "abc" throws, and the caller's Try then stops
                ' gathering, keeping the tables added so far.
                If Not IsNumeric(sDisplaySequence) Then Throw New BrilaTroException($"Display Sequence ({sDisplaySequence}) for Table {sTableID} is not numeric")
                Dim iDisplaySequence As Integer = CInt(sDisplaySequence)

                ' Skips a table whose ID and display sequence are already listed, so the same
                ' table coming from a card and from the required list appears only once.
                If oTables.Where(Function(oRecord) oRecord.ID = sTableID And oRecord.fileOrder = iDisplaySequence).Count = 1 Then Exit Sub

                oTables.Add(New LocalLeapTable(sTableID, iDisplaySequence, sCardID, matterCardId))
            Catch ex As Exception
                ' Rewraps every failure as a BrilaTroException with the same message and keeps the
                ' original as the inner exception.
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub

        Private Function GetRequiredTablesList() As List(Of String)
            ' Base table IDs used in every region; the branches below add IDs for the AU, UK and
            ' US servers.
            Dim requiredTableIds As List(Of String) =
                {"1",
                 "2",
                 "3",
                 "4",
                 "7",
                 "109",
                 "193"}.ToList()
            ' For any other server location only the base list is returned.
            If AutomationSettings.LEAPServerLocation = ServerLocation.AU Then
                requiredTableIds.AddRange({"272",
                                          "591",
                                          "632",
                                          "672",
                                          "817",
                                          "870",
                                          "875",
                                          "941",
                                          "948"}.ToList())
            ElseIf AutomationSettings.LEAPServerLocation = ServerLocation.UK Then
                requiredTableIds.AddRange({"1076",
                                           "1078",
                                           "1081"}.ToList())
            ElseIf AutomationSettings.LEAPServerLocation = ServerLocation.US Then
                requiredTableIds.AddRange({"683",
                                           "762",
                                           "660",
                                           "674",
                                           "100964",
                                           "4def9411-8936-49bf-9648-b51590f28bd8",
                                           "774",
                                           "0aa598c0-79c8-4bd9-bc6a-483d5281d33d"}.ToList())
            End If
            Return requiredTableIds
        End Function

        Private Sub DownloadTables(ByVal localTables As List(Of LocalLeapTable))
            Try
                ' Only tables not marked as downloaded are requested; an empty list returns
                ' without creating a request.
                Dim unDownloadedTables As List(Of LocalLeapTable) = (From oRecord In localTables Where Not oRecord.IsDownloaded).ToList
                _logger.Debug($"Tables to download: {unDownloadedTables.Count}")
                'There no tables to download
                If unDownloadedTables.Count = 0 Then Exit Sub

                Dim request As New LEAPRequest()

                ' One request covers all missing tables by ID.
                If request.DownloadRecord(LEAPRequestDownloadRecordTypes.Table, (From oRecord In unDownloadedTables Select oRecord.ID).ToList(), "Loading tables ...") <> LEAPFunctionResult.Success Then
                    'Remove all tables which failed to download
                    For Each oTable In localTables.ToList
                        ' When the request fails, every table still not downloaded is removed,
                        ' along with its entry in unDownloadedTables.
                        If Not oTable.IsDownloaded Then
                            localTables.Remove(oTable)
                            unDownloadedTables.Remove(oTable)
                        End If
                    Next
                Else
                    ' After a successful request each table is marked downloaded only if its table
                    ' file now exists on disk, so a table the server did not supply is treated as
                    ' missing.
                    For Each oTable In localTables.ToList
                        Dim tableExists As IO.FileInfo = FilePaths.TableXML(oTable.ID)
                        oTable.IsDownloaded = tableExists.Exists
                    Next
                End If

                ' Removes every table still not marked downloaded, so afterwards localTables holds
                ' only downloaded tables; looping over copies made with ToList allows removal
                ' during the loop.
                For Each unDownloadedTable As LocalLeapTable In unDownloadedTables.ToList
                    For Each oTable In localTables.ToList
                        If Not oTable.IsDownloaded Then
                            localTables.Remove(oTable)
                            unDownloadedTables.Remove(oTable)
                        End If
                    Next
                Next

            Catch ex As Exception
                ' An exception leaves localTables as far as it was pruned at that point.
                _logger.[Error](ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            End Try
        End Sub

        Public Function GetDefaultTable() As LocalLeapTable
            ' Built on the first call at display sequence 1 with empty record and card IDs, then
            ' reused by every later call.
            If _DefaultFileTable Is Nothing Then
                _DefaultFileTable = New LocalLeapTable(DEFAULTFILE_TABLEID, 1, String.Empty, String.Empty)
            End If

            Return _DefaultFileTable
        End Function

        ''' <summary>
        ''' Return a list of local tables for the matter which can be linked to repeating sections.
        ''' </summary>        
        Private Function GetMatterTables(ByVal oMatterGUID As Guid) As List(Of LocalLeapTable)
            'Documents to return
            Dim oLeapCardsXML As XElement = Nothing
            Dim oMatterXML As XElement = Nothing
            ' Same wait and gathering as GetLocalZendaLio, without API tables, legal-rate
            ' tables, card relations or signature mode. The list is returned even after an error
            ' and may be empty or partly filled.
            Dim oLocalTables As New List(Of LocalLeapTable)
            ' Built for the current server region, like in GetLocalZendaLio.
            Dim requiredTables As List(Of String) = GetRequiredTablesList()

            Dim iRequestServerTimerIndex As Integer = 0
            Try
                ' An empty Guid fails here, and the empty list is returned after the error is
                ' shown.
                If (oMatterGUID = Nothing) Then Throw New BrilaTroInvalidArgumentException("Matter Id required")
                ' Same one-second polling and 30-second prompt as in GetLocalZendaLio.
                Do Until FilePaths.MatterXML(oMatterGUID).Exists
                    If Not AutomationSettings.ApplicationRunning(True, "Insert Field") Then Exit Try
                    StatusForm.StatusFormShow("Downloading Matter...")

                    If iRequestServerTimerIndex >= 30 Then
                        StatusForm.StatusFormHide()
                        'Stop waiting for file to download. Ask the user which they would like to do now.
                        Dim oResponse As MsgBoxResult = MsgBox(String.Format("It has been {1} seconds since the request to {0} was made without a response.", _
                                                                             AutomationSettings.ApplicationName, _
                                                                             30), _
                                                               MsgBoxStyle.OkCancel Or _
                                                               MsgBoxStyle.YesNo Or _
                                                               MsgBoxStyle.Exclamation Or _
                                                               MsgBoxStyle.DefaultButton1 Or _
                                                               MsgBoxStyle.MsgBoxSetForeground, _
                                                               AutomationSettings.ApplicationName)
                        If oResponse = MsgBoxResult.Retry Then
                            iRequestServerTimerIndex = 0
                            StatusForm.StatusFormShow("Downloading Matter...")
                        Else
                            _logger.Debug("RequestFromServer: Waiting for request time out. User did not want to wait a little longer")
                            Exit Try
                        End If
                    End If

                    Call Thread.Sleep(1000)
                    iRequestServerTimerIndex += 1
                Loop
                StatusForm.StatusFormHide()

                'Load the files
                Call XML.XML.LoadXMLFile(oMatterXML, FilePaths.MatterXML(oMatterGUID).FullName, False, 5, True)

                'Construct LEAPCards
                'If they're Linked Cards, it deduplicates them by using their LEAPCardLinkID.
                If ConstructCardList(oMatterGUID.ToString, oLeapCardsXML) = LEAPFunctionResult.Failure Then Exit Try

                'Singleton and non-singleton tables
                For Each oField As XElement In oLeapCardsXML.Elements()
                    ' Cards supply table ID, sequence, record ID and matter card ID; AddTables
                    ' skips a table ID and sequence pair already listed.
                    AddTables(oMatterGUID, oLocalTables, oField.<Table_TableId>.Value, oField.<DisplaySequence>.Value, oField.<RecordId>.Value, oField.<MatterCardId>.Value)
                Next

                'Custom tables
                For Each oTable As XElement In oMatterXML.Elements("DefinableTables").Elements()
                    ' Definable tables are added without a matter card ID.
                    AddTables(oMatterGUID, oLocalTables, oTable.<DefinableTableId>.Value, oTable.<DisplaySequence>.Value, oTable.<RecordId>.Value)
                Next

                'Then add display document required tables
                For Each table As String In requiredTables
                    ' Required tables use sequence 1, so a card table already at sequence 1 is not
                    ' added twice.
                    AddTables(oMatterGUID, oLocalTables, table, "1")
                Next

                ' Removes any table whose file is not present afterwards, so the caller receives
                ' only downloaded tables.
                DownloadTables(oLocalTables)
            Catch ex As Exception
                _logger.[Error](ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            End Try

            ' Never Nothing, so callers get an empty list when nothing could be gathered.
            Return oLocalTables
        End Function

    End Module

End Namespace
