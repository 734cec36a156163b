' Wraps an Outlook TaskItem as a matter-linked task and keeps its link data (firm, matter, client
' id, time zone, saved and removed flags) as custom properties through a schema-based accessor
' that the constructor creates before anything else writes. The constructor registers the wrapper
' in the shared SuperDiaryApiTaskCollection under its TaskGUID, and the collection overrides keep
' that registry in step when the GUID changes. SetActualMatterBasedDetail links the task: it
' writes the properties, stamps a reference line into the open inspector body and calls the
' server, while RemoveMatterDetails clears the same properties. Outgoing task actions and list
' messages are written as XML files into the send and request folders.
Imports ElriZa.Services.Logging
Imports ApplicationException = ElriZa.Services.BrilaTroApplicationException
Imports System.Runtime.InteropServices
Imports ElriZa.Services
Imports ElriZa.Services.SuperDiary
Imports NotFoundException = ElriZa.Services.BrilaTroNotFoundException
Imports ElriZa.Services.Utils
Imports Newtonsoft.Json.Linq
Imports ElriZa.Services.DI
Imports ElriZa.Services.Contracts
Imports ElriZa.Robin
Imports ElriZa.SuperdiaryOutlook.Messaging

''' <summary>
''' Implements the matter-contacts interface so the address book and contacts dialog can work on
''' this wrapper; through that interface MatterFileNumber and Source cannot be set.
''' </summary>
Public Class SuperDiaryAPITask
    Inherits TaskBase
    Implements IMatterContactsOutlookItem

    Private _firmGUID As Guid
    Private _matterGUID As Guid
    Private _precedentID As String
    ''' <summary>
    ''' Only the Precedent setter writes the stored SD_Precedent value; reads come from this field,
    ''' which the constructor clears.
    ''' </summary>
    Private _precedent As String
    Private _openExtensionProperties As LeapTodoOpenExtensionModelProperties
    ''' <summary>
    ''' The four owner fields are filled from XML by PopulateOwnerInfo (Task/Owner) or
    ''' PopulateLinkedOwnerInfo (LinkedOwner).
    ''' </summary>
    Public Property OwnerName As String
    Public Property OwnerStaffId As String
    Public Property OwnerUserId As String
    Public Property OwnerAddress As String

    Public Property Precedent As String
        Get
            Return _precedent
        End Get
        Set(ByVal value As String)
            _precedent = value
            m_oLEAPProperty.SetValue("SD_Precedent", _precedent)
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base member so it can satisfy the interface; the value still comes from the base
    ''' class, and assigning through this wrapper throws NotSupportedException.
    ''' </summary>
    Public Shadows Property MatterFileNumber As String Implements IMatterContactsOutlookItem.MatterFileNumber
        Get
            Return MyBase.MatterFileNumber
        End Get
        Set(Value As String)
            Throw New NotSupportedException
        End Set
    End Property

    Public Property LEAPContacts As LEAPAddressBook Implements IMatterContactsOutlookItem.LEAPContacts

    Public Property Assignees As List(Of EmailAddress)

    ''' <summary>
    ''' False until the accessor exists, so the check never reads MatterGUID from a half-built
    ''' wrapper; after that, any non-empty matter GUID counts as matter based.
    ''' </summary>
    Public Overrides ReadOnly Property IsMatterBased As Boolean Implements IMatterContactsOutlookItem.IsMatterBased
        Get
            Return If(Not IsNothing(m_oLEAPProperty), MatterGUID <> Guid.Empty, False)
        End Get
    End Property
    <System.ComponentModel.Description("The GUID for the firm for which the task is assigned"), System.ComponentModel.Category("Front End")>
    Public Overrides Property FirmGUID As Guid
        Get
            ' A missing or unparsable SD_FirmGuid is converted by ToGUID; with no accessor the
            ' getter returns Guid.Empty. The setter has no such guard.
            Return If(Not IsNothing(m_oLEAPProperty), m_oLEAPProperty.GetCustomPropertyValue("SD_FirmGuid").ToGUID(), Guid.Empty)
        End Get
        Set
            m_oLEAPProperty.SetValue("SD_FirmGuid", Value.ToString())
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base member only to implement the interface; reads and writes go straight to the
    ''' base property.
    ''' </summary>
    Public Shadows Property MatterGUID As Guid Implements IMatterContactsOutlookItem.MatterGUID
        Get
            Return MyBase.MatterGUID
        End Get
        Set(value As Guid)
            MyBase.MatterGUID = value
        End Set
    End Property
    ''' <summary>
    ''' Set by SetActualMatterBasedDetail and RemoveMatterDetails before the matter changes, so
    ''' SendAddToTaskListMessage can also send a RemoveFromMatter message for the old matter.
    ''' </summary>
    Public Property PreviousMatterGUID As Guid
    Public Property PreviousMatterFileNumber As String

    ''' <summary>
    ''' Captured from the Outlook item when the wrapper is constructed.
    ''' </summary>
    Public Property PreviousDelegationState As Microsoft.Office.Interop.Outlook.OlTaskDelegationState

    ''' <summary>
    ''' This is always NordeDor, and setting it throws.
    ''' </summary>
    Public Property Source As LEAPSource Implements IMatterContactsOutlookItem.Source
        Get
            Return LEAPSource.NordeDor
        End Get
        Set(value As LEAPSource)
            Throw New NotSupportedException()
        End Set
    End Property

    ''' <summary>
    ''' Filled with the local Windows time zone id whenever the task is linked to a matter.
    ''' </summary>
    Public Property TaskTimeZone As String
        Get
            Return GetProperty("SD_TaskTimeZone")
        End Get
        Set(ByVal value As String)
            m_oLEAPProperty.SetValue("SD_TaskTimeZone", value)
        End Set
    End Property
    ''' <summary>
    ''' Set to "1" whenever the task is linked to a matter, both in the constructor and in
    ''' SetActualMatterBasedDetail.
    ''' </summary>
    Public Property SuperdiaryNordeDorFlag As String
        Get
            Return m_oLEAPProperty.GetCustomPropertyValue("SD_NordeDor")
        End Get
        Set(ByVal value As String)
            m_oLEAPProperty.SetValue("SD_NordeDor", value)
        End Set
    End Property


    ''' <summary>
    ''' These overrides give the base class the SD_ schema names for the task GUID, matter id,
    ''' matter number and precedent id.
    ''' </summary>
    Protected Overrides ReadOnly Property PROPERTY_NAME_TASK_GUID As String
        Get
            Return "SD_TodoGuid"
        End Get
    End Property

    Protected Overrides ReadOnly Property PROPERTY_NAME_MATTER_GLOBAL_ID As String
        Get
            Return "SD_MatterId"
        End Get
    End Property

    Protected Overrides ReadOnly Property PROPERTY_NAME_MATTER_NO As String
        Get
            Return "SD_MatterNo"
        End Get
    End Property


    Protected Overrides ReadOnly Property PROPERTY_NAME_PRECEDENTID As String
        Get
            Return "SD_PrecedentId"
        End Get
    End Property


    Public Property IsSavedToMatter As Boolean
        Get
            ' A missing or empty property reads as False; otherwise the stored text is converted
            ' to Boolean by Visual Basic's implicit conversion. RemoveMatterDetails deletes the
            ' property, so it reads False again after removal.
            If String.IsNullOrEmpty(PropertyAccessor.GetCustomPropertyValue("SD_IsSavedToMatter")) Then
                Return False
            Else
                Return PropertyAccessor.GetCustomPropertyValue("SD_IsSavedToMatter")
            End If
        End Get
        Set(value As Boolean)
            PropertyAccessor.SetValue("SD_IsSavedToMatter", value)
        End Set
    End Property


    Public Property IsRemovedFromMatter As Boolean
        Get
            ' Same empty-means-False rule; SetActualMatterBasedDetail and TryRemoveFromMatter
            ' delete the property so the flag resets.
            If String.IsNullOrEmpty(PropertyAccessor.GetCustomPropertyValue("SD_IsRemoved")) Then
                Return False
            Else
                Return PropertyAccessor.GetCustomPropertyValue("SD_IsRemoved")
            End If
        End Get
        Set(value As Boolean)
            PropertyAccessor.SetValue("SD_IsRemoved", value)
        End Set
    End Property

    Private _currentEmail As String = ""
    Private _logger As ILogger = LoggerFactory.Create("SuperDiaryAPITask")
    ''' <summary>
    ''' Resolved lazily from the Outlook session's current user, lowercased and cached; if
    ''' resolution fails the error is only logged and the cached value (possibly empty) is returned.
    ''' </summary>
    Public Property CurrentEmail As String
        Get
            Try
                If String.IsNullOrEmpty(_currentEmail) Then
                    Dim email = SuperDiary.SuperDiary.GetEmail(OfficeApplications.Outlook.Outlook.OutlookApplication.Session.CurrentUser.AddressEntry)
                    _currentEmail = email.ToLower()
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
            Return _currentEmail
        End Get
        Set(value As String)
            _currentEmail = value
        End Set
    End Property


    Public Property ClientID As Guid
        Get
            ' Assigning to the property name sets the getter's return value, so whatever is
            ' assigned before an exception is what callers get.
            ClientID = Guid.Empty
            Try
                ClientID = m_oLEAPProperty.GetCustomPropertyValue("SD_ClientId").ToGUID()
                If ClientID = Guid.Empty Then
                    If _openExtensionProperties IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_openExtensionProperties.TodoGuid) Then
                        ClientID = New Guid(_openExtensionProperties.TodoGuid)
                    Else
                        ClientID = Guid.NewGuid()
                    End If
                    m_oLEAPProperty.SetValue("SD_ClientId", ClientID.ToString())
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
        End Get
        Set(value As Guid)
            m_oLEAPProperty.SetValue("SD_ClientId", value.ToString())
        End Set
    End Property

    ''' <summary>
    ''' Taken from incoming XML when present, otherwise defaulted from the user's InstanceGUID the
    ''' first time SendAddToTaskListMessage runs.
    ''' </summary>
    Public Property InstanceGuid As String

    Public Sub PopulateOwnerInfo(oXML As XElement)
        ' Visual Basic's Value on an element sequence returns Nothing when the element is absent,
        ' so a missing owner child clears that field; InstanceGuid is only replaced when the XML
        ' holds a non-empty value.
        OwnerName = oXML.Elements("Task").Elements("Owner").Elements("Name").Value
        OwnerStaffId = oXML.Elements("Task").Elements("Owner").Elements("StaffId").Value
        OwnerUserId = oXML.Elements("Task").Elements("Owner").Elements("UserId").Value
        OwnerAddress = oXML.Elements("Task").Elements("Owner").Elements("Address").Value
        If Not String.IsNullOrEmpty(oXML.Elements("InstanceGuid").Value) Then
            InstanceGuid = oXML.Elements("InstanceGuid").Value
        End If
    End Sub

    ''' <summary>
    ''' A value of "1" makes SetActualMatterBasedDetail skip AttachLEAPInfo; the flag is also passed
    ''' to PreSaveTaskToMatter.
    ''' </summary>
    Public Property AssignedTaskFlag As String
        Get
            Return GetProperty("SD_IsAssignedTask")
        End Get
        Set(ByVal value As String)
            PropertyAccessor.SetValue("SD_IsAssignedTask", value)
        End Set
    End Property

    Private Function GetTimeZone() As String
        Return TimeZoneInfo.Local.Id
    End Function

    Sub New(outlookTaskItem As Microsoft.Office.Interop.Outlook.TaskItem, Optional todoGUID As String = Nothing, Optional taskId As String = Nothing, Optional firmId As String = Nothing, Optional matterId As String = Nothing, Optional matterNum As String = Nothing, Optional isNewSDTask As Boolean = False)
        _firmGUID = Guid.Empty
        _matterGUID = Guid.Empty
        _precedentID = Nothing
        _precedent = Nothing
        OwnerName = Nothing
        OwnerStaffId = Nothing
        OwnerUserId = Nothing
        OwnerAddress = Nothing
        LEAPContacts = Nothing
        TaskItem = outlookTaskItem
        PreviousDelegationState = outlookTaskItem.DelegationState
        ' Must come before the ClientID and TaskGUID assignments and every property setter below,
        ' all of which write through this accessor.
        m_oLEAPProperty = New LEAPMAPIPropertyAccessor(My.Resources.SuperDiaryOutlookSchema, TaskItem.PropertyAccessor)
        If Not String.IsNullOrEmpty(taskId) Then
            ClientID = New Guid(taskId)
        End If
        If Not String.IsNullOrEmpty(todoGUID) Then
            TaskGUID = New Guid(todoGUID)
        End If
        ' Only new tasks get a firm id, and only those that also have a matter id are marked as
        ' linked and get LEAP info attached.
        If (isNewSDTask) Then
            SetFirmId(firmId)
            If Not String.IsNullOrEmpty(matterId) Then
                MatterGUID = New Guid(matterId)
                SuperdiaryNordeDorFlag = "1"
                TaskTimeZone = GetTimeZone()
                AttachLEAPInfo()
            End If
        End If
        'Don't call GetLEAPTaskItemsFromOutlook from the New() code because it creates task wrappers for everything in the Task List and that breaks things.
        'Instead, we will add this task to the collection
        If OfficeApplications.Outlook.Outlook.SuperDiaryApiTaskCollection.ContainsKey(TaskGUID) Then
            ' A wrapper already registered under this GUID is replaced, so the collection holds at
            ' most one wrapper per task GUID, the latest one.
            OfficeApplications.Outlook.Outlook.SuperDiaryApiTaskCollection(TaskGUID) = Me
        Else
            OfficeApplications.Outlook.Outlook.SuperDiaryApiTaskCollection.Add(TaskGUID, Me)
        End If
        ' If Outlook could not supply the user's address, the email from the auth service's user
        ' info is stored as returned, without lowercasing.
        If String.IsNullOrEmpty(CurrentEmail) Then
            Dim token = Modules.Auth.LeapAuth.GetAuthToken()
            If Not String.IsNullOrEmpty(token) Then
                Dim userInfo = Modules.Auth.LeapAuth.GetUserInfo(token)
                CurrentEmail = userInfo?.ExternalUser?.Email
            End If
        End If
        ' Built only after the property setup above, from this wrapper.
        LEAPContacts = New LEAPAddressBook(Me)
        _openExtensionProperties = OutlookOpenExtensions.GetLeapTaskOpenExtensions(outlookTaskItem)
    End Sub
    ''' <summary>
    ''' A null or empty firmId falls back to the configured firm GUID; errors are logged rather than
    ''' thrown, so construction carries on without a firm id.
    ''' </summary>
    Private Sub SetFirmId(firmId As String)
        Try
            Dim newFirmId As String
            If Not String.IsNullOrEmpty(firmId) Then
                newFirmId = firmId
            Else
                newFirmId = My.AutomationSettings.FirmGUID.ToString()
            End If
            m_oLEAPProperty.SetValue("SD_FirmGuid", newFirmId)
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Searches LEAPTaskCollection for the wrapper of the given Outlook item, first by object
    ''' identity and then by comparing TaskGUIDs read through a temporary LEAPTask. On Failure the
    ''' ByRef argument still holds the last entry visited, or is left unchanged when the collection
    ''' is empty, so callers must check the result before using it.
    ''' </summary>
    Friend Function GetItemFromCollection(ByVal oCurrentItem As Object, ByRef oReturnedLEAPTask As LEAPTask) As LEAPFunctionResult
        Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            If IsNothing(oCurrentItem) Then
                _logger.Debug("GetItemFromCollection() - oCurrentItem is nothing, could not retrieve task.")
                ' Exit Try jumps to the final Return, so a null item yields Failure.
                Exit Try
            End If

            'First we check for direct item comparison
            If Not IsTaskItemIsStillAccessible(oCurrentItem) Then
                _logger.Debug("GetItemFromCollection() - we cannot access oCurrentItem. It may already been disposed.")
                Exit Try
            End If

            For Each entry As DictionaryEntry In OfficeApplications.Outlook.Outlook.LEAPTaskCollection
                oReturnedLEAPTask = entry.Value
                If oCurrentItem Is oReturnedLEAPTask.TaskItem Then
                    'The two objects refer to the same memory location
                    Return LEAPFunctionResult.Success
                End If

                'If they are not the same, we compare the  Os for equality. 
                'This test is needed when multiple items represent the same office object, such multiple appointment items to the same appointment
                Dim oTestItem As New LEAPTask(oCurrentItem)
                If oTestItem.TaskGUID = oReturnedLEAPTask.TaskGUID Then Return LEAPFunctionResult.Success
            Next
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Reads Body late-bound purely as a probe: any exception, such as from a released COM object,
    ''' is logged and reported as not accessible.
    ''' </summary>
    Private Function IsTaskItemIsStillAccessible(ByVal oCurrentItem As Object) As Boolean
        Try
            Dim oTestProperty As String = oCurrentItem.Body
            Return True
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The matter must have cards, or the not-subscribed exception is raised and shown as an
    ''' expected error. With cards but no contacts that have an email address, a message appears
    ''' only when bShowError is set; otherwise the Outlook contact dialog opens.
    ''' </summary>
    Public Sub ShowContactsDialog(Optional ByVal bShowError As Boolean = True)
        Try
            Dim cardService = ServiceLocator.Resolve(Of ICardService)()
            ' The async card lookup is run synchronously, blocking the calling thread until it
            ' finishes.
            Dim matterCards = AsyncUtil.RunSync(Function()
                                                    Return cardService.CreateCardListFromMatterCards(MatterGUID.ToString())
                                                End Function)
            If matterCards Is Nothing OrElse Not matterCards.HasElements Then Throw New BrilaTroNotSubscribedToMatterException(MatterGUID)
            ' Builds a fresh address book and indexes it with this task to get the contacts on its
            ' matter.
            Dim contactsOnTheMatter = (New LEAPAddressBook(Me))(Me)
            If contactsOnTheMatter.Count = 0 Then
                If bShowError Then MsgBox(String.Format("There are no cards on matter {0} with email addresses.", MatterFileNumber), MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Else
                OfficeApplications.Outlook.MatterContact.ShowOutlookContactDialog(MatterFileNumber, TaskItem, True)
            End If
        Catch ex As BrilaTroNotSubscribedToMatterException
            _logger.Error(ex)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Friend Sub CreateSDDocument()
        Try
            ' The create-document markup is sent before the task may be closed, so the request is
            ' built from the task while its item is still open.
            OfficeApplications.Outlook.OutlookLeapMarkup.SendLEAPCreateSDDocumentXML(Me)
            If My.OutlookSettings.CreateDocumentCompletesTask Then
                With TaskItem
                    .Complete = True
                    ' Passing 0 closes the item with the save option, so the completed state is
                    ' kept.
                    .Close(0)
                End With
            End If
            Tools.Toolbox.BringToFront()
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Protected Overrides Sub SetTaskProperties()
    End Sub

    ''' <summary>
    ''' Nothing is added when the old GUID was not registered; otherwise the old entry is removed
    ''' and the wrapper re-added under its current TaskGUID.
    ''' </summary>
    Protected Overrides Sub ReplaceFromCollection(oldTaskGuid As Guid)
        If OfficeApplications.Outlook.Outlook.SuperDiaryApiTaskCollection.Contains(oldTaskGuid) Then
            RemoveFromCollection(oldTaskGuid)
            AddTaskToCollection()
        End If
    End Sub

    Protected Overrides Sub RemoveFromCollection(guidToRemove As Guid)
        OfficeApplications.Outlook.Outlook.SuperDiaryApiTaskCollection.Remove(guidToRemove)
    End Sub

    Protected Overrides Sub AddTaskToCollection()
        OfficeApplications.Outlook.Outlook.SuperDiaryApiTaskCollection.Add(TaskGUID, Me)
    End Sub


    ''' <summary>
    ''' The parameter shadows the TaskGUID property, so the check uses the passed GUID; visible here
    ''' means registered in the collection.
    ''' </summary>
    Protected Overrides Function IsTaskVisible(TaskGUID As Guid) As Boolean
        Return OfficeApplications.Outlook.Outlook.SuperDiaryApiTaskCollection.ContainsKey(TaskGUID)
    End Function

    Private Sub TryRemoveFromMatter()
        Try
            If Not String.IsNullOrEmpty(TaskItem.EntryId) Then
                SuperDiary.SuperDiary.UpdateTaskProperties(Nothing, Nothing, ClientID.ToString(), Nothing, Nothing, Nothing, False)
                SuperDiary.SuperDiary.RemoveTodoFromMatter(TaskGUID.ToString)
            End If
        Catch ex As BrilaTroUnableToResolveServerException
            _logger.Error(ex)
            SendTaskActionXML(ElriZaActions.RemoveFromMatter)
        Catch ex As NotFoundException
            _logger.Debug(ex)
        End Try
        m_oLEAPProperty.DeleteProperty("SD_IsRemoved")
        SendAddToTaskListMessage(ElriZaActions.RemoveFromMatter)
    End Sub

    Private Function GetReferenceText(referenceNumber As String) As String
        ' Example: reference "abc" gives "LEAP Task reference number abc : (please do not
        ' delete)".
        Return String.Format("{0} {1} {2}", "LEAP Task reference number", referenceNumber, ": (please do not delete)")
    End Function

    ''' <summary>
    ''' Returns True only when it appends a new reference line; SetActualMatterBasedDetail calls
    ''' PreSaveTaskToMatter only then, so no active inspector or an existing reference means no
    ''' pre-save.
    ''' </summary>
    Private Function InsertTaskReferenceNumber() As Boolean
        Dim inserted As Boolean = False
        Dim inspector As Microsoft.Office.Interop.Outlook.Inspector = OfficeApplications.Outlook.Outlook.OutlookApplication.ActiveInspector
        If inspector IsNot Nothing Then
            Dim wordDocument As Microsoft.Office.Interop.Word._Document = inspector.WordEditor
            ' The length is taken before inserting so the new text can be located and formatted
            ' afterwards.
            Dim characterCount As Integer = wordDocument.Characters.Count
            Dim range As Microsoft.Office.Interop.Word.Range = wordDocument.Content
            ' Produces the regex "LEAP Task reference number ([^)]*) : \(please do not delete\)",
            ' whose group 1 captures any existing reference; an empty group means no reference is
            ' present yet.
            Dim checkForExistingText As String = GetReferenceText("([^)]*)").Replace("(please do not delete)",
                                                                                     "\(please do not delete\)")
            Dim referenceText As String = GetReferenceText(ClientID.ToString())
            If String.IsNullOrEmpty(System.Text.RegularExpressions.Regex.Match(range.Text, checkForExistingText).Groups(1).Value) Then
                ' Three line breaks and a space separate the reference from the body text.
                range.InsertAfter(String.Format("{0}{1}{2} {3}", vbCrLf, vbCrLf, vbCrLf, referenceText))
                ' Spans from just before the old end to the new end, which covers the inserted
                ' text, so only that tail is restyled.
                range = wordDocument.Range(characterCount - 1, wordDocument.Characters.Count)
                Dim rangeFont As Microsoft.Office.Interop.Word.Font = range.Font
                With rangeFont
                    .Size = 8
                    .Name = "Segoe UI"
                    .Bold = 0
                    .ColorIndex = Microsoft.Office.Interop.Word.WdColorIndex.wdBlack
                End With
                ElriZa.Services.Utils.ComObjects.Release(rangeFont)
                ElriZa.Services.Utils.ComObjects.Release(range)
                ElriZa.Services.Utils.ComObjects.Release(wordDocument)
                ElriZa.Services.Utils.ComObjects.Release(inspector)
                inserted = True
            End If
        End If
        Return inserted
    End Function
    Private Function GetDelegationState() As Integer
        Try
            Return CInt(TaskItem.DelegationState)
        Catch ex As Exception
            _logger.Error(ex)
            ' 0 is olTaskNotDelegated, so a failed read is reported as not delegated.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns Failure and changes nothing when the file number is empty or the GUID is Guid.Empty;
    ''' any exception after that is shown and also gives Failure, with the property writes made so
    ''' far kept.
    ''' </summary>
    Public Overrides Function SetActualMatterBasedDetail(sMatterFileNumber As String, oMatterGlobalID As Guid) As LEAPFunctionResult
        Dim nPreviousMatterID As Guid = Guid.Empty
        Dim oFunctionResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            If String.IsNullOrEmpty(sMatterFileNumber) Or oMatterGlobalID = Guid.Empty Then Exit Try
            nPreviousMatterID = MatterGUID
            MatterGUID = oMatterGlobalID
            PreviousMatterGUID = nPreviousMatterID
            ' The server update is needed only when relinking. Example: previous Empty, new A
            ' gives False (first link); previous A, new B gives True; previous A, new A gives
            ' False.
            Dim shouldUpdateMatterDetail As Boolean = nPreviousMatterID <> Guid.Empty AndAlso PreviousMatterGUID <> oMatterGlobalID
            SuperdiaryNordeDorFlag = "1"
            TaskTimeZone = GetTimeZone()
            ' Assigning the string replaces every category on the item with the LEAP one;
            ' RemoveMatterDetails clears it back to empty.
            TaskItem.Categories = LEAP_INFO_DISPLAY_NAME
            IsSavedToMatter = True
            ' Deleting the removed flag makes IsRemovedFromMatter read False again for the
            ' relinked task.
            m_oLEAPProperty.DeleteProperty("SD_IsRemoved")
            If AssignedTaskFlag <> "1" Then
                AttachLEAPInfo()
            End If
            If shouldUpdateMatterDetail Then
                SuperDiary.SuperDiary.UpdateTaskProperties(MatterGUID.ToString(), MatterFileNumber, ClientID.ToString(), DueDateXML?.ToString(), Precedent, PrecedentId, IsBillable)
            End If
            If InsertTaskReferenceNumber() Then
                SuperDiary.SuperDiary.PreSaveTaskToMatter(MatterGUID.ToString(), MatterFileNumber, TaskGUID.ToString(), ClientID.ToString(), DueDateXML, Precedent, PrecedentId, IsRemovedFromMatter, AssignedTaskFlag, TaskTimeZone, IsBillable, TaskItem.Subject, TaskItem.StartDate, CurrentEmail, GetDelegationState())
            End If
            oFunctionResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
        Return oFunctionResult
    End Function

    ''' <summary>
    ''' The result comes from the function-name variable, which is set to Success only after every
    ''' deletion has succeeded; the outcome is logged on every path.
    ''' </summary>
    Public Function RemoveMatterDetails() As LEAPFunctionResult
        Try
            If IsNothing(TaskItem) Then Exit Try
            ' The old matter is captured before its properties are deleted, so later messages can
            ' still refer to it.
            PreviousMatterGUID = MatterGUID
            PreviousMatterFileNumber = MatterFileNumber
            m_oLEAPProperty.DeleteProperty("LEAPDueDate")
            m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_IS_MATTER_BASED)
            m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_MATTER_NO)
            m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_MATTER_GLOBAL_ID)
            m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_PRECEDENTID)
            IsRemovedFromMatter = True
            m_oLEAPProperty.DeleteProperty("SD_IsSavedToMatter")
            TaskItem.Categories = ""
            RemoveMatterDetails = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName,
                                                  "Unable to remove matter details from this task")
        End Try
        _logger.Debug($"RemoveMatterDetails: {RemoveMatterDetails}")
    End Function

    Public Function RemoveLegacyProperties() As LEAPFunctionResult
        Try
            If IsNothing(TaskItem) Then Exit Try
            ' A separate accessor on the older tasks schema is used so older property names can be
            ' deleted; Using disposes it even if a deletion throws.
            Using tasksPropertyAccessor As New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaTasks, TaskItem.PropertyAccessor)
                'only the legacy properties are handled here
                tasksPropertyAccessor.DeleteProperty("LEAPMatterGlobalID")
                tasksPropertyAccessor.DeleteProperty(PROPERTY_NAME_LEAP_MATTER_NO)
                tasksPropertyAccessor.DeleteProperty("LEAP Firm GUID")
                tasksPropertyAccessor.DeleteProperty("LEAPTaskGUID")
                tasksPropertyAccessor.DeleteProperty("LEAP Crtical Date ID")
                tasksPropertyAccessor.DeleteProperty("LEAPIsBillable")
                tasksPropertyAccessor.DeleteProperty("LEAPTaskGUID")
                tasksPropertyAccessor.DeleteProperty(PROPERTY_NAME_IS_MATTER_BASED)
                tasksPropertyAccessor.DeleteProperty(PROPERTY_NAME_LEAP_PRECEDENTID)
                tasksPropertyAccessor.DeleteProperty(PROPERTY_NAME_TASK_TEMPLATE_ID)
            End Using
            RemoveLegacyProperties = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName,
                                                "Unable to remove legacy properties from this task")
        End Try
        _logger.Debug($"RemoveLegacyProperties: {RemoveLegacyProperties}")
    End Function

    Public Sub SendTaskActionXML(action As ElriZaActions)
        Dim xmlTaskAction As XElement = OfficeApplications.Outlook.OutlookLeapMarkup.CreateSuperdiaryAPITaskActionXML(Me, action)
        ' The file name is built from the TaskId element with a date-time suffix, so repeated
        ' actions on one task produce separate files in the TasksSend folder.
        Tools.XML.XML.SaveXML(New System.IO.FileInfo(Tools.FileSystem.FileSystem.ConstructFileName(My.DirectoryPaths.TasksSend.FullName, xmlTaskAction.Elements("TaskId").Value, ".xml", Tools.FileSystem.FileSystem.FileNameSuffix.DateTime)).FullName, xmlTaskAction)
    End Sub

    Public Sub SendAddToTaskListMessage(appointmentAction As ElriZaActions)
        Try
            Dim messageId As String = Guid.NewGuid.ToString
            ' A default InstanceGuid is stored once and reused by later messages.
            If String.IsNullOrEmpty(InstanceGuid) Then
                InstanceGuid = My.UserInformation.InstanceGUID.ToString
            End If
            ' The list message for the given action is written only when the task owner matches
            ' the logged-in user's linked email.
            If OfficeApplications.Outlook.OutlookLeapMarkup.IsLinkedEmailOfLoggedInUserSameAsOutlookEmail(OfficeApplications.Outlook.OutlookLeapMarkup.GetTaskOwner(TaskItem)) Then
                Dim listTaskXml As XElement = OfficeApplications.Outlook.OutlookLeapMarkup.GetAddToListTaskXml(messageId, InstanceGuid, Me, appointmentAction)
                Tools.XML.XML.SaveXML(My.FilePaths.RequestXML(messageId).FullName, listTaskXml)
            End If
            ' Independent of the owner check, a move between two non-empty matters also writes a
            ' RemoveFromMatter request under its own message id. Example: previous A, current B
            ' writes it; previous Empty writes nothing. Errors are only logged.
            If MatterGUID <> Guid.Empty And PreviousMatterGUID <> Guid.Empty And MatterGUID <> PreviousMatterGUID Then
                messageId = Guid.NewGuid.ToString
                Dim listTaskXml As XElement = OfficeApplications.Outlook.OutlookLeapMarkup.GetAddToListTaskXml(messageId, InstanceGuid, Me, ElriZaActions.RemoveFromMatter)
                Tools.XML.XML.SaveXML(My.FilePaths.RequestXML(messageId).FullName, listTaskXml)
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Base-class hook; the info XML is built by the SuperDiary markup helper from this wrapper.
    ''' </summary>
    Protected Overrides Function GetLEAPTaskInfoXML() As XElement
        Return OfficeApplications.Outlook.OutlookLeapMarkup.CreateLEAPSuperdiaryTaskInfoXML(Me)

    End Function

    Public Sub PopulateFromLegacyXML(oXML As XElement)
        PopulateLinkedOwnerInfo(oXML)
        ' The check only requires the PrecedentId element to exist, so an empty element still
        ' overwrites both precedent fields.
        If oXML.Elements("PrecedentId").Value IsNot Nothing Then
            PrecedentId = oXML.Elements("PrecedentId").Value
            Precedent = oXML.Elements("Precedent").Value
        End If

        ' Legacy XML holds the critical date at its root; SetCriticalDate reads it under Task.
        If Not String.IsNullOrEmpty(oXML.Elements("CriticalDate").Elements("Id").Value) Then
            ' The new root keeps the legacy root's name and gains a Task child holding the
            ' CriticalDate elements.
            SetCriticalDate(New XElement(oXML.Name, New XElement("Task", oXML.Elements("CriticalDate"))))
        End If
    End Sub

    Private Sub PopulateLinkedOwnerInfo(oXML As XElement)
        OwnerName = oXML.Elements("LinkedOwner").Elements("Name").Value
        OwnerStaffId = oXML.Elements("LinkedOwner").Elements("StaffId").Value
        OwnerUserId = oXML.Elements("LinkedOwner").Elements("UserId").Value
        OwnerAddress = oXML.Elements("LinkedOwner").Elements("Address").Value
        If Not String.IsNullOrEmpty(oXML.Elements("InstanceGuid").Value) Then
            InstanceGuid = oXML.Elements("InstanceGuid").Value
        End If
    End Sub

    ''' <summary>
    ''' The CriticalDate Id element must exist, or ToLower on Nothing throws; PopulateFromLegacyXML
    ''' checks this before calling. Unit defaults to Days and amount to 0.
    ''' </summary>
    Sub SetCriticalDate(oXML As XElement)
        Dim oPeriodUnit As LEAPDateIntervals = LEAPDateIntervals.Days
        Dim nPeriodAmount As Integer = 0
        Dim sDateCode As String = oXML.Elements("Task").Elements("CriticalDate").Elements("Id").Value.ToLower
        If Not String.IsNullOrEmpty(oXML.Elements("Task").Elements("CriticalDate").Elements("OffsetUnit").Value) Then
            Dim nPeriodUnit As Integer = 0
            ' Unparsable unit text leaves 0, which is then cast to the interval enum. Example: "x"
            ' becomes 0.
            Integer.TryParse(oXML.Elements("Task").Elements("CriticalDate").Elements("OffsetUnit").Value, nPeriodUnit)
            oPeriodUnit = nPeriodUnit
        End If
        If Not String.IsNullOrEmpty(oXML.Elements("Task").Elements("CriticalDate").Elements("Offset").Value) Then
            ' Implicit conversion turns "5" into 5 but throws on non-numeric text.
            nPeriodAmount = oXML.Elements("Task").Elements("CriticalDate").Elements("Offset").Value
        End If
        SetTaskDueDate(sDateCode, nPeriodAmount, oPeriodUnit)
    End Sub

    Public Sub PerformAutomationEvent(oAutomationEvent As OfficeApplications.Outlook.Tasks.TaskAutomationEvents)
        Select Case oAutomationEvent
            Case OfficeApplications.Outlook.Tasks.TaskAutomationEvents.Complete
                TaskItem.MarkComplete()
            Case OfficeApplications.Outlook.Tasks.TaskAutomationEvents.UnComplete
                TaskItem.Status = OfficeApplications.Outlook.Tasks.TaskStatus.NotStarted
            Case OfficeApplications.Outlook.Tasks.TaskAutomationEvents.Delete
                ' The RemoveFromMatter action file is written before the Outlook item is deleted.
                IsDeleted = True
                SendTaskActionXML(ElriZaActions.RemoveFromMatter)
                TaskItem.Delete()
            Case OfficeApplications.Outlook.Tasks.TaskAutomationEvents.Open
                DateOpened = Now
                TaskItem.Display()
            ' Refresh is accepted but does nothing here.
            Case OfficeApplications.Outlook.Tasks.TaskAutomationEvents.Refresh
        End Select
    End Sub
    Public Overrides Sub SetDueDate()
        ' The local due date is set first; the server is updated only for items Outlook has saved,
        ' and a server failure is only logged, so the local change stands.
        OutlookDueDate.SetDueDate(Me)
        Try
            If Not String.IsNullOrEmpty(TaskItem.EntryId) Then
                SuperDiary.SuperDiary.UpdateTaskProperties( _
                    MatterGUID.ToString(), MatterFileNumber, ClientID.ToString(), DueDateXML?.ToString(), _
                    Precedent, PrecedentId, IsBillable)
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub
End Class
