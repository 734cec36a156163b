' Builds the contact list for a matter. The matter's cards are fetched from the card service, each
' card with a RecordId becomes a MatterCard, and each MatterCard is expanded into one entry for
' the card plus one for each of its persons listed on the matter. While a MatterCard is built, its
' table id may be replaced from the matter XML's Substitution section, and its table name is read
' from that table's XML file. Entries that the comparer finds already present are not added again.
' The finished list is sorted by table order, and the elapsed time is reported.
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Module MatterContactsDesktop

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("MatterContactsDesktop")

    ''' <summary>
    ''' Populates a list of contacts for the specified matter.
    ''' </summary>
    Public Function GetMatterContactsDesktop(oItem As IMatterContactsOutlookItem) As List(Of OutlookEmailContactDetails)
        ' Stays empty when the item is Nothing or the lookup fails, so callers always get a list,
        ' never Nothing.
        Dim oMatterContacts As List(Of OutlookEmailContactDetails) = New List(Of OutlookEmailContactDetails)
        Try
            If IsNothing(oItem) Then Exit Try

            oMatterContacts = GetMatterContactsDesktop(oItem.MatterGUID)
        Catch oException As Exception
            _logger.Error(oException)
            ErrorHandlerUtils.ShowUnexpectedError(oException, My.AutomationSettings.ApplicationName)
        End Try

        Return oMatterContacts
    End Function

    ''' <summary>
    ''' Populates a list of contacts for the specified matter.
    ''' </summary>
    Public Function GetMatterContactsDesktop(matterGuid As Guid) As List(Of OutlookEmailContactDetails)
        Dim oMatterXML As XElement = Nothing
        Dim oMatterContacts As List(Of OutlookEmailContactDetails) = New List(Of OutlookEmailContactDetails)

        ' The timer covers the whole lookup, including failed attempts, because it is stopped and
        ' reported after the Try block.
        Dim oStopWatch As Stopwatch = Stopwatch.StartNew()

        Dim oCardService As ICardService = ServiceLocator.Resolve(Of ICardService)
        Dim cards As XElement

        Try
            If IsNothing(matterGuid) Then Exit Try

            ' RunSync blocks this thread until the asynchronous card-list call finishes.
            cards = AsyncUtil.RunSync(Function() oCardService.CreateCardListFromMatterCards(matterGuid.ToString))

            If cards Is Nothing Then
                Exit Try
            End If

            ' Cards whose RecordId is blank are skipped before any lookup is done.
            For Each oCard As XElement In cards.Elements("Card").Where(
                    Function(oRecord As XElement) _
                        Not String.IsNullOrWhiteSpace(oRecord.Elements("RecordId").Value)).Select(Function(oRecord) oRecord)
                Try
                    Dim matterCard As MatterCard = GetMatterCard(oCard, matterGuid)
                    If Not IsNothing(matterCard) Then
                        ProcessCard(oCard, matterCard, oMatterContacts)
                    End If
                Catch e As Exception

                    _logger.Error(e)

                    ' An inner exception with this exact message means only this card's XML could
                    ' not be loaded, so that card is logged with its matter id and skipped. Any
                    ' other error, or one with no inner exception, is rethrown to the outer
                    ' handler, which shows it and returns the entries gathered so far, unsorted.
                    If e.InnerException?.Message.Equals("Unable to load the Card XML file") Then
                        _logger.ForContext("MatterId", matterGuid).ForContext("CardXML", oCard).Error(e.InnerException)
                    Else
                        Throw
                    End If
                End Try

            Next

            ' List.Sort is not stable. A card entry and its person entries share the same Order,
            ' so their relative position after sorting is not guaranteed.
            oMatterContacts.Sort(Function(x, y) x.Order.CompareTo(y.Order))
        Catch oException As Exception
            _logger.Error(oException)
            ErrorHandlerUtils.ShowUnexpectedError(oException, My.AutomationSettings.ApplicationName)
        Finally
            oMatterXML = Nothing
        End Try
        oStopWatch.Stop()
        SendTimeEventToGoogle(oStopWatch, "GetMatterContactsDesktop", LEAPSource.NordeDor)
        _logger.Debug($"GetMatterContactsDesktop: {oStopWatch.Elapsed}")

        Return oMatterContacts
    End Function

    ''' <summary>
    ''' Returns Nothing when the element is missing, its RecordId or Table_TableId is blank, or a
    ''' lookup throws, and the caller then skips the card. A missing or non-numeric Order leaves
    ''' lOrder at 0.
    ''' </summary>
    Private Function GetMatterCard(cardXml As XElement, matterGuid As Guid) As MatterCard
        Dim oMatterCard As MatterCard = Nothing
        Dim sCardID As String = String.Empty
        Dim bIsClient As Boolean = False
        Dim sTableId As String = String.Empty
        Dim sTableName As String = String.Empty
        Dim lOrder As Long = 0
        Dim sDisplaySequence As String = String.Empty

        Try
            If IsNothing(cardXml) Then Exit Try

            sCardID = cardXml.Elements("RecordId").Value
            sTableId = cardXml.Elements("Table_TableId").Value
            Long.TryParse(cardXml.Elements("Order").Value, lOrder)

            If String.IsNullOrWhiteSpace(sTableId) OrElse String.IsNullOrWhiteSpace(sCardID) Then Exit Try

            ' Both arguments are passed ByRef: sTableId may be replaced by a substituted table id,
            ' and bIsClient becomes True only for the client table.
            CheckSubstitution(sTableId, bIsClient, matterGuid)

            ' Runs after substitution, so the name comes from the substituted table. For example,
            ' a client card whose Substitution/Client value is 12 gets table 12's name.
            sTableName = GetTableName(sTableId)

            sDisplaySequence = cardXml.Elements("DisplaySequence").Value

            oMatterCard = New MatterCard
            oMatterCard.CardId = sCardID
            oMatterCard.TableId = sTableId
            oMatterCard.TableOrder = lOrder
            oMatterCard.TableName = sTableName
            oMatterCard.IsClient = bIsClient
            oMatterCard.DisplaySequence = sDisplaySequence

        Catch oException As Exception
            _logger.Error(oException)
            ErrorHandlerUtils.ShowUnexpectedError(oException, My.AutomationSettings.ApplicationName)
        End Try

        Return oMatterCard
    End Function


    ''' <summary>
    ''' Only the client, other side, other side solicitor and other side insurer tables are
    ''' substituted; non-numeric or other ids return unchanged. The matter XML is loaded once, and
    ''' if that fails, the desktop is asked for it and the load is retried once.
    ''' </summary>
    Private Sub CheckSubstitution(ByRef sTableId As String, ByRef bIsClient As Boolean, matterGUID As Guid)
        Dim oMatterXML As XElement = Nothing
        Try
            Dim iTableId As Integer
            Dim isInteger As Boolean = Integer.TryParse(sTableId, iTableId)
            ' And evaluates all four comparisons, which have no side effects, so the outcome is
            ' the same as with AndAlso.
            If Not isInteger OrElse (iTableId <> Tables.Client And iTableId <> Tables.OtherSide And iTableId <> Tables.OtherSideSolicitor And iTableId <> Tables.OtherSideInsurer) Then Exit Try
            If BrilaTro.Tools.XML.LoadXMLFile(oMatterXML, My.FilePaths.MatterXML(matterGUID).FullName, False, 5) = LEAPFunctionResult.Failure Then


                Dim oTempLeapRequestService As ILeapRequestService = ServiceLocator.Resolve(Of ILeapRequestService)
                Dim xmllist As List(Of String) = New List(Of String)
                oTempLeapRequestService.GetXmlValues("Matter", String.Empty, matterGUID.ToString, xmllist)

                ' Try load again after triggering a request from the Desktop
                If BrilaTro.Tools.XML.LoadXMLFile(oMatterXML, My.FilePaths.MatterXML(matterGUID).FullName, False, 5) = LEAPFunctionResult.Failure Then
                    ' Thrown inside the Try, so it is logged and shown here, and the table id and
                    ' client flag stay unchanged.
                    Throw New Exception("Failed to load Matter XML even after requesting from desktop.")
                End If

            End If


            Select Case iTableId
                Case Tables.Client
                    ' First throws if the Substitution or Client element is missing. bIsClient is
                    ' set only after the call returns, so in that case a client card keeps False
                    ' as well as its original table id.
                    SubstituteTableID(sTableId, oMatterXML.Elements("Substitution").Elements("Client").First)
                    bIsClient = True
                Case Tables.OtherSide
                    SubstituteTableID(sTableId, oMatterXML.Elements("Substitution").Elements("OtherSide").First)
                Case Tables.OtherSideSolicitor
                    SubstituteTableID(sTableId, oMatterXML.Elements("Substitution").Elements("OtherSideSolicitor").First)
                Case Tables.OtherSideInsurer
                    SubstituteTableID(sTableId, oMatterXML.Elements("Substitution").Elements("OtherSideInsurer").First)
                Case Tables.OtherSideSolicitorsClientsClient
                    ' Do not substitute
                Case Tables.OtherSideInsurersClientsClient
                    ' Do not substitute
            End Select
        Catch oException As Exception
            _logger.Error(oException)
            ErrorHandlerUtils.ShowUnexpectedError(oException, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    ''' The element's value replaces the table id only when it parses as a non-zero integer. For
    ''' example, "12" replaces the id, while "0", "abc" or an empty value keep the original id.
    ''' </summary>
    Private Sub SubstituteTableID(ByRef sTableId As String, oMatterElement As XElement)

        Try
            Dim iCorrectedTable As Integer = Nothing
            If IsNothing(oMatterElement) Then Exit Try
            If Integer.TryParse(oMatterElement.Value, iCorrectedTable) Then
                ' check if it's 0
                If CInt(oMatterElement.Value) = 0 Then Exit Try
                ' GET THE TABLEID
                sTableId = oMatterElement.Value
            End If
        Catch oException As Exception
            _logger.Error(oException)
            ErrorHandlerUtils.ShowUnexpectedError(oException, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' The card's own entry is added before its persons, and it is added even when it has no email
    ''' addresses. The list is passed ByRef but is only appended to, never reassigned.
    ''' </summary>
    Private Sub ProcessCard(cardElement As XElement, matterCard As MatterCard, ByRef oMatterContacts As List(Of OutlookEmailContactDetails))

        Dim oMatterContact As OutlookEmailContactDetails = New OutlookEmailContactDetails

        Dim oLEAPCard As LEAPCard = Nothing

        Try
            If String.IsNullOrEmpty(matterCard.CardId) OrElse IsNothing(cardElement) Then Exit Try

            ' Card details and the card's persons come from a LEAPCard built from the card id
            ' converted to a Guid.
            oLEAPCard = New LEAPCard(matterCard.CardId.ToGUID)

            With oMatterContact
                .Role = matterCard.TableName
                .Description = oLEAPCard.Description
                .LEAPRole = matterCard.TableName
                .IsClient = matterCard.IsClient
                .Order = matterCard.TableOrder
                .RecordId = matterCard.CardId

                For Each oEmailAddress In oLEAPCard.EmailAddresses
                    .Addresses.Add(oEmailAddress)
                Next
            End With

            ' Add contact card even if it has no attendees or addresses - this is useful so we can display the whole matter structure
            If Not oMatterContacts.Contains(oMatterContact, New OutlookoEmailContactDetailsComparer) Then oMatterContacts.Add(oMatterContact)

            ' When the matter lists persons for this card, only those persons become entries; when
            ' it lists none, every person on the card becomes an entry.
            For Each oPerson In oLEAPCard.Persons
                If PersonExistsOnMatter(cardElement, oPerson) Then
                    ProcessCardPersons(oMatterContacts, oPerson, matterCard.TableName, matterCard.TableOrder, matterCard.IsClient)
                End If
            Next
        Catch oException As Exception
            Throw New BrilaTroException(oException.Message, oException)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the card element has no Persons children. Otherwise the person's
    ''' Guid.ToString form, lowercase with hyphens, must exactly equal one child's text. For
    ''' example, with children for persons A and B, person A matches and person C does not.
    ''' </summary>
    Private Function PersonExistsOnMatter(ByRef oCardElement As XElement, ByRef oLEAPPerson As LEAPPerson) As Boolean
        PersonExistsOnMatter = True
        If (oCardElement.Elements("Persons").Elements().Count <> 0) Then
            PersonExistsOnMatter = False

            For Each oElement In oCardElement.Elements("Persons").Elements()
                If oElement.Value = oLEAPPerson.PersonId.ToString Then
                    PersonExistsOnMatter = True
                    Exit Function
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' A person entry takes its role, order and client flag from its card, so it sorts next to the
    ''' card, while RecordId holds the person id.
    ''' </summary>
    Private Sub ProcessCardPersons(ByRef oMatterContacts As List(Of OutlookEmailContactDetails), oLEAPPerson As LEAPPerson, sTableName As String, lOrder As Long, bIsClient As Boolean)
        Dim oMatterContact As OutlookEmailContactDetails = New OutlookEmailContactDetails

        Try
            With oMatterContact
                .Role = sTableName
                .Description = oLEAPPerson.Description
                .LEAPRole = sTableName
                .Order = lOrder
                .IsClient = bIsClient
                .RecordId = oLEAPPerson.PersonId.ToString

                For Each oEmailAddress In oLEAPPerson.EmailAddresses
                    .Addresses.Add(oEmailAddress)
                Next
            End With

            ' Add contact card even if it has no attendees or addresses - this is useful so we can display the whole matter structure
            If Not oMatterContacts.Contains(oMatterContact, New OutlookoEmailContactDetailsComparer) Then oMatterContacts.Add(oMatterContact)

        Catch oException As Exception
            Throw New BrilaTroException(oException.Message, oException)
        End Try

    End Sub

    ''' <summary>
    ''' Declared As Object, but always returns a String, which is empty when the table XML cannot be
    ''' loaded or has no Name element.
    ''' </summary>
    Private Function GetTableName(tableId As String) As Object
        Dim sTableName As String = String.Empty
        Dim oTableXML As XElement = Nothing

        Try
            If BrilaTro.Tools.XML.LoadXMLFile(oTableXML, My.FilePaths.TableXML(tableId).ToString, False, 5) = LEAPFunctionResult.Failure Then Exit Try

            sTableName = oTableXML.Elements("Name").Value
        Catch oException As Exception
            _logger.Error(oException)
            ErrorHandlerUtils.ShowUnexpectedError(oException, My.AutomationSettings.ApplicationName)
        End Try

        Return sTableName
    End Function

End Module
