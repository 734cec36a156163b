Imports System.Linq
Imports System.Collections.Generic


Imports System.Xml


Imports System.Diagnostics
Imports ElriZa.Utilities
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Logging
Imports System.Runtime.InteropServices
Imports BrilaTro.OfficeApplications.Outlook

Partial Public Class PelvaVik
    Implements IDisposable, IMatterContactsOutlookItem

    ''' <param name="sPropertyName">The custom property to retrieve</param>
    ''' <returns>True if successful, otherwise False</returns>
    ''' <remarks>
    ''' Currently only convers MatterFileNumber user field
    ''' </remarks>
    Private Function ConvertUserProperty(ByVal sPropertyName As String) As Boolean
        ' Moves a user property into a custom property. Returns False for an empty name, a
        ' missing property or any logged error. Both COM objects are released in Finally.
        Dim bReturn As Boolean = False
        Dim oUserProperty As Object = Nothing
        Dim oUserProperties As Object = Nothing

        Try
            'Can't do anything without this
            If String.IsNullOrEmpty(sPropertyName) Then
                Exit Try
            End If

            oUserProperties = MailItem.UserProperties

            oUserProperty = oUserProperties.Find(sPropertyName)

            If IsNothing(oUserProperty) Then
                Exit Try
            End If

            'Save in custom property
            SetCustomProperty(sPropertyName, oUserProperty.Value)

            ' Deleted only after SetCustomProperty succeeds, so a failure while copying leaves
            ' the original user property in place.
            oUserProperty.Delete()

            bReturn = True

        Catch ex As Exception
            _logger.Error(ex)

        Finally
            If Not IsNothing(oUserProperties) Then
                ElriZa.Services.Utils.ComObjects.Release(oUserProperties)
            End If
            If Not IsNothing(oUserProperty) Then
                ElriZa.Services.Utils.ComObjects.Release(oUserProperty)
            End If
            oUserProperties = Nothing
            oUserProperty = Nothing
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Save Attachments directly to the current item
    ''' </summary>
    ''' <param name="oXML">XML Documents containing Attachment Information</param>
    ''' <returns>LEAPFunctionResult</returns>
    ''' <remarks></remarks>
    Private Function AddAttachmentsFromXML(ByVal oXML As XElement) As LEAPFunctionResult
        Dim oRequestFiles As FileRequest = Nothing
        Dim oDeletetor As New Deletetor()
        Dim eReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim stopwatch As Stopwatch = Stopwatch.StartNew()
        'Keeping this declaration here to avoid *double* casting
        Dim oItems As New List(Of XElement)
        Dim bDisplayWarning As Boolean = False

        Try

            Dim oItemsCleansed = From oCriteria In oXML.Elements("EmailInformation").Elements("Items").Elements("Item")
                Select oCriteria

            ' A request with no Item elements succeeds without fetching anything.
            If oItemsCleansed.Count = 0 Then
                eReturn = LEAPFunctionResult.Success
                Exit Try
            End If

            oItems = (From oCriteria In oItemsCleansed
                      Where Not String.IsNullOrEmpty(oCriteria.Value)).ToList()

            ' The status form is shown only when at least one Item element has an empty
            ' value, and the Finally block removes it only in that case.
            bDisplayWarning = (oItemsCleansed.Count <> oItems.Count)
            If bDisplayWarning Then
                Tools.StatusForm.StatusFormShow("Adding attachments. Please wait ...")
            End If

            oRequestFiles = New FileRequest(MatterGUID)
            ' Only Item elements with a value go into the request.
            For Each oItem In oItems
                oRequestFiles.InputRecords.Add(oItem)
            Next

            ' UCase makes the format match case-insensitive.
            Dim sFormat As String = UCase(oXML.Elements("EmailInformation").Elements("Format").Value)

            If sFormat = "PDF" Then
                oRequestFiles.OutputFormat = FileRequest.FileRequestFormat.PDF

                ' Secure is read only for PDF output; other formats ignore it.
                oRequestFiles.AddSecurity = oXML.Elements("EmailInformation").Elements("Secure").Value.ToBoolean()

            End If

            'DeleteTor - Add to delete the request directoy
            oDeletetor.AddDirectory(oRequestFiles.OutputDirectory.FullName)

            'Added icard parameter to call
            If oRequestFiles.GetFiles(True, IsCardBased) <> LEAPFunctionResult.Success Then
                _logger.Debug("GetFiles() failed.")
                Exit Try
            End If

            ' Built from InputRecords in order, so each name lines up with the file fetched
            ' for the same record.
            Dim displayNameList = GetDisplayNameList(oRequestFiles)
            If Not displayNameList.Any() Then
                'Fatal error
                Throw New BrilaTroException("Failed to add attachments to email",
                    New Exception("GetDisplayNameList returned empty list"))
            End If

            InsertAttachment.RenameFilesAndAttach(MailItem, oRequestFiles, displayNameList)

            eReturn = LEAPFunctionResult.Success
        Catch ex As Exception
            ' Every failure is rethrown as BrilaTroException, including the one
            ' raised for an empty name list, so that one ends up wrapped twice. Because this
            ' throws, the timing log below is written only when no exception occurs.
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            If bDisplayWarning Then
                Tools.StatusForm.StatusFormRemoveLastMessage()
            End If
            ' The request directory was queued before GetFiles, so it is deleted on success,
            ' on failure and on exceptions alike.
            oDeletetor.Start()
            If Not IsNothing(oRequestFiles) Then
                oRequestFiles.Dispose()
                oRequestFiles = Nothing
            End If
            oItems = Nothing
        End Try

        stopwatch.Stop()
        _logger.Debug(String.Format("AddAttachmentsFromXML: {0} ({1})", eReturn, stopwatch.Elapsed))
        Return eReturn

    End Function

    Private Function GetDisplayNameList(ByVal oRequestFiles As FileRequest) As List(Of String)
        Dim displayNamesList As New List(Of String)

        Try
            For i = 0 To oRequestFiles.InputRecords.Count - 1
                Dim xmlRecord = oRequestFiles.InputRecords(i)
                ' The Name attribute is preferred. If it is blank, the text after the last
                ' backslash in the value is used, e.g. "C:\Docs\Letter.docx" gives
                ' "Letter.docx". Invalid characters become "_" either way.
                Dim displayName = Tools.FileSystem.FileSystem.RemoveInvalidCharsFromFilename(xmlRecord.@Name, "_"c)

                If String.IsNullOrWhiteSpace(displayName) Then
                    Dim fileName As String

                    Dim pos = xmlRecord.Value.LastIndexOf("\", StringComparison.InvariantCultureIgnoreCase)
                    If pos <> -1 Then
                        fileName = xmlRecord.Value.Substring(pos + 1)
                    Else
                        fileName = xmlRecord.Value
                    End If

                    displayName = Tools.FileSystem.FileSystem.RemoveInvalidCharsFromFilename(fileName, "_"c)
                End If


                ' Suffixes are checked against names already produced, so the list keeps one
                ' unique name per input record, in record order.
                displayName = InsertAttachment.AddDisplayNameSuffixForDuplicates(displayNamesList, displayName)

                displayNamesList.Add(displayName)
            Next

        Catch ex As Exception
            _logger.Error(ex)
            ' Any error discards the whole list and returns an empty one, which
            ' AddAttachmentsFromXML treats as fatal rather than attaching only some files.
            displayNamesList = Enumerable.Empty(Of String)().ToList()
        End Try


        Return displayNamesList
    End Function

    ''' <summary>
    ''' Add the item to MailCache
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddOrUpdateMailCacheDetails()
        Try
            ' This is a new email being assigned to a matter close to the matter tree
            ' during processing of compare mail, the mail details are matched to the input mail and saved on the input mail as user properties
            ' when the email is further assigned, there is no need to add it again as it is already added from the previous processing or
            ' as the user properties on the input mail item and hence retrieve them
            ' only update the matter details which may have changed
            If Not String.IsNullOrEmpty(m_oMailItem.EntryId) AndAlso
                       Outlook.OutlookApplication.ActiveExplorer.Selection(1).EntryId = m_oMailItem.EntryId Then
                'Try to get it from liveemaildetails; if not exists then get it from user property and save to live email details (this will happen in case of matter tree)
                Outlook.AddPreviousPelvaVikMatterDetails(m_oMailItem)
            Else
                ' Only an existing cache entry with this DocumentGUID gets its matter fields
                ' updated. If there is no entry, nothing is added.
                Dim oPelvaVikInfo = Outlook.OpenedPelvaVikMatterDetails.Where(
                    Function(e) e.DocumentGUID = Me.DocumentGUID).FirstOrDefault()

                If oPelvaVikInfo IsNot Nothing Then
                    oPelvaVikInfo.MatterGuid = Me.MatterGUID
                    oPelvaVikInfo.MatterFileNumber = Me.MatterFileNumber
                    oPelvaVikInfo.IsBillable = Me.IsBillable
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Method for setting localised category assigned to leap emails
    ''' </summary>
    ''' <remarks>
    ''' This condition is only used when OutlookSettings.AssignLeapCategoryToEmails  is turned On.
    ''' The purpose of this method is to update either the Categories TextBox of Converted Email UI
    ''' and the Assign To Matter UI
    ''' </remarks>
    Public Sub SetLeapCategory()

        ' Does nothing unless AssignLeapCategoryToEmails is on.
        If My.OutlookSettings.AssignLeapCategoryToEmails Then


            Dim oCategories As String
            '2012-05-15 - Category converted for localisation


            oCategories = MailItem.Categories

            If String.IsNullOrEmpty(oCategories) Then
                MailItem.Categories = "LEAP"
            Else
                ' Contains is a case-sensitive substring test, so a category such as "LEAPX"
                ' also counts as already present.
                If Not oCategories.Contains("LEAP") Then
                    MailItem.Categories = String.Format("{0} , {1}", MailItem.Categories, _
                                                        "LEAP")
                End If


            End If

        End If

    End Sub
    ''' <summary>
    ''' Removes the Leap Category vaule from Office Object 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemoveLeapCategory()

        Dim oCategories As String = MailItem.Categories

        ' Nothing to remove from an empty category list.
        If String.IsNullOrEmpty(oCategories) Then
            Exit Sub
        End If

        '2012-05-15 - Category converted for localisation
        If Not oCategories.Contains("LEAP") Then
            Exit Sub
        End If

        Dim oCategoriesArray As List(Of String)

        ' Splitting on "," and trimming handles both the " , " written by SetLeapCategory and
        ' the ", " written here.
        oCategoriesArray = oCategories.Split(",").Select(Function(c) c.Trim()).ToList()
        ' Only the first exact, case-sensitive "LEAP" entry is removed. If the earlier
        ' Contains matched only a longer name, the list is rewritten unchanged apart from
        ' separators.
        oCategoriesArray.Remove("LEAP")

        MailItem.Categories = String.Join(", ", oCategoriesArray.ToArray())

    End Sub

    Private Sub RemoveMatterDetails_Draft(ByVal oMatterGUID As System.Guid, _
                                          ByVal oDocumentGUID As System.Guid)

        'Get ready for the worst
        Dim originalMoveAssignedEmail As Boolean = My.OutlookSettings.MoveAssignedEmail
        Dim originalCloseAssignedEmail As Boolean = My.OutlookSettings.CloseAssignedEmail

        Try

            'Connected to Office. Is my local mailbox being used?
            If Not CheckMailParentForUsersMailbox() Then
                My.OutlookSettings.MoveAssignedEmail = False
                My.OutlookSettings.CloseAssignedEmail = False
            End If

            'ADDED 2012-02-03 - If this is being saved from the front end, re-save the email
            If IsOpenedFromMailbox Then
                ' Saved before EntryID and ReceivedTime are read for the remove XML.
                TrySaveMailItem(m_oMailItem)
            End If

            Dim originalReceivedTime = MailItem.ReceivedTime

            'Jump NOW to XML

            '2013-07-17 - Read OutlookSetting and send remove XML if parameter is appropriate
            If Not Me.FrontEndReplyOrForward And Not Me.NotSavedToFrontEnd Then
                ' No remove XML is sent for front-end replies or forwards, or for items not
                ' saved to the front end. The event and cache removal below still run.
                OutlookLeapMarkup.SendPelvaVikRemoveXML(oMatterGUID, oDocumentGUID, _
                                                         MailItem.EntryID, originalReceivedTime)

            End If

            RaiseEvent MatterDetailsChanged(m_oMailItem)

            Outlook.EmailCollection.Remove(oDocumentGUID)
            Outlook.RemoveFromOpenedPelvaVikMatterDetails(oDocumentGUID)

            ' Marks the item so it is not assigned to a matter again.
            DoNotAssignToMatter = True

            'This item needs to be closed
            If My.OutlookSettings.CloseAssignedEmail Then
                ' Drafts are only ever closed, never moved. Close(0) saves changes before
                ' closing.
                MailItem.Close(0)
                Finalize()
            End If
        Finally
            My.OutlookSettings.MoveAssignedEmail = originalMoveAssignedEmail
            My.OutlookSettings.CloseAssignedEmail = originalCloseAssignedEmail
        End Try

    End Sub

    ''' <summary>
    ''' Clean up received items based on setting.
    ''' </summary>
    ''' <remarks> </remarks>
    Private Sub RemoveMatterDetails_Received(ByVal oMatterGUID As System.Guid, _
                                             ByVal oDocumentGUID As System.Guid)
        'Get ready for the worst
        Dim originalMoveAssignedEmail As Boolean = My.OutlookSettings.MoveAssignedEmail
        Dim originalCloseAssignedEmail As Boolean = My.OutlookSettings.CloseAssignedEmail

        Try

            'Connected to Office. Is my local mailbox being used?
            If Not CheckMailParentForUsersMailbox() Then
                My.OutlookSettings.MoveAssignedEmail = False
                My.OutlookSettings.CloseAssignedEmail = False
            End If

            'ADDED 2012-02-03 - If this is being saved from the front end, re-save the email
            If IsOpenedFromMailbox Then
                TrySaveMailItem(m_oMailItem)
            End If

            'Jump NOW to XML

            Dim originalReceivedTime

            '2013-07-17 - Read OutlookSetting and send remove XML if parameter is appropriate
            If Not Me.FrontEndReplyOrForward And Not Me.NotSavedToFrontEnd Then
                ' ReceivedTime is read only when the remove XML is actually sent.
                originalReceivedTime = MailItem.ReceivedTime
                OutlookLeapMarkup.SendPelvaVikRemoveXML(oMatterGUID, oDocumentGUID, _
                    MailItem.EntryID, originalReceivedTime)

            End If

            RaiseEvent MatterDetailsChanged(m_oMailItem)

            Outlook.EmailCollection.Remove(oDocumentGUID)
            Outlook.RemoveFromOpenedPelvaVikMatterDetails(oDocumentGUID)

            'This item needs to be closed
            If My.OutlookSettings.MoveAssignedEmail Then   'setting to move mail to sent item to true/false based on value in OutlookSettings.MoveAssignedEmail
                ' The folder name is compared case-insensitively. The item is moved only when
                ' it is outside the Inbox and opened from the mailbox; otherwise it is just
                ' closed. Folder 6 is the default Inbox.
                If MailItem.Parent().Name.ToString.ToUpper() <> "INBOX".ToUpper AndAlso IsOpenedFromMailbox Then
                    MailItem.Move(Outlook.OutlookApplication.Session.GetDefaultFolder(6))
                Else
                    MailItem.Close(0)
                End If
                Finalize()
            ElseIf My.OutlookSettings.CloseAssignedEmail Then   ' dont close until item is moved else settings overrite each other
                MailItem.Close(0)
                Finalize()
            End If

        Finally
            My.OutlookSettings.MoveAssignedEmail = originalMoveAssignedEmail
            My.OutlookSettings.CloseAssignedEmail = originalCloseAssignedEmail
        End Try

    End Sub

    ''' <summary>
    '''     Remove Assigned Matter Details Sent Items
    ''' </summary>
    ''' <remarks> Added folder comparison </remarks>
    Private Sub RemoveMatterDetails_Sent(ByVal oMatterGUID As System.Guid, _
                                         ByVal oDocumentGUID As System.Guid)

        'Get ready for the worst
        Dim originalMoveAssignedEmail As Boolean = My.OutlookSettings.MoveAssignedEmail
        Dim originalCloseAssignedEmail As Boolean = My.OutlookSettings.CloseAssignedEmail

        Try

            'Connected to Office. Is my local mailbox being used?
            If Not CheckMailParentForUsersMailbox() Then
                My.OutlookSettings.MoveAssignedEmail = False
                My.OutlookSettings.CloseAssignedEmail = False
            End If

            ' Only sent items send the remove XML. It must go out before the save below,
            ' because saving does not keep the EntryID.
            If MailItem.Sent = True Then
                '----SendPelvaVikRemoveXML Uses EntryID, save data and event handlers do not preserve EntryID
                Dim originalReceivedTime = MailItem.ReceivedTime

                OutlookLeapMarkup.SendPelvaVikRemoveXML(oMatterGUID, oDocumentGUID, _
                    MailItem.EntryID, originalReceivedTime)
            End If

            If MailItem.Sent = False Then
                ' An unsent item is given Sent Items (default folder 5) as its save folder. It
                ' is otherwise left in the caches and is neither saved nor closed.
                MailItem.SaveSentMessageFolder = Outlook.OutlookApplication.Session.GetDefaultFolder(5)
            End If

            'This item is in the sent folder
            If MailItem.Sent = True Then

                If IsOpenedFromMailbox Then
                    TrySaveMailItem(m_oMailItem)
                End If

                RaiseEvent MatterDetailsChanged(m_oMailItem)

                Outlook.EmailCollection.Remove(oDocumentGUID)
                Outlook.RemoveFromOpenedPelvaVikMatterDetails(oDocumentGUID)

                If My.OutlookSettings.MoveAssignedEmail Then
                    ' Same move-or-close rule as received mail, checked against the Sent Items
                    ' folder name.
                    If MailItem.Parent().Name.ToString.ToUpper() <> "SENT ITEMS".ToUpper() _
                            AndAlso IsOpenedFromMailbox Then
                        MailItem.Move(Outlook.OutlookApplication.Session.GetDefaultFolder(5))
                    Else
                        MailItem.Close(0)
                    End If
                    Finalize()
                ElseIf My.OutlookSettings.CloseAssignedEmail Then
                    MailItem.Close(0)
                    Finalize()
                End If

            End If
        Finally
            My.OutlookSettings.MoveAssignedEmail = originalMoveAssignedEmail
            My.OutlookSettings.CloseAssignedEmail = originalCloseAssignedEmail
        End Try

    End Sub

    Private Sub InsertAutoroutingTagUsingSafeMailItem()
        Dim oMapi As Object = Nothing
        Dim oSafeMailItem As Object
        Try
            oMapi = CreateObject("LEAPRedemption.LEAPMAPIUtils")
            oSafeMailItem = CreateObject("LEAPRedemption.LEAPSafeMailItem")

            ' The wrapped item is saved before the tag is written to its body.
            oSafeMailItem.Item = MailItem
            oSafeMailItem.Save()
            InsertAutoroutingTagToBody(oSafeMailItem)


        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Try
            ' Runs even if the first block failed, including when oMapi was never created. Any
            ' error here is only logged.
            oMapi.Cleanup()
        Catch ex As Exception
            _logger.Error(ex)
        End Try
        oMapi = Nothing
        oSafeMailItem = Nothing
    End Sub

End Class
