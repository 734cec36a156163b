Imports BrilaTro.My
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports System.Runtime.InteropServices
Imports ElriZa.Core.Extensions
Imports BrilaTro.Tools
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Logging
Imports ElriZa.Services.DI

Namespace OfficeApplications.Outlook
    ''' <summary>
    ''' Contains all of the methods that deal with Outlook House Keeping
    ''' </summary>
    Module OutlookHouseKeeping
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("OutlookHouseKeeping")

        ''' <summary>
        ''' Members are written to the XML as their names through ToString, so renaming a member
        ''' stops existing records from matching.
        ''' </summary>
        Private Enum OutlookDeletionExceptions
            ContactFolderException = 1
            NickNameException = 2
        End Enum

        ''' <summary>
        ''' Clean Debug Emails
        ''' </summary>
        Private Sub ProcessFolder(ByRef oFolder As Object, ByRef bItemsFound As Boolean)
            Dim oMailItem As Object

            Try
                For iItemIndex As Integer = oFolder.Count To 1 Step -1
                    oMailItem = oFolder(iItemIndex)
                    Try
                        ' Items for which DateHasExpired reports DateIsEarlierThanComparer against
                        ' the fixed cutoff are left alone. A SentOn that CDate cannot convert
                        ' throws, is logged below and the loop moves on to the next item.
                        If DateHasExpired((CDate(oMailItem.SentOn)), #4/1/2016 12:00:00 PM#) = DateCompare.DateIsEarlierThanComparer Then Continue For

                        If oMailItem.Subject = "Mailing Exception Report (Header Record Delimiters)" Then
                            oMailItem.Delete()
                            bItemsFound = True
                        End If

                    Catch ex As Exception
                        ' Errors on one item are logged and do not stop the remaining items.
                        _logger.Error(ex)
                    End Try
                Next
            Catch ex As Exception
                _logger.Error(ex)
            End Try
        End Sub


        ''' <summary>
        ''' Cleans debug emails from SendItems folder of Outlook
        ''' </summary>
        Public Function CleanDebugEmails() As LEAPFunctionResult
            ' Stays Failure unless every step completes. ProcessFolder logs its own errors, so
            ' they never turn the result into Failure.
            Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim sLogInfo As String = ""
            Dim bItemsFound As Boolean = False

            Try
                With Outlook.OutlookSentItems
                    Dim oFolder As Object

                    oFolder = .Items
                    ProcessFolder(oFolder, bItemsFound)
                    .Items = oFolder
                End With

                ' Deleted Items are searched only when Sent Items had matches, since deleted
                ' reports land there and are removed on this second pass.
                If bItemsFound Then
                    With Outlook.OutlookDeletedItems
                        Dim oFolder As Object

                        oFolder = .Items
                        ProcessFolder(oFolder, bItemsFound)
                        .Items = oFolder
                    End With
                End If

                'Reset this setting so we don't send an email every time LEAP closes.
                My.AutomationSettings.DebugEmailsSentForUser = False
                eResult = LEAPFunctionResult.Success
            Catch ex As Exception
                _logger.Error(ex)
            End Try

            sLogInfo = String.Format("Clean Debug Emails: {0}", eResult.ToString)
            If eResult = LEAPFunctionResult.Success Then
                _logger.Info(sLogInfo)
            Else
                _logger.Error(sLogInfo)
            End If

            Return eResult
        End Function

        ''' <summary>
        ''' Clean the Contacts Folder of Outlook
        ''' </summary>
        Public Function CleanContactsFolder() As LEAPFunctionResult
            Dim sLogInfo As String = String.Empty
            Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oExceptions As New List(Of String)

            Try
                RemoveContactsFolder(Outlook.OutlookApplication.Session.GetDefaultFolder(olFolderContacts), oExceptions)

                ' The first pass runs before the recorded exceptions are loaded, so it attempts
                ' every Matter folder; only the second pass checks the recorded entry IDs.
                GetExceptions(oExceptions, OutlookDeletionExceptions.ContactFolderException)

                RemoveContactsFolder(Outlook.OutlookApplication.Session.GetDefaultFolder(olFolderDeletedItems), oExceptions)

                eResult = LEAPFunctionResult.Success
            Catch ex As Exception
                _logger.Error(ex)
            End Try

            sLogInfo = String.Format("Clean LEAP Matter Contacts Folder: {0}", eResult.ToString)

            If eResult = LEAPFunctionResult.Success Then
                _logger.Info(sLogInfo)
            Else
                _logger.Error(sLogInfo)
            End If

            _logger.Debug(String.Format("RemoveExcessContactsFolders: {0}", eResult))

            Return eResult
        End Function

        ''' <summary>
        ''' Used to recurse through the folders in the Contacts into the Child folders.
        ''' </summary>
        ''' <param name="oParentFolder">Outlook folder to process.  Under normal circumstances, this parm should be Contacts.</param>
        ''' <remarks>This function is setup in a revcursive way which will allow us to look at child folders if required.</remarks>
        Private Sub RemoveContactsFolder(ByVal oParentFolder As Object, ByVal oExceptions As List(Of String))
            Try
                ' Folders are walked from the last index down to 1 because each delete shifts the
                ' later folders down; counting upwards would skip the folder after each deleted
                ' one.
                For iFolderIndex As Integer = oParentFolder.Folders.Count To 1 Step -1
                    DeleteContactFolder(oParentFolder.Folders(iFolderIndex), True, oExceptions)
                Next

            Catch ex As Exception
                _logger.Error(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Deletes a Matter Contact's Folder
        ''' </summary>
        Public Sub DeleteContactFolder(ByVal oFolder As Object, ByVal bOnStartUp As Boolean, ByVal oExceptions As List(Of String))
            Try
                If Not oFolder.Name.ToString.StartsWith("Matter #") Then Return

                'We check the exceptions, and see if we should skip this folder
                For Each sEntryID As String In oExceptions
                    If oFolder.EntryID = sEntryID Then Return
                Next

                _logger.Debug(String.Format("CleanContactsFolder: {0}", oFolder.Name))
                oFolder.Delete()

            Catch ex As Exception
                _logger.Error(ex)
                ' The entry ID is recorded so later startup runs skip it. If reading EntryID
                ' throws here as well, the exception leaves this method.
                AddToCleanUpExceptions(oFolder.EntryID.ToString, OutlookDeletionExceptions.ContactFolderException)
            End Try
        End Sub

        ''' <summary>
        ''' Gets or creats the <Exceptions> XML file, which will tell us what folders or contacts we should skip when removing them.
        ''' </summary>
        Private Function GetOutlookExceptionsXml() As XElement
            Dim OutlookExceptionsXml As XElement = Nothing

            Try
                ' A missing or unreadable file leads to a new empty root being saved over the same
                ' path.
                If FilePaths.FilePaths.OutlookExceptionsXML.Exists Then
                    Try
                        OutlookExceptionsXml = XElement.Load(FilePaths.FilePaths.OutlookExceptionsXML.ToString)
                    Catch ex As Exception
                        _logger.Error(ex)
                    End Try
                End If

                If IsNothing(OutlookExceptionsXml) Then
                    OutlookExceptionsXml = New XElement("OutlookExceptions")
                    OutlookExceptionsXml.Add("")
                    OutlookExceptionsXml = New XElement(OutlookExceptionsXml)
                    XML.SaveXML(FilePaths.FilePaths.OutlookExceptionsXML.FullName, OutlookExceptionsXml)
                End If

            Catch ex As Exception
                _logger.Error(ex)
                ' On this path Nothing is returned, and callers fail on their first member access
                ' inside their own Try.
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            Return OutlookExceptionsXml
        End Function

        ''' <summary>
        ''' Adds this contact folder entry ID to the OutlookExceptions.xml when the contact folder is unable to delete on startup
        ''' </summary>
        Private Sub AddToCleanUpExceptions(ByVal sEntryID As String, ByVal oExceptionType As OutlookDeletionExceptions)
            Dim OutlookExceptionsXml As XElement = Nothing
            Dim oExceptionsXml As XElement = Nothing

            Try
                OutlookExceptionsXml = GetOutlookExceptionsXml()

                ' The Exceptions container is created on first use; the file is saved only when a
                ' new ID is added.
                If OutlookExceptionsXml.Elements("Exceptions").Count = 0 Then
                    OutlookExceptionsXml.Add(New XElement("Exceptions", ""))
                End If

                oExceptionsXml = OutlookExceptionsXml.Elements("Exceptions").FirstOrDefault

                ' The check looks at every descendant value regardless of its Type attribute, so
                ' an ID already recorded under one type is not added again under the other.
                If Not EntryIdExists(sEntryID, oExceptionsXml) Then
                    oExceptionsXml.Add(New XElement("ID", sEntryID, New XAttribute("Type", oExceptionType.ToString)))
                    XML.SaveXML(FilePaths.FilePaths.OutlookExceptionsXML.FullName, OutlookExceptionsXml)
                End If

            Catch ex As Exception
                _logger.Error(ex)
            Finally
                OutlookExceptionsXml = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Checks if the EntryId already exist in list. This is a precaution so that we don't add the same Id multiple times
        ''' </summary>
        ''' <param name="sEntryID">Entry ID to check</param>
        Private Function EntryIdExists(sEntryID As String, exceptions As XElement) As Boolean
            Dim exists As Boolean = False

            Try
                If exceptions IsNot Nothing AndAlso exceptions.Descendants.Where(Function(record) record.Value = sEntryID).Any Then
                    exists = True
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try

            Return exists
        End Function


        ''' <summary>
        ''' Gets the OutlookExceptions.xml exceptions list to skip removing contact folders on startup.
        ''' </summary>
        Private Sub GetExceptions(ByRef oExceptions As List(Of String), ByVal oType As OutlookDeletionExceptions)
            Dim OutlookExceptionsXml As XElement = Nothing

            Try
                ' Any legacy Exceptions block is removed from AutomationSettings.xml each time
                ' exceptions are read.
                ClearExceptionsFromAutomationSettings()
                OutlookExceptionsXml = GetOutlookExceptionsXml()

                ' A node that is not an element, or an element without a Type attribute, throws
                ' and ends the loop, leaving oExceptions with only the IDs read before it.
                For Each oNode In OutlookExceptionsXml.Elements("Exceptions").Nodes
                    If CType(oNode, XElement).Attribute("Type").Value = oType.ToString Then oExceptions.Add(CType(oNode, XElement).Value)
                Next

            Catch ex As Exception
                _logger.Error(ex)
            Finally
                OutlookExceptionsXml = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Clears the Exceptions XML from the AutomationSettings.xml file.
        '''   Originally we put the Contact Folder Exceptions in the AutomationSettings.  Now we have broken them out to their own file.
        ''' </summary>
        Private Sub ClearExceptionsFromAutomationSettings()
            Dim Root As XElement = Nothing

            Try
                Root = My.AutomationSettings.GetAutomationSettingsXml

                ' Elements never returns Nothing, so the Count test decides whether the settings
                ' file is rewritten.
                If Root.Elements("Exceptions") IsNot Nothing AndAlso Root.Elements("Exceptions").Count <> 0 Then
                    _logger.Debug("Clearing <Exceptions> out of AutomationSettings.xml")
                    Root.Elements("Exceptions").Remove()

                    XML.SaveXML(FilePaths.FilePaths.AutomationSettingsXML.FullName, Root)
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Sees if we need to remove a Matter Contacts Folder
        ''' </summary>
        Public Sub CheckIfWeRemoveOutlookFolder(sMatterFileNumber As String, oItem As Object)
            Dim oFolder As Object = Nothing
            Dim sCheckFolderName As String = String.Format("{0}{1}", "Matter #", sMatterFileNumber)

            Try
                If ContactsFolderInUse(sMatterFileNumber, oItem) Then Return

                For Each oSearchFolder In Outlook.OutlookApplication.Session.GetDefaultFolder(olFolderContacts).Folders
                    ' The name match here ignores case, but DeleteContactFolder's "Matter #"
                    ' prefix check is case-sensitive, so a folder found in a different case is not
                    ' deleted.
                    If oSearchFolder.Name.ToString.ToUpper = sCheckFolderName.ToUpper Then
                        oFolder = oSearchFolder
                        Exit For
                    End If
                Next

                If IsNothing(oFolder) Then Return

                ' An empty exceptions list is passed, so recorded exceptions are not consulted for
                ' this removal.
                DeleteContactFolder(oFolder, False, New List(Of String))
            Catch ex As Exception
                _logger.Error(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Checks if another email item is using the same matter contacts folder. Don't delete the contacts folder in case of that
        ''' </summary>
        ''' <param name="sMatterFileNumber">Matter File Number to check</param>
        ''' <returns>Indicates is the contact folder is in use or not</returns>
        Public Function ContactsFolderInUse(sMatterFileNumber As String, oItem As Object) As Boolean
            Dim isFolderInUse As Boolean = False

            Try
                ' An empty file number reports the folder as not in use, so the caller goes on to
                ' look for a folder named exactly "Matter #".
                If String.IsNullOrEmpty(sMatterFileNumber) Then
                    'File Number should not be empty. We should not be here
                    Return isFolderInUse
                End If

                For Each KeyEntry As DictionaryEntry In Outlook.EmailCollection
                    With CType(KeyEntry.Value, PelvaVik)
                        If .MatterFileNumber = sMatterFileNumber Then
                            ' The item being closed is excluded by reference identity, so only
                            ' other open items for the same matter keep the folder.
                            If .MailItem Is oItem Then Continue For

                            _logger.Debug("Another email for the same matter is open. Not deleteting contacts folder")

                            isFolderInUse = True
                            Return isFolderInUse
                        End If
                    End With
                Next

                For Each KeyEntry As DictionaryEntry In Outlook.LEAPAppointmentCollection
                    With CType(KeyEntry.Value, LEAPAppointment)
                        If .MatterFileNumber = sMatterFileNumber Then
                            If .AppointmentItem Is oItem Then Continue For

                            _logger.Debug("Another appointment for the same matter is open. Not deleteting contacts folder")

                            isFolderInUse = True
                            Return isFolderInUse
                        End If
                    End With
                Next

                For Each KeyEntry As DictionaryEntry In Outlook.SuperDiaryAPIAppointmentCollection
                    Dim oAppointment As SuperDiaryAPIAppointment = CType(KeyEntry.Value, SuperDiaryAPIAppointment)

                    If oAppointment.MatterGUID.ToString = sMatterFileNumber AndAlso oAppointment.AppointmentItem IsNot oItem Then
                        _logger.Debug("Another appointment for the same matter is open. Not deleteting contacts folder")

                        isFolderInUse = True
                        Return isFolderInUse
                    End If
                Next
            Catch ex As Exception
                _logger.Error(ex)
            End Try

            Return isFolderInUse
        End Function


        ''' <summary>
        ''' Clear LEAP Matter Based Cache
        ''' </summary>
        Private Function GetTablesList(ByRef oTableNames As List(Of String)) As LEAPFunctionResult
            Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oTables As List(Of ElriZa.Services.Contracts.Models.TableListDTO)

            Try
                ' Result blocks until the task finishes, and a failure arrives wrapped in an
                ' AggregateException, which the catch below logs.
                oTables = ServiceLocator.Resolve(Of ISqliteTableListService)().GetTableList().Result

                If Not oTables Is Nothing Then
                    _logger.Debug("Creating list of ZendaLio...")

                    For Each oTable In oTables
                        If Not String.IsNullOrWhiteSpace(oTable.Name) Then
                            ' Names are wrapped in parentheses before matching, e.g. table "1234"
                            ' becomes "(1234)", which matches a nickname named "Jo Smith (1234)"
                            ' through Contains.
                            oTableNames.Add(String.Format("({0})", oTable.Name))
                        End If
                    Next

                    _logger.Debug(String.Format("LEAP Table List Count: {0}", oTableNames.Count))

                    ' Success only needs a non-null list; with an empty list no nickname can
                    ' match, so nothing is removed.
                    eResult = LEAPFunctionResult.Success
                End If

            Catch ex As Exception
                _logger.Error(ex)
            End Try

            Return eResult
        End Function

        ''' <summary>
        ''' Clear LEAP Matter Based Cache
        ''' </summary>
        Public Function ClearMatterBasedCache() As LEAPFunctionResult
            Dim sLogInfo As String = String.Empty
            Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oTableNames As New List(Of String)
            Dim RDONicknames As Object = Nothing
            Dim RDONickname As Object = Nothing
            Dim iCounter As Integer = 1
            Dim oExceptions As New List(Of String)

            'Timing code
            Dim sW As New Stopwatch
            sW.Start()


            Try
                ' Exit Try leaves eResult as Failure and skips the rest of the cleanup.
                If GetTablesList(oTableNames) = LEAPFunctionResult.Failure Then Exit Try

                GetExceptions(oExceptions, OutlookDeletionExceptions.NickNameException)

                'Getting the Outlook RDO Nicknames in our list
                RDONicknames = Outlook.RDOSession.GetNicknames

                If My.OutlookSettings.OutlookDebugMode Then
                    _logger.Debug("Starting LEAP Matter Based Cache Clean...")
                    _logger.Debug(String.Format("RDONicknames Count: {0}", RDONicknames.Count))
                End If

                ' An empty nickname cache exits with eResult still Failure.
                If RDONicknames.Count = 0 Then Exit Try

                For iCounter = 1 To RDONicknames.Count
                    RDONickname = RDONicknames(iCounter)

                    Dim sNickName As String = RDONickname.Name
                    Dim sRecordFound As String = (From oRecord As String In oTableNames Where sNickName.Contains(oRecord)).FirstOrDefault

                    If My.OutlookSettings.OutlookDebugMode Then
                        _logger.Debug(String.Format("RDONickname {0}: {1} (Remove: {2})", iCounter, RDONickname.Name, Not String.IsNullOrEmpty(sRecordFound)))
                    End If

                    If Not String.IsNullOrEmpty(sRecordFound) AndAlso Not oExceptions.Contains(RDONickname.EntryID) Then
                        ' RDONicknames is passed ByRef so that DeleteNickName can replace it with
                        ' a freshly loaded collection after a removal.
                        Dim iCountBefore As Integer = RDONicknames.Count
                        DeleteNickName(RDONickname, iCounter, RDONicknames)
                        ' The next nickname now sits at this index, so it is read again.
                        If RDONicknames.Count < iCountBefore Then iCounter -= 1
                    End If

                    ' The For bound was fixed when the loop started, but removals shrink the
                    ' reloaded collection, so the loop stops once iCounter reaches the current
                    ' count instead of indexing past the end.
                    If iCounter >= RDONicknames.Count Then Exit For
                Next

                'Sometimes RDO items from LEAP make it into the deleted items folder.  Here we catch up on matter based contacts
                'that failed to delete before, to make sure they are really deleted.
                Dim oDeletedItems As Object = Outlook.OutlookDeletedItems.Items
                For iItemIndex As Integer = oDeletedItems.Count To 1 Step -1
                    Dim oItem As Object = oDeletedItems(iItemIndex)
                    ' AndAlso stops Email1DisplayName from being read on items whose Class is not
                    ' 40.
                    If oItem.Class = 40 AndAlso Not String.IsNullOrEmpty((From oRecord As String In oTableNames Where oItem.Email1DisplayName.Contains(oRecord)).FirstOrDefault) Then
                        oItem.Delete()
                    End If
                Next

                sW.Stop()

                eResult = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex)
            End Try

            sLogInfo = String.Format("Clear LEAP Matter Contacts Contacts Cache: {0}", eResult.ToString)
            If eResult = LEAPFunctionResult.Success Then
                _logger.Info(sLogInfo)
            Else
                _logger.Error(sLogInfo)
            End If

            _logger.Debug(String.Format("ClearMatterBasedCache: {0}", eResult))
            _logger.Debug(String.Format("ClearMatterBasedCache Time Elapsed: {0}", sW.Elapsed.TotalSeconds))

            ' RDONicknames stays Nothing when the run stopped before the cache was loaded.
            If Not IsNothing(RDONicknames) AndAlso My.OutlookSettings.OutlookDebugMode Then
                _logger.Debug(String.Format("RDONicknames Count: {0}", RDONicknames.Count))
            End If

            Return eResult
        End Function

        ''' <summary>
        ''' Deletes the NickName from RDO's Nick Name cache.
        ''' </summary>
        ''' <param name="oNickName">Nick Name Object</param>
        ''' <param name="iCounter">Nick Name Object Counter</param>
        ''' <param name="oNicknames">RDO Nicknames base object</param>
        Private Sub DeleteNickName(oNickName As Object, iCounter As Integer, ByRef oNicknames As Object)
            ' Name and EntryID are read before the Try so both are still available for the failure
            ' log and the exceptions record.
            Dim sNickName As String = oNickName.Name
            Dim sEntryID As String = oNickName.EntryID

            Try
                ' Removal is by position and is persisted by Save; the refreshed collection is
                ' loaded only after both succeed.
                oNicknames.Remove(iCounter)
                oNicknames.Save()

                If My.OutlookSettings.OutlookDebugMode Then _logger.Debug(String.Format("Successfully removed: {0} ({1})", sNickName, sEntryID))

                ' The collection is reloaded after saving so the caller's loop indexes the cache
                ' as it now stands, not the copy the removal was made from.
                oNicknames = Outlook.RDOSession.GetNicknames
            Catch ex As Exception
                _logger.Error(ex, String.Format("Could not remove: {0} ({1})", sNickName, sEntryID))
                ' The nickname's EntryID is recorded so that later runs skip it at the check
                ' before DeleteNickName.
                AddToCleanUpExceptions(sEntryID, OutlookDeletionExceptions.NickNameException)
            End Try
        End Sub
    End Module
End Namespace
