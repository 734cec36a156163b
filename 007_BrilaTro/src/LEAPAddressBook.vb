' Builds an Outlook contacts subfolder for a matter and fills it with one contact per email
' address of each matter contact. The constructor takes the session's default folder 10 as the
' parent, and only builds the matter folder when the UseOutlookAddressBook setting is on.
' CreateMatterBasedContactsFolder finds or creates the folder, empties it, then adds contacts from
' the cached MatterContacts list. With more than one Outlook account, each address is first
' checked against existing contacts. The JSON and XML helpers turn card and person records into
' OutlookEmailContactDetails, with duplicates removed.
Imports ElriZa.Services.Logging
Imports System.Text.RegularExpressions
Imports ElriZa.Services.Utils

Public Class LEAPAddressBook

    ''' <summary>
    ''' Parent folder under which matter folders are searched for and created. The address conflict
    ''' check scans this folder and its direct subfolders.
    ''' </summary>
    Private m_oOutlookContactsFolder As Object
    ''' <summary>
    ''' Once set, CreateMatterBasedContactsFolder exits at once, so each instance builds the folder
    ''' at most one time.
    ''' </summary>
    Public Property MatterContactsFolder As Object
    ''' <summary>
    ''' Filled on the first successful read of MatterContacts and reused after that, whatever item
    ''' is passed later.
    ''' </summary>
    Private m_oMatterContacts As List(Of OutlookEmailContactDetails)
    ''' <summary>
    ''' Source of the clientList that IsCardClient reads.
    ''' </summary>
    Private m_oMatterJSON As Newtonsoft.Json.Linq.JObject = Nothing
    ''' <summary>
    ''' Each title is matched whole and followed by a space, only at the start of the text. The
    ''' match is case-sensitive. "Dr Ann Lee" becomes "Ann Lee", while "Ann M Lee" is kept as it
    ''' is.
    ''' </summary>
    Private salutationPattern = "^(Mr |Miss |Mrs |Ms |Dr |Master |Professor |Reverend |Sir |Lady |Justice |Judge |Registrar |Magistrate )"
    ReadOnly _logger As ILogger

    ''' <summary>
    ''' Only the first call fetches, using the item it is given. If that fetch throws, the cache
    ''' stays Nothing, so Nothing is returned and the next call tries again.
    ''' </summary>
    Default Public ReadOnly Property MatterContacts(ByVal oItem As IMatterContactsOutlookItem) As List(Of OutlookEmailContactDetails)
        Get
            Try
                If IsNothing(m_oMatterContacts) Then
                    _logger.Debug("Fetching Matter Contacts based off the souce: " & oItem.Source.ToString)
                    m_oMatterContacts = MatterContactsDesktop.GetMatterContactsDesktop(oItem)
                End If
            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try
            Return m_oMatterContacts
        End Get
    End Property

    Public ReadOnly Property MultipleMailboxes() As Boolean
        Get
            ' True when the session has more than one account. This is what turns on the address
            ' conflict check.
            Return (OfficeApplications.Outlook.Outlook.OutlookApplication.Session.Accounts.Count > 1)
        End Get
    End Property

    Public Sub New(ByRef oItem As IMatterContactsOutlookItem)
        _logger = LoggerFactory.Create("LEAPAddressBook")
        m_oOutlookContactsFolder = OfficeApplications.Outlook.Outlook.OutlookApplication.Session.GetDefaultFolder(10)
        If My.OutlookSettings.UseOutlookAddressBook Then
            CreateMatterBasedContactsFolder(oItem)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing if there is no parent folder, if the item is not matter based, or if the folder
    ''' is already set.
    ''' </summary>
    Public Sub CreateMatterBasedContactsFolder(ByRef oItem As IMatterContactsOutlookItem)
        Dim sMatterTitle As String = String.Empty
        Dim vFolder As Object
        Dim i As Object
        Dim oMatterCard As OutlookEmailContactDetails

        Dim st As Stopwatch = Stopwatch.StartNew()

        Try
            If IsNothing(m_oOutlookContactsFolder) Then Exit Sub
            If oItem.IsMatterBased = False Then Exit Sub
            If Not MatterContactsFolder Is Nothing Then Exit Sub

            ' For example, MatterFileNumber 1234 gives "Matter #1234". Names are compared in upper
            ' case, so an existing folder named "matter #1234" is reused.
            sMatterTitle = $"Matter #{oItem.MatterFileNumber}"

            For Each vFolder In m_oOutlookContactsFolder.Folders
                If vFolder.Name.ToString.ToUpper = sMatterTitle.ToUpper Then
                    MatterContactsFolder = vFolder
                    Exit For
                End If
            Next

            If IsNothing(MatterContactsFolder) Then
                MatterContactsFolder = m_oOutlookContactsFolder.Folders.Add(sMatterTitle, 10)
            End If

            ' Deletes from the last index down to 1. Deleting from the front would shift the later
            ' items down and skip every other one.
            For i = MatterContactsFolder.Items.Count To 1 Step -1
                MatterContactsFolder.Items(i).Delete()
            Next i

            'Show this custom folder in Outlook's Address Book
            MatterContactsFolder.ShowAsOutlookAB = True

            ' A card with three addresses produces three contacts, all with the same name and
            ' role.
            For Each oMatterCard In Me.MatterContacts(oItem)
                For Each sAddress In oMatterCard.Addresses
                    Dim ContactItem = MatterContactsFolder.Items.Add

                    ' The salutation is removed only for FirstName. The display name below still
                    ' uses the full Description.
                    Dim contactName = GetNameWithoutSalutation(oMatterCard.Description)

                    'Check for conflicts given we're using all addresses for matter contacts
                    If MultipleMailboxes Then CheckForAddressConflict(sAddress)

                    With ContactItem
                        .Email1Address = sAddress
                        .FirstName = contactName
                        .JobTitle = oMatterCard.Role
                        .Nickname = sAddress
                        ' The first Save always happens. A second Save happens only when LEAPRole
                        ' is set, giving a display name such as "Dr Ann Lee (Vendor)".
                        .Save()

                        If Not String.IsNullOrEmpty(oMatterCard.LEAPRole) Then
                            .Email1DisplayName = $"{oMatterCard.Description} ({oMatterCard.LEAPRole})"
                            .Save()
                        End If
                    End With
                Next
            Next
        Catch ex As Exception
            ' Errors here are only logged, not shown to the user. The Finally block logs elapsed
            ' time even after an early Exit Sub.
            _logger.Error(ex)
        Finally
            st.Stop()
            _logger.AddMethodName("CreateMatterBasedContactsFolder").AddElapsedTime(st.Elapsed).Debug("Created matter based contacts folder")
        End Try
    End Sub

    Private Function GetNameWithoutSalutation(cardDescription As String) As String
        Dim contactName = cardDescription
        Try
            ' If the replace throws, for example on a Nothing description, the value assigned
            ' before the Try is returned.
            contactName = Regex.Replace(cardDescription, salutationPattern, String.Empty)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return contactName
    End Function

    Private Sub CheckForAddressConflict(ByRef sAddress As String)
        Try
            If AddressExistsInFolder(m_oOutlookContactsFolder, sAddress) = True Then
                sAddress = sAddress & "*"
            Else
                For Each oContactFolder In m_oOutlookContactsFolder.Folders
                    If AddressExistsInFolder(oContactFolder, sAddress) Then
                        sAddress = sAddress & "*"
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Function AddressExistsInFolder(oFolder As Object, sAddress As String) As Boolean
        Dim bResult As Boolean = False

        Try
            For Each oItem In oFolder.Items
                ' Skips any item whose Class is not 40 before the email properties are read.
                If oItem.Class <> 40 Then Continue For
                ' The comparison ignores case. Because Or is used, all three address slots are
                ' evaluated for every item.
                If UCase(oItem.Email1Address) = UCase(sAddress) Or
                    UCase(oItem.Email2Address) = UCase(sAddress) Or
                    UCase(oItem.Email3Address) = UCase(sAddress) Then
                    bResult = True
                    Exit For
                End If
            Next

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        ' Returns False when the scan throws part way through.
        Return bResult
    End Function

    ''' <summary>
    ''' Finds the card whose RecordId equals sCardID and writes its Order and its table's Name to
    ''' the ByRef outputs. Outputs are left as they were if the card is missing. bIsClient and oItem
    ''' are never assigned here.
    ''' </summary>
    Private Sub GetTableInformation(ByVal oCardListXML As XElement, ByVal sCardID As String,
                                    ByRef bIsClient As Boolean, ByRef sTableName As String,
                                    ByRef lTableOrder As Long, ByRef oItem As IMatterContactsOutlookItem)
        Dim oCard As XElement = Nothing
        Dim oTableXML As XElement = Nothing
        Dim sTableID As String
        sTableID = String.Empty

        Try
            ' And evaluates both sides. Because empty RecordIds are excluded, an empty sCardID
            ' matches no card.
            oCard = oCardListXML.<Card>.Where(Function(oRecord) (Not String.IsNullOrEmpty(oRecord.<RecordId>.Value) And oRecord.<RecordId>.Value = sCardID)).FirstOrDefault

            If IsNothing(oCard) Then Exit Sub

            sTableID = oCard.<Table_TableId>.Value
            ' Order is converted to Long implicitly, so a non-numeric value throws into the Catch.
            ' This assignment happens before the table ID is checked.
            lTableOrder = oCard.<Order>.Value

            If String.IsNullOrEmpty(sTableID) Then Exit Sub
            If Tools.XML.XML.LoadXMLFile(oTableXML, My.FilePaths.FilePaths.TableXML(sTableID).ToString(), False, 5, True) = LEAPFunctionResult.Failure Then Exit Sub

            sTableName = oTableXML.<Name>.Value

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' Role and LEAPRole are both taken from the table's __className. Description comes from
    ''' __userTitle when that exists, otherwise it is built by TryGetDescription.
    ''' </summary>
    Private Sub ProcessJSONPerson(ByRef oMatterContacts As List(Of OutlookEmailContactDetails),
                                  oTableJSON As Newtonsoft.Json.Linq.JObject, oPersonJSON As Newtonsoft.Json.Linq.JObject)
        Dim oOutlookContactItem = New OutlookEmailContactDetails

        Try
            With oOutlookContactItem
                .Role = oTableJSON.SelectToken("__className").ToString
                If Not IsNothing(oPersonJSON.SelectToken("__userTitle")) Then
                    .Description = oPersonJSON.SelectToken("__userTitle").ToString
                Else
                    'Any further defaults overrides have to go into the TryGetDescription function and not here.
                    .Description = TryGetDescription(oPersonJSON)
                End If
                .LEAPRole = oTableJSON.SelectToken("__className").ToString
                .Order = oTableJSON.SelectToken("__fileOrder").ToString
                .IsClient = IsCardClient(oTableJSON)

                'Add all email addresses in the array to the addresses associated with the card
                Dim oArrayOfEmailItems As Newtonsoft.Json.Linq.JToken = oPersonJSON.SelectToken("webAddressList")
                ' Keeps only entries of type "Email" with a non-empty address. A missing
                ' webAddressList throws into the Catch, so the person is not added.
                For Each oEmailItem As Newtonsoft.Json.Linq.JToken In oArrayOfEmailItems.Where(Function(oRecord As Newtonsoft.Json.Linq.JToken)
                                                                                                    If oRecord.SelectToken("type").ToString = "Email" AndAlso Not String.IsNullOrEmpty(oRecord.SelectToken("address").ToString) Then Return True Else Return False
                                                                                                End Function).ToList

                    .Addresses.Add(oEmailItem.SelectToken("address").ToString)
                Next
            End With

            'Only add into this collection if there is not a duplicate entry.
            If oMatterContacts.Contains(oOutlookContactItem, New OutlookoEmailContactDetailsComparer) = False Then oMatterContacts.Add(oOutlookContactItem)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' Joins salutation, first names and last name with spaces, skipping empty parts, then trims.
    ''' Missing salutation with "Ann" and "Lee" gives " Ann Lee", which trims to "Ann Lee". If all
    ''' parts are missing, the result is an empty string.
    ''' </summary>
    Private Function TryGetDescription(oPersonJSON As Newtonsoft.Json.Linq.JObject)
        Dim sDesc As String = String.Empty

        Try
            Dim sSal As Newtonsoft.Json.Linq.JToken = oPersonJSON.SelectToken("salutation")
            Dim sName As Newtonsoft.Json.Linq.JToken = oPersonJSON.SelectToken("firstNames")
            Dim FamilyName As Newtonsoft.Json.Linq.JToken = oPersonJSON.SelectToken("lastName")

            If Not sSal Is Nothing AndAlso Not String.IsNullOrEmpty(sSal.ToString) Then sDesc = sSal.ToString
            If Not sName Is Nothing AndAlso Not String.IsNullOrEmpty(sName.ToString) Then sDesc &= " " & sName.ToString
            If Not FamilyName Is Nothing AndAlso Not String.IsNullOrEmpty(FamilyName.ToString) Then sDesc &= " " & FamilyName.ToString
            If Not String.IsNullOrEmpty(sDesc) Then sDesc = sDesc.Trim

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return sDesc
    End Function

    ''' <summary>
    ''' Loaded from m_oMatterJSON on the first IsCardClient call and reused after that.
    ''' </summary>
    Private m_oClientList As Newtonsoft.Json.Linq.JArray = Nothing
    Private Function IsCardClient(oTableJSON As Newtonsoft.Json.Linq.JObject) As Boolean
        Dim bResult As Boolean = False

        Try
            If IsNothing(m_oClientList) Then
                m_oClientList = m_oMatterJSON.SelectToken("clientList")
            End If

            ' True when any token nested in clientList has an __id equal to the table's __id. Any
            ' exception leaves the result False.
            bResult = Not IsNothing(m_oClientList.Descendants.Where(Function(oRecord As Newtonsoft.Json.Linq.JToken) ((Not IsNothing(oRecord.SelectToken("__id"))) AndAlso (oRecord.SelectToken("__id").ToString = oTableJSON.SelectToken("__id").ToString))).FirstOrDefault)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
        Return bResult
    End Function
End Class
