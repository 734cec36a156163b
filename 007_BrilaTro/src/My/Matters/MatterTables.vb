' Builds the name-sorted list of tables whose fields can be drawn from for a matter. GetTables
' first waits for the matter's XML file to appear locally. It then reads card records from that
' file, adding definable, required and legal-rates tables outside signature mode. Next it requests
' any tables not yet downloaded, drops those still unavailable, adds extra tables and sorts the
' result. Every helper mutates the one result list passed ByRef, and AddTables skips entries whose
' table id and display sequence are already present. Errors are logged and shown to the user
' rather than thrown out of GetTables, so a list is returned even after a failure.
Imports System.Xml.Linq
Imports BrilaTro.Tools
Imports ElriZa.LeapEventsService
Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI

Namespace My.Matters
    Module MatterTables
        ''' <summary>
        ''' Table ids added with display sequence 1 on every non-signature lookup, whatever the
        ''' matter XML lists. AddTables skips any already read from the cards at that sequence.
        ''' </summary>
        Private ReadOnly _requiredTables As List(Of String) = New String() {"1", "2", "3", "4", "7", "109", "193"}.ToList()

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("MatterTables")

        ''' <summary>
        ''' The first Try fills oResults. An early Exit Try there, from missing matter XML or a card
        ''' list failure, still lets the second Try run. Outside signature mode that means the
        ''' custom-fields, critical-dates and accounting tables can be added to an otherwise empty
        ''' list.
        ''' </summary>
        Public Function GetTables(oMatterGUID As Guid, bIsAccountingDocument As Boolean, oAccountingXML As XElement, isSignatureMode As Boolean) As List(Of ILEAPTable)
            Dim oResults = New List(Of ILEAPTable)
            Try
                If oMatterGUID = Guid.Empty Then Throw New ArgumentException("Matter Id required")

                If Not CanGetMatterXml(oMatterGUID) Then Exit Try

                ' Needed because CanGetMatterXml leaves its "Downloading Matter..." status showing
                ' once the file arrives.
                StatusForm.StatusFormHide()

                If Not CanGetTablesFromXml(oResults, oMatterGUID, isSignatureMode) Then Exit Try

                DownloadTables(oResults)

            Catch ex As ArgumentException
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowExpectedError(ex, AutomationSettings.ApplicationName, "")
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "Unable to get matter tables")
            End Try

            Try
                If IsNothing(oResults) Then
                    Exit Try
                End If

                If isSignatureMode = False Then
                    GetCustomFieldsTable(oResults, oMatterGUID)
                    ' Runs before the critical-dates and accounting tables are added, so only
                    ' matter tables sharing an id get the suffix. It also runs before the sort, so
                    ' the suffixed names are what gets ordered.
                    AppendDisplaySequenceToTableNames(oResults)
                    AddCriticalDatesTable(oResults, oMatterGUID)
                    AddLeapAccountingDataTable(oResults, bIsAccountingDocument, oAccountingXML)
                Else
                    ' Keeps one entry per table id, the first in list order. For example, card
                    ' records for table 7 with sequences 1 and 2 collapse to whichever was added
                    ' first.
                    oResults = oResults.GroupBy(Function(oRecord) oRecord.TableId).Select(Function(grp) grp.First()).ToList()
                End If

                oResults = oResults.OrderBy(Function(oRecord) oRecord.Name).ToList()
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
            End Try

            Return oResults
        End Function

        ''' <summary>
        ''' Polls once a second for the matter XML file. Returns False if the host application has
        ''' stopped or the user cancels. Returns True once the file exists, immediately and without
        ''' any status display if it is already there.
        ''' </summary>
        Private Function CanGetMatterXml(oMatterGUID As Guid) As Boolean
            Dim bContinue = True
            Dim iCanContinueCount = 0

            Do While Not FilePaths.MatterXML(oMatterGUID).Exists
                If Not AutomationSettings.ApplicationRunning(True, "Insert Field") Then
                    bContinue = False
                    Exit Do
                End If

                StatusForm.StatusFormShow("Downloading Matter...")

                ' After 30 one-second sleeps, about 30 seconds, the user is asked to retry or
                ' cancel. Retry resets the counter, so the next prompt comes after another 30
                ' polls.
                If iCanContinueCount >= 30 Then
                    StatusForm.StatusFormHide()

                    ' {0} is the application name and {1} the fixed 30, matching the poll limit
                    ' above.
                    Dim vAnswer As MsgBoxResult = MsgBox(String.Format("It has been {1} seconds since the request to {0} was made without a response.", AutomationSettings.ApplicationName, 30), MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.RetryCancel + MsgBoxStyle.DefaultButton1, AutomationSettings.ApplicationName)

                    If (vAnswer = MsgBoxResult.Retry) Then
                        iCanContinueCount = 0

                        StatusForm.StatusFormShow("Downloading Matter...")
                    Else
                        _logger.Debug("RequestFromServer: Waiting for request time out. User did not want to wait a little longer")
                        bContinue = False
                        Exit Do
                    End If

                End If

                Threading.Thread.Sleep(1000)
                iCanContinueCount += 1
            Loop

            Return bContinue
        End Function

        ''' <summary>
        ''' Cards are read first, so their entries are the ones kept when later definable or
        ''' required tables repeat an id and sequence. In signature mode a failed matter XML load is
        ''' tolerated, because oXML is only read outside that mode. A card list failure returns
        ''' False in both modes.
        ''' </summary>
        Private Function CanGetTablesFromXml(ByRef oResults As List(Of ILEAPTable), oMatterGUID As Guid, isSignatureMode As Boolean)
            Dim bResult = False

            Dim oXML As XElement = Nothing
            If Not XML.LoadXMLFile(oXML, FilePaths.MatterXML(oMatterGUID).FullName, False, 5, True) = LEAPFunctionResult.Success AndAlso isSignatureMode = False Then
                Return bResult
            End If

            Dim oCard As XElement = Nothing

            If ConstructCardList(oMatterGUID.ToString(), oCard) = LEAPFunctionResult.Failure Then
                Return bResult
            End If

            For Each oRecord As XElement In oCard.Elements()
                ' .Value on the element sequence gives the first match's text, or Nothing when the
                ' element is absent. AddTables turns a missing sequence into 1.
                AddTables(oMatterGUID,
                          oResults,
                          oRecord.Elements(System.Xml.Linq.XName.Get("Table_TableId", "")).Value,
                          oRecord.Elements(System.Xml.Linq.XName.Get("DisplaySequence", "")).Value,
                          oRecord.Elements(System.Xml.Linq.XName.Get("RecordId", "")).Value)
            Next

            If isSignatureMode = False Then
                For Each oRecord As XElement In oXML.Elements("DefinableTables").Elements
                    AddTables(oMatterGUID, oResults, oRecord.Elements("DefinableTableId").Value, oRecord.Elements("DisplaySequence").Value)
                Next

                For Each sTableID In _requiredTables
                    ' The integer literal binds to the Integer overload directly, bypassing the
                    ' numeric check.
                    AddTables(oMatterGUID, oResults, sTableID, 1)
                Next

                GetLegalRatesTables(oResults, oMatterGUID)
            End If

            bResult = True
            Return bResult
        End Function

        ''' <summary>
        ''' Adds each table the list service flags as LegalRates, with sequence 1 and no card id,
        ''' unless an entry with that id already exists at any sequence. Failures are shown but not
        ''' rethrown, so the tables gathered so far are kept.
        ''' </summary>
        Private Sub GetLegalRatesTables(ByRef oResults As List(Of ILEAPTable), oMatterGUID As Guid)
            Try
                Dim sqliteService As ISqliteTableListService = ServiceLocator.Resolve(Of ISqliteTableListService)()
                Dim result = sqliteService.GetTableList()

                Dim Tables As List(Of TableListDTO) = result.Result
                If Tables IsNot Nothing Then
                    Dim LegalRatesTables = (From x In Tables Where x.LegalRates = True Select x.TableId).ToList()

                    For Each LRateTableId In LegalRatesTables
                        If Not oResults.Any(Function(a) a.TableId = LRateTableId) Then
                            oResults.Add(New LEAPMatterTable(oMatterGUID, LRateTableId, 1, Nothing))
                        End If
                    Next
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "Unable to get Legal Rates tables")
            End Try
        End Sub

        ''' <summary>
        ''' Requests every table not yet marked downloaded in one call, then prunes unavailable ones
        ''' from oResults, which is the caller's own list.
        ''' </summary>
        Private Sub DownloadTables(ByRef oResults As List(Of ILEAPTable))
            Dim oDownloadRecords As List(Of ILEAPTable) = New List(Of ILEAPTable)

            If oResults?.Count > 0 Then
                oDownloadRecords = (From oResult In oResults Where oResult.IsDownloaded = False).ToList()
            End If

            _logger.Debug($"Tables to download: {oDownloadRecords.Count}")

            ' Count converts to Boolean here, so any non-zero count proceeds.
            If oDownloadRecords.Count Then
                Dim oRequest = New LEAPRequest()
                Dim sRequestedTables = (From oRecord In oDownloadRecords Select oRecord.TableId)

                If oRequest.DownloadRecord(LEAPRequestDownloadRecordTypes.Table, sRequestedTables.ToList(), "Loading tables ...") Then
                    ' After a successful request, anything still flagged as not downloaded is
                    ' removed from the results.
                    For Each oRecord In oResults.ToList()
                        If oRecord.IsDownloaded = False Then
                            oResults.Remove(oRecord)
                            oDownloadRecords.Remove(oRecord)
                        End If
                    Next
                Else
                    ' On a failed request, a table is kept only if its XML file already exists
                    ' locally. For example, a requested table with a cached file is marked
                    ' downloaded and survives the pruning below, while one without a file is
                    ' removed.
                    For Each oRecord In oResults.ToList()
                        If FilePaths.TableXML(oRecord.TableId).Exists Then
                            oRecord.IsDownloaded = True
                        End If
                    Next
                End If

                ' Removes each entry still not downloaded, so only tables with local data reach
                ' the caller.
                For Each oDownloadRecord In oDownloadRecords.ToList()
                    For Each oRecord In oResults.ToList()
                        If oRecord.IsDownloaded = False Then
                            oResults.Remove(oRecord)
                            oDownloadRecords.Remove(oRecord)
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Adds the single custom-fields table only when the firm info file loads and lists at
        ''' least one custom field whose DeleteCode is 0. A load failure exits without a message.
        ''' </summary>
        Private Sub GetCustomFieldsTable(ByRef oResults As List(Of ILEAPTable), oMatterGUID As Guid)
            Try
                Dim oFirmInfoXML As XElement = Nothing
                If Not XML.LoadXMLFile(oFirmInfoXML, FilePaths.FirmInfoXML.FullName, False, 5, True) = LEAPFunctionResult.Success Then Exit Sub

                Dim oCustomFields = (From oRecord In oFirmInfoXML.Elements("CustomFields").Elements("CustomField") Where oRecord.Elements("DeleteCode").Value = 0).ToList()

                If oCustomFields.Count = 0 Then
                    Exit Sub
                End If

                oResults.Add(New LEAPMatterTable(oMatterGUID))
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "Unable to get Custom Fields table")
            End Try
        End Sub

        Private Sub AppendDisplaySequenceToTableNames(ByRef oResults As List(Of ILEAPTable))
            ' Example: two entries for table 7 named Client with sequences 1 and 2 become "Client
            ' 1" and "Client 2". A table id seen once keeps its name.
            For Each oTableGroup In oResults.GroupBy(Function(oRecord) oRecord.TableId).Where(Function(oRecord) oRecord.Count > 1)
                For Each oTable In oTableGroup
                    oTable.Name = String.Format("{0} {1}", oTable.Name, oTable.DisplaySequence)
                Next
            Next
        End Sub

        Private Sub AddCriticalDatesTable(ByRef oResults As List(Of ILEAPTable), oMatterGUID As Guid)
            ' Excel hosts never get the critical dates table. Elsewhere it is added only when its
            ' Exists check passes.
            If AutomationSettings.HostApplication.Type = HostApplicationTypes.MicrosoftExcel Then Exit Sub

            Dim oTable As New LEAPCriticalDatesTable(oMatterGUID)
            If oTable.Exists Then
                oResults.Add(oTable)
            End If
        End Sub

        Private Sub AddLeapAccountingDataTable(ByRef oResults As List(Of ILEAPTable), bIsAccountingDocument As Boolean, oAccountingXml As XElement)
            ' Needs both the accounting flag and non-null XML. The table then carries the supplied
            ' XML directly, under the fixed name and id set below.
            If IsNothing(oAccountingXml) Then Exit Sub

            If bIsAccountingDocument Then
                Dim oTable As New Classes.Data.LeapAccountingDataTable()
                oTable.Name = "Legal Accounting"
                oTable.TableXml = oAccountingXml
                oTable.TableId = -89
                oResults.Add(oTable)
            End If
        End Sub

        ''' <summary>
        ''' String overload for values read from XML. An empty or missing sequence becomes 1, and a
        ''' non-numeric one raises an error naming the table. Each exception is rewrapped as
        ''' BrilaTroException and propagates through CanGetTablesFromXml to GetTables' first
        ''' handler, stopping the remaining reads and the download.
        ''' </summary>
        Private Sub AddTables(oMatterGUID As Guid, ByRef oTables As List(Of ILEAPTable), sTableID As String, sDisplaySequence As String, Optional sCardID As String = "")
            Try
                If String.IsNullOrEmpty(sDisplaySequence) Then
                    sDisplaySequence = 1
                End If
                If Not IsNumeric(sDisplaySequence) Then Throw New BrilaTroException(String.Format("Display Sequence ({1}) for Table {0} is not numeric", sTableID, sDisplaySequence))

                AddTables(oMatterGUID, oTables, sTableID, CInt(sDisplaySequence), sCardID)
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Skips the add when exactly one entry with the same table id and display sequence is
        ''' already present. For example, required table 7 at sequence 1 is skipped after a card
        ''' supplied 7 at 1, while a definable 7 at sequence 2 is added.
        ''' </summary>
        Private Sub AddTables(oMatterGUID As Guid, ByRef oTables As List(Of ILEAPTable), iTableID As String, iDisplaySequence As Integer, Optional sCardID As String = "")
            Try
                If (From oRecord In oTables Where oRecord.TableId = iTableID And oRecord.DisplaySequence = iDisplaySequence).Count = 1 Then
                    Exit Sub
                End If

                oTables.Add(New LEAPMatterTable(oMatterGUID, iTableID, iDisplaySequence, sCardID))
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub

    End Module
End Namespace
