' Connects Outlook task items with the matter system's task XML messages and runs task events both
' ways. Incoming XML for create, open, complete, delete and refresh goes through
' TaskAutomationEvent, which checks ownership for each task and finds the Outlook item by entry
' id, then by scanning for the task GUID, before wrapping it in LEAPTask or SuperDiaryAPITask.
' Outlook-side events such as open, write, close and property change reach TaskEvent,
' OutlookTaskEvent, SuperdiaryTaskEvent and TaskItemsEvent. Ribbon and context-menu actions go
' through TaskHelper or TaskAction, which choose the SuperDiary or the legacy path for the item.
' Legacy tasks may be converted to SuperDiary tasks along the way, unless the item's "LEAP Do Not
' Convert" custom property blocks it.
Imports System.Runtime.InteropServices
Imports ElriZa.Services
Imports ElriZa.Services.DI
Imports ElriZa.Services.Interfaces
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.Modules.Misc
Imports BrilaTro.Modules.Outlook
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports BrilaTro.Public
Imports BrilaTro.SuperDiary
Imports BrilaTro.Tools
Imports Microsoft.Office.Interop.Outlook
Imports BrilaTro.My
Imports BrilaTro.My.Debug
Imports BrilaTro.My.Matters

Namespace OfficeApplications.Outlook.Tasks
Partial Public Module OutlookTask

    ''' <summary>
    ''' One logger tagged with the module name, shared by every member here; it is the only
    ''' module-level state apart from the Teams flag.
    ''' </summary>
    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(OutlookTask))

    ''' <summary>
    ''' Used by TaskAutomationEventWorker when a Delete arrives and no Outlook item can be reached.
    ''' It loads the matter's task list XML file, finds the record with the same TaskId, sets its
    ''' DeleteCode to 1 and sends that record back through OutlookLeapMarkup.SendLEAPTaskXML. It
    ''' returns Failure when the matter id is empty or no record matches. A load error is not caught
    ''' here and passes up to TaskAutomationEvent's handler.
    ''' </summary>
    Friend Function ChangeTaskDeleteCode(ByVal oXML As XElement) As LEAPFunctionResult
        'Capture the task XML, change the task's Delete code to MarkForDeletion so that Outlook will process the delete, and send the XML back to LEAP
        Dim sTaskId As String
        Dim oTaskXML As XElement

        Dim iReturnCode As LEAPFunctionResult

        iReturnCode = LEAPFunctionResult.Failure

        ' sTaskId holds the <MatterId> value, and that value picks which task list file is loaded
        ' below.
        sTaskId = oXML.<MatterId>.Value
        If String.IsNullOrEmpty(sTaskId) = True Then
            _logger.Debug("ChangeDeletedTaskDeleteCode: Unable to determine the matter ID")
            Exit Function
        End If

        ' FirstOrDefault gives Nothing when no record in the file has a matching <TaskId>, which
        ' the next check turns into Failure.
        oTaskXML = XElement.Load(FilePaths.FilePaths.TaskListXML(sTaskId).FullName).Elements.Where(Function(oRecord) oRecord.<TaskId>.Value = oXML.<TaskId>.Value).FirstOrDefault

        If IsNothing(oTaskXML) = True Then
            _logger.Debug("ChangeDeletedTaskDeleteCode: Unable to capture the task XML")
            Exit Function
        End If

        'Change the Task delete code so that Outlook will process the deletion
        oTaskXML.<DeleteCode>.Value = CStr(1)

        'Send the task XML data back to the LEAP matter file
        OutlookLeapMarkup.SendLEAPTaskXML(oTaskXML)

        iReturnCode = LEAPFunctionResult.Success

        _logger.Debug($"ChangeDeletedTaskDeleteCode: {iReturnCode}")

        Return iReturnCode
    End Function

    ''' <summary>
    ''' Runs Complete for each child of &lt;Tasks&gt;. The per-task worker results are discarded, so
    ''' Success only means the loop finished.
    ''' </summary>
    Public Function CompleteTasks(ByVal oXML As XElement) As LEAPFunctionResult
        Return TaskAutomationEvent(oXML, TaskAutomationEvents.Complete)
    End Function

    ''' <summary>
    ''' Same flow as CompleteTasks, but with the UnComplete event.
    ''' </summary>
    Public Function UnCompleteTasks(ByVal oXML As XElement) As LEAPFunctionResult
        Return TaskAutomationEvent(oXML, TaskAutomationEvents.UnComplete)
    End Function

    ''' <summary>
    ''' SuperDiary XML goes to CreateSDApiTask and is reported as Success even when that method
    ''' returns early without creating anything. All other XML goes to CreateLeapTask.
    ''' BrilaTroException is shown as an expected error and any other exception as an unexpected
    ''' one; both cases return Failure.
    ''' </summary>
    Public Function CreateTask(ByVal oXML As XElement) As LEAPFunctionResult
        Dim iReturnCode As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            If SuperDiary.IsSuperdiaryXML(oXML) Then
                CreateSDApiTask(oXML)
                iReturnCode = LEAPFunctionResult.Success
            Else
                iReturnCode = CreateLeapTask(oXML)
            End If

        Catch ex As BrilaTroException
            _logger.Error(ex)
            ErrorHandlerUtils.ShowExpectedError(ex, AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try

        Return iReturnCode
    End Function

    ''' <summary>
    ''' Creates a new Outlook task, wraps it in SuperDiaryAPITask and fills it from the &lt;Task&gt;
    ''' section of the XML, then opens its inspector. Three guards return without creating anything
    ''' and without telling the caller: the user is not subscribed to task notifications, Graph API
    ''' is on without user consent, or the owner address is not the default Tasks mailbox. The item
    ''' is saved here only when saveTaskOnOpen is True, which is the CreateAndSaveSDTask path.
    ''' </summary>
    Private Sub CreateSDApiTask(oXML As XElement, Optional saveTaskOnOpen As Boolean = False)
        If Not SuperDiary.SubscribedToTaskNotifications() Then
            Return
        End If

        If AutomationSettings.GraphApiEnabled AndAlso Not SuperDiary.HasUserConsent() Then
            Return
        End If

        If Not SuperDiary.IsDefaultMailboxAndLinkedEmailTheSame(oXML.<Task>.<Owner>.<Address>.Value, OlDefaultFolders.olFolderTasks) Then
            Return
        End If

        Dim documentId As String = oXML.<Task>.<DocumentId>.Value
        Dim matterId As String = oXML.<MatterId>.Value

        Dim oTaskItem = Outlook.OutlookApplication.CreateItem(OlItemType.olTaskItem)
        ' The ids come from the top level of the XML, but MatterNo is read from inside <Task>.
        ' FrontendSuperdiaryTaskAction reads MatterNo from the top level instead.
        Dim sdTask As New SuperDiaryAPITask(DirectCast(oTaskItem, TaskItem), oXML.<Todo_GUID>.Value, oXML.<TaskId>.Value, oXML.<FirmId>.Value, matterId, oXML.<Task>.<MatterNo>.Value, True)

        If [Public].PublicInformation.AutoTimeEnabled Then
            sdTask.IsBillable = True
        End If

        ' FirstOrDefault tests only that a <Client_Name> element exists. An empty element still
        ' takes the client-name branch when the setting is on.
        If My.OutlookSettings.IncludeClientNameInSubject AndAlso Not IsNothing(oXML.<Task>.<Client_Name>.FirstOrDefault()) Then
            sdTask.TaskItem.Subject = GetSubjectIncludingClientName(GetTaskSubject(oXML.<Subject>.Value), oXML.<Task>.<Client_Name>.Value)
        Else
            sdTask.TaskItem.Subject = GetTaskSubject(oXML.<Subject>.Value)
        End If

        sdTask.TaskItem.Body = oXML.<Task>.<Body>.Value
        sdTask.PopulateOwnerInfo(oXML)

        sdTask.TaskItem.Categories = "LEAP"

        ' A missing element gives a Nothing Value, so the precedent is copied only when
        ' <PrecedentId> is present; an empty <PrecedentId/> still passes this check.
        If oXML.<Task>.<PrecedentId>.Value IsNot Nothing Then
            sdTask.PrecedentId = oXML.<Task>.<PrecedentId>.Value
            sdTask.Precedent = oXML.<Task>.<Precedent>.Value
        End If

        ' CDate converts using the current culture. Text that is not a date throws, and CreateTask
        ' or CreateAndSaveSDTask reports it as an unexpected error.
        If Not String.IsNullOrEmpty(oXML.<Task>.<DueDate>.Value) Then
            sdTask.TaskItem.DueDate = CDate(oXML.<Task>.<DueDate>.Value)
        End If

        If Not String.IsNullOrEmpty(oXML.<Task>.<StartDate>.Value) Then
            sdTask.TaskItem.StartDate = CDate(oXML.<Task>.<StartDate>.Value)
        End If

        ' SetCriticalDate receives the whole XML, not just the id, and is called only when
        ' <CriticalDate><Id> has text.
        If Not String.IsNullOrEmpty(oXML.<Task>.<CriticalDate>.<Id>.Value) Then
            sdTask.SetCriticalDate(oXML)
        End If

        sdTask.DateOpened = Now

        ' embed the Leap Doc Id into the sdTask object
        If Not String.IsNullOrEmpty(documentId) Then
            ' New Guid throws FormatException when <MatterId> is not a GUID. The document list for
            ' the matter is fetched and searched for documentId, and a link is inserted into the
            ' task body only when the link service finds a match.
            Dim documents As DocumentListResult = MatterInformation.GetDocList(New Guid(matterId), False)
            Dim documentLink As ElriZa.Services.Models.DocumentLink = ServiceLocator.Resolve(Of IDocumentLinkService).GetDocumentLinkFromDocList(documents.DocumentList, documentId, matterId)
            If documentLink IsNot Nothing Then
                InsertLink(sdTask.TaskItem, documentLink.LinkName, documentLink.LinkUrl)
            End If
        End If

        ' Display runs before Save, so when saveTaskOnOpen is True the inspector is already
        ' showing when the item is first saved.
        sdTask.TaskItem.Display()
        If saveTaskOnOpen Then
            sdTask.TaskItem.Save()
        End If
    End Sub

    ''' <summary>
    ''' Same creation path as the SuperDiary branch of CreateTask, but the new item is saved
    ''' straight away. ConvertToSuperDiary uses this after the user agrees to recreate a missing
    ''' task.
    ''' </summary>
    Public Function CreateAndSaveSDTask(oXML As XElement) As LEAPFunctionResult
        Dim iReturnCode As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            CreateSDApiTask(oXML, True)
            iReturnCode = LEAPFunctionResult.Success
        Catch ex As BrilaTroException
            _logger.Error(ex)
            ErrorHandlerUtils.ShowExpectedError(ex, AutomationSettings.ApplicationName)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try

        Return iReturnCode
    End Function


    ''' <summary>
    ''' Builds one LEAPTask for each &lt;TaskInformation&gt; child of the XML. Each one is reported
    ''' as an analytics event named after whether it has a precedent. When prompting is off, each
    ''' task is written and saved immediately; otherwise no write or save happens here. Any
    ''' exception, including a bad &lt;Prompt&gt; value, is logged and shown, and the method returns
    ''' Failure.
    ''' </summary>
    Private Function CreateLeapTask(ByVal oXML As XElement) As LEAPFunctionResult
        Dim bPrompt As Boolean = True
        Dim oTaskInformationXMLs As IEnumerable(Of XElement) = Nothing    'Task section of the XML data
        Dim iReturnCode As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim sEventName As String = String.Empty

        Try
            oTaskInformationXMLs = oXML.Elements.Where(Function(oRecord) oRecord.Name = "TaskInformation")

            ' Prompting stays on unless <Prompt> has text that CBool turns into False. For
            ' example, "False" or "0" turns it off, while a missing or empty element keeps it on.
            ' Text such as "maybe" makes CBool throw.
            If Not String.IsNullOrEmpty(oXML.<Prompt>.Value) Then
                If Not CBool(oXML.<Prompt>.Value) Then
                    bPrompt = False
                End If
            End If

            For Each oTaskInformationXML In oTaskInformationXMLs

                ' Each TaskInformation needs the matter context for CreateTaskFromXML. Adding an
                ' element that already has a parent copies it, so the source XML is left as it is.
                ' A missing element gives Nothing, and Add ignores it.
                oTaskInformationXML.Add(oXML.<MatterFileNumbers>.FirstOrDefault)
                oTaskInformationXML.Add(oXML.<MatterId>.FirstOrDefault)

                Dim objLEAPTask = New LEAPTask()
                objLEAPTask.CreateTaskFromXML(oTaskInformationXML, bPrompt)

                ' objLEAPTask is never Nothing right after New, so PrecedentId alone picks the
                ' name. An empty PrecedentId gives "CreateTaskFromXML"; any other value gives
                ' "CreateTaskWithPrecedentFromXML".
                If objLEAPTask IsNot Nothing AndAlso String.IsNullOrEmpty(objLEAPTask.PrecedentId) Then
                    sEventName = ElriZaActions.CreateTask.ToString & "FromXML"
                Else
                    sEventName = ElriZaActions.CreateTask.ToString & "WithPrecedentFromXML"
                End If
                SendEventUsingSourceToGoogle(sEventName, LEAPSource.NordeDor)

                ' Without a prompt there is no user step, so EventWrite(False) pushes the task
                ' data and LEAPSaveAndDiscardObject persists the task and discards the wrapper.
                If Not bPrompt Then
                    objLEAPTask.EventWrite(False)
                    objLEAPTask.LEAPSaveAndDiscardObject(False)
                End If
            Next

            iReturnCode = LEAPFunctionResult.Success

            'Destroy the form if it is open
            StatusForm.StatusFormHide()
        Catch ex As Exception
            _logger.Error(ex)
            StatusForm.StatusFormHide()
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try

        ' The status form is hidden on the success path, in the Catch and here, so it is gone
        ' whichever way the Try ends.
        StatusForm.StatusFormHide()

        _logger.Debug("CreateNewTask: " & iReturnCode.ToString)

        Return iReturnCode
    End Function


    ''' <summary>
    ''' Delete is the only event that TaskAutomationEventWorker accepts with an empty
    ''' &lt;Task_Outlook_GUID&gt;, because it can fall back to flagging the task list XML.
    ''' </summary>
    Public Function DeleteTasks(ByVal oXML As XElement) As LEAPFunctionResult
        Return TaskAutomationEvent(oXML, TaskAutomationEvents.Delete)
    End Function


    ''' <summary>
    ''' The localised DefaultSaveToMatter_Label string is the fallback result. For a tracked legacy
    ''' task, TaskHelper replaces it with a label built from the task's matter-based state and file
    ''' number.
    ''' </summary>
    Public Function GetAssignTaskMatterButtonLabel(ByVal oCurrentItem As Object, ByVal resourceSet As System.Resources.ResourceSet, ByVal defaultResourceSet As System.Resources.ResourceSet) As String
        Dim sDefaultResult As String = LanguageUtils.GetResourceString("DefaultSaveToMatter_Label", resourceSet, defaultResourceSet)

        Return CStr(TaskHelper(oCurrentItem,
                               sDefaultResult,
                               TaskHelperJobs.GetButtonLabel,
                               resourceSet,
                               defaultResourceSet))
    End Function


    ''' <summary>
    ''' When the helper yields Nothing, Return Nothing on a Guid function gives Guid.Empty.
    ''' Otherwise the result is the task's MatterGUID.
    ''' </summary>
    Public Function GetTaskMatterGlobalGUID(ByVal oCurrentItem As Object) As Guid
        Dim oRetVal As Object

        oRetVal = TaskHelper(oCurrentItem,
                             Nothing,
                             TaskHelperJobs.GetMatterGlobalGUID)

        If oRetVal Is Nothing Then Return Nothing
        Return CType(oRetVal, Guid)
    End Function


    ''' <summary>
    ''' Decides whether the &lt;Owner&gt; of one task XML is the current Outlook user. An X.400
    ''' owner is reduced to "GivenName Surname". An X.500 owner is replaced by its CN values, which
    ''' can be more than one candidate. Each candidate is then passed to Outlook.IsCurrentUser until
    ''' one matches. Nothing XML, an empty owner or any exception gives False.
    ''' </summary>
    Private Function IsOwnerCurrentUser(oXML As XElement) As Boolean
        ' A one-slot array, because the X.500 branch can replace it with several CN values, all of
        ' which are tried below.
        Dim sTaskOwner(0) As String
        Dim bIsOwnerCurrentUser As Boolean = False

        Try
            If IsNothing(oXML) Then
                _logger.Debug("DoesOwnerMatchCurrentUser: XML is nothing")
                Return bIsOwnerCurrentUser
            End If

            sTaskOwner(0) = oXML.<Owner>.Value

            If String.IsNullOrEmpty(sTaskOwner(0)) Then
                _logger.Debug("DoesOwnerMatchCurrentUser: XML Owner is empty")
                Return bIsOwnerCurrentUser
            End If

            ' Select Case True takes the first matching case, so an owner starting with "X400:" is
            ' parsed as X.400 even if it also contains "/O=". UCase makes both tests
            ' case-insensitive.
            Select Case True

                Case UCase(sTaskOwner(0)).StartsWith("X400:")
                    ' Set task owner to first and last name. Some users use two last names instead of two first names.
                    Using owner As New X400Address(sTaskOwner(0))
                        sTaskOwner(0) = $"{owner.GivenName} {owner.Surname}"
                    End Using

                Case UCase(sTaskOwner(0)).Contains("/O=")
                    Using x500Address As New X500Address(sTaskOwner(0))
                        sTaskOwner = x500Address.CommonNames.ToArray() 'Grab the 'CN' part and make it the owner
                    End Using

            End Select

            _logger.Debug($"DoesOwnerMatchCurrentUser - Current User: {Join(Outlook.UserAlias.ToArray(), " or ")}")
            _logger.Debug($"DoesOwnerMatchCurrentUser - Owner: {Join(sTaskOwner, " or ")}")

            ' The loop stops at the first candidate that matches. For example, two CN values where
            ' only the second is the user still give True.
            For Each owner In sTaskOwner
                If Outlook.IsCurrentUser(owner) Then
                    bIsOwnerCurrentUser = True
                    Exit For
                End If
            Next

        Catch ex As Exception
            _logger.Debug(ex)
        End Try

        _logger.Debug($"DoesOwnerMatchCurrentUser: {bIsOwnerCurrentUser}")
        Return bIsOwnerCurrentUser
    End Function


    ''' <summary>
    ''' The helper returns False when the item is not a tracked legacy task. CBool then converts the
    ''' Object result.
    ''' </summary>
    Public Function IsTaskMatterBased(ByVal oCurrentItem As Object) As Boolean
        Return CBool(TaskHelper(oCurrentItem, False, TaskHelperJobs.IsMatterBased))
    End Function


    ''' <summary>
    ''' Falls back to False in the same way as IsTaskMatterBased.
    ''' </summary>
    Public Function IsCreateDocumentAvailable(ByVal oCurrentItem As Object) As Boolean
        Return CBool(TaskHelper(oCurrentItem, False, TaskHelperJobs.IsCreateDocumentAvailable))
    End Function


    ''' <summary>
    ''' For a legacy task, this brings its matter to the front through OpenMatterTask.
    ''' </summary>
    Public Sub ShowTaskInMatter(ByVal oCurrentItem As Object)
        TaskHelper(oCurrentItem, Nothing, TaskHelperJobs.BringMatterToFront)
    End Sub

    Private m_bIsTeamsEnabled As Boolean = False
    Public Property IsTeamsEnabled() As Boolean
        Get
            Return m_bIsTeamsEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bIsTeamsEnabled = value
        End Set
    End Property


    ''' <summary>
    ''' SuperDiary XML opens one item found through RDO, with unsaved values from the front end
    ''' applied first. Other XML runs Open for each child of &lt;Tasks&gt;.
    ''' </summary>
    Public Function OpenTasks(ByVal oXML As XElement) As LEAPFunctionResult
        Dim bIsSuperDiaryXML As Boolean = SuperDiary.IsSuperdiaryXML(oXML)

        If IsNothing(bIsSuperDiaryXML) = False AndAlso bIsSuperDiaryXML = True Then
            Return FrontendSuperdiaryTaskAction(oXML, TaskAutomationEvents.Open)
        Else
            Return TaskAutomationEvent(oXML, TaskAutomationEvents.Open)
        End If
    End Function

    ''' <summary>
    ''' Tells the caller of TaskEvent which path handled the item.
    ''' </summary>
    Public Enum TaskResult As Integer
        SuperDiaryTask
        OutlookTask
    End Enum

    ''' <summary>
    ''' Entry point for events raised on a single Outlook task. bCancel is passed by reference so
    ''' the handlers can cancel Outlook's close or write.
    ''' </summary>
    Public Function TaskEvent(ByVal oTaskItem As Object,
                              ByVal iEvent As OutlookTaskEvents,
                              ByRef bCancel As Boolean) As TaskResult

        Dim retResult As TaskResult
        ' The left side catches items that are already SuperDiary items. Otherwise conversion is
        ' tried only when the firm uses SuperDiary and the item is not flagged Do Not Convert.
        ' Plain And evaluates both of those tests every time, and AndAlso stops
        ' ConvertLegacyTaskToSuperDiary from running unless both are True. The conversion itself
        ' saves the item, so evaluating this condition can change the task.
        If SuperDiary.IsSuperdiaryItem(oTaskItem) OrElse ((SuperDiary.IsFirmUsingSuperDiary() And GetTaskDoNotConvert(oTaskItem) = False) AndAlso (ConvertLegacyTaskToSuperDiary(oTaskItem) IsNot Nothing)) Then
            SuperdiaryTaskEvent(oTaskItem, iEvent, bCancel)
            retResult = TaskResult.SuperDiaryTask
        Else
            OutlookTaskEvent(oTaskItem, iEvent, bCancel)
            retResult = TaskResult.OutlookTask
            ' Clearing the flag on close means Do Not Convert only blocks conversion until the
            ' item is closed; the next event on it can try conversion again.
            If iEvent = OutlookTaskEvents.TaskClose Then
                SetTaskDoNotConvert(oTaskItem, False)
            End If
        End If

        Return retResult
    End Function

    ''' <summary>
    ''' Reads the "LEAP Do Not Convert" custom property through the task property schema. Any
    ''' failure is logged and gives False, which allows conversion.
    ''' </summary>
    Private Function GetTaskDoNotConvert(ByVal oTaskItem As Object) As Boolean
        Dim retVal As Boolean = False
        Try
            Using accessor As New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaTasks, oTaskItem.PropertyAccessor)
                retVal = CStr(accessor.GetCustomPropertyValue("LEAP Do Not Convert")).ToBoolean()
            End Using
        Catch ex As Exception
            _logger.Error(ex)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Stores the flag as the string "True" or "False", which GetTaskDoNotConvert reads back.
    ''' Errors are logged only.
    ''' </summary>
    Private Sub SetTaskDoNotConvert(ByVal oTaskItem As Object, ByVal bDoNotConvert As Boolean)
        Try
            Using accessor As New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaTasks, oTaskItem.PropertyAccessor)
                accessor.SetValue("LEAP Do Not Convert", CStr(bDoNotConvert))
            End Using
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an Outlook event to the tracked LEAPTask wrapper. GetItemFromCollection returns 0 when
    ''' the wrapper is found. Items the checker identifies as SuperDiary tasks are skipped. TaskSend
    ''' has no case here and falls to Case Else, unlike in SuperdiaryTaskEvent.
    ''' </summary>
    Public Sub OutlookTaskEvent(ByVal oTaskItem As Object, ByVal iEvent As OutlookTaskEvents, Optional ByRef bCancel As Boolean = False, Optional ByVal sPropertyName As String = "")
        Dim objLEAPTask As LEAPTask = Nothing

        Try
            'Validate the task object before initializing
            If Not IsNothing(oTaskItem) AndAlso GetItemFromCollection(oTaskItem, objLEAPTask) = 0 Then

                Dim checker As ISuperDiaryChecker = New SuperDiaryChecker(New SuperDiaryOutlookItem(oTaskItem))

                If checker.IsSuperDiaryTask() Then
                    Exit Sub
                End If

                Select Case iEvent
                    Case OutlookTaskEvents.TaskClose
                        objLEAPTask.EventClose(bCancel)
                    Case OutlookTaskEvents.TaskOpen
                        objLEAPTask.EventOpen()
                    Case OutlookTaskEvents.TaskWrite
                        objLEAPTask.EventWrite(bCancel)
                    Case OutlookTaskEvents.PropertyChange
                        objLEAPTask.EventPropertyChange(sPropertyName)
                    Case OutlookTaskEvents.TaskBeforeDelete
                        'Inject the delete date into the XML so that it can be exported and sent to LEAP
                        objLEAPTask.TaskDeleteDate = Now.ToString
                    Case Else
                        'Actions not yet supported
                End Select
            End If
        Catch ex As Exception
            _logger.Error(ex)
        Finally
            objLEAPTask = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' True only when MarkForDownload is 0, the none remote status. Any non-zero status, or a
    ''' failure to read the late-bound property, gives False. TaskItemsEvent uses this to decide
    ''' whether an ItemChange should resend the task.
    ''' </summary>
    Private Function IsRemoteStatusNone(ByVal oTaskItem As Object) As Boolean
        Try
            _logger.Debug($"Mark for download is {oTaskItem.MarkForDownload}")

            If oTaskItem.MarkForDownload <> 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            _logger.Debug(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Despite the name, this can change the task. It finds the same item in the RDO default Tasks
    ''' folder by EntryID and lets SyncTaskValuesWithRDO copy differing values onto the Outlook
    ''' item, returning True if anything changed. An item with no EntryID, or one that RDO cannot
    ''' find, gives False. Nothing is saved here.
    ''' </summary>
    Public Function IsTaskOutOfSync(taskItem As TaskItem, Optional forceSync As Boolean = False) As Boolean

        If taskItem.EntryID IsNot Nothing Then
            ' The late-bound RDO GetDefaultFolder call is given the folder constant as a plain
            ' Integer.
            Dim olTasks As Integer = OlDefaultFolders.olFolderTasks

            ' Find the corresponding RDO task
            Dim rdoTask = Outlook.RDOSession _
                        .GetDefaultFolder(olTasks) _
                        .Items _
                        .Find(String.Format("SELECT EntryID FROM Folder WHERE ""EntryID"" = '{0}'", taskItem.EntryID))

            If rdoTask IsNot Nothing Then
                Return SyncTaskValuesWithRDO(taskItem, rdoTask, forceSync)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies eleven properties from the RDO item onto the Outlook TaskItem wherever they differ,
    ''' so the RDO values win. It returns True if at least one property was overwritten. The task is
    ''' not saved here.
    ''' </summary>
    Public Function SyncTaskValuesWithRDO(task As TaskItem, rdoTask As Object, forceSync As Boolean) As Boolean

        Dim result As Boolean = False

        ' Only do the compare if the modified dates are older than 5 seconds.  Saves us doing 10 comparisions every time we open a task
        If (DateDiff(DateInterval.Second, task.LastModificationTime, CDate(rdoTask.LastModificationTime)) > 5) Or forceSync Then

            ' String.Compare is case-sensitive, so a change only in letter case still overwrites
            ' the subject.
            If String.Compare(rdoTask.Subject, task.Subject) <> 0 Then
                task.Subject = rdoTask.Subject
                result = True
            End If

            If rdoTask.Status <> task.Status Then
                task.Status = rdoTask.Status
                result = True
            End If

            If rdoTask.Importance <> task.Importance Then
                task.Importance = rdoTask.Importance
                result = True
            End If

            If rdoTask.StartDate <> task.StartDate Then
                task.StartDate = rdoTask.StartDate
                result = True
            End If

            If rdoTask.PercentComplete <> task.PercentComplete Then
                task.PercentComplete = rdoTask.PercentComplete
                result = True
            End If

            If rdoTask.ReminderTime <> task.ReminderTime Then
                task.ReminderTime = rdoTask.ReminderTime
                result = True
            End If

            If rdoTask.DateCompleted <> task.DateCompleted Then
                task.DateCompleted = rdoTask.DateCompleted
                result = True
            End If

            If rdoTask.ReminderSet <> task.ReminderSet Then
                task.ReminderSet = rdoTask.ReminderSet
                result = True
            End If

            If rdoTask.SchedulePlusPriority <> task.SchedulePlusPriority Then
                task.SchedulePlusPriority = rdoTask.SchedulePlusPriority
                result = True
            End If

            If String.Compare(rdoTask.Body, task.Body) <> 0 Then
                task.Body = rdoTask.Body
                result = True
            End If

            If rdoTask.DueDate <> task.DueDate Then
                task.DueDate = rdoTask.DueDate
                result = True
            End If
        End If


        Return result

    End Function


    Public Sub SuperdiaryTaskEvent(ByVal oTaskItem As Object,
                                   ByVal iEvent As OutlookTaskEvents,
                                   Optional ByRef bCancel As Boolean = False,
                                   Optional ByVal sPropertyName As String = "")

        Dim objLEAPTask As SuperDiaryAPITask = Nothing

        Try
            'Validate the task object before initializing
            If Not IsNothing(oTaskItem) Then

                If GetItemFromSuperDiaryApiCollection(oTaskItem, objLEAPTask) <> 0 Then

                    ' Delegator is read late-bound from the item. Plain Or evaluates both event
                    ' tests, which has no side effects here.
                    If Not String.IsNullOrEmpty(oTaskItem.Delegator) AndAlso (iEvent = OutlookTaskEvents.TaskWrite Or iEvent = OutlookTaskEvents.TaskSend) Then

                        objLEAPTask = New SuperDiaryAPITask(oTaskItem)
                        objLEAPTask.AssignDelegatedTask(False)

                        SuperDiary.DelegateTodo(objLEAPTask.ClientID.ToString(), objLEAPTask.CurrentEmail)
                    End If

                    Exit Sub
                End If

                Select Case iEvent
                    Case OutlookTaskEvents.TaskClose
                        objLEAPTask.EventClose(bCancel)
                    Case OutlookTaskEvents.TaskOpen
                        ' Before the open handler runs, the item is first refreshed from RDO, and
                        ' the wrapper records whether anything had to be copied.
                        objLEAPTask.IsOutOfSync = IsTaskOutOfSync(oTaskItem)
                        objLEAPTask.EventOpen()
                    Case OutlookTaskEvents.TaskWrite, OutlookTaskEvents.TaskSend
                        objLEAPTask.EventWrite(bCancel)
                    Case OutlookTaskEvents.PropertyChange
                        objLEAPTask.EventPropertyChange(sPropertyName)
                    Case OutlookTaskEvents.TaskBeforeDelete
                        'Inject the delete date into the XML so that it can be exported and sent to LEAP
                        objLEAPTask.TaskDeleteDate = Now.ToString
                    Case Else
                        'Actions not yet supported
                End Select
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        objLEAPTask = Nothing
    End Sub

    ''' <summary>
    ''' Returns the value of the first "O=" segment of an X.500 style path. The key is matched
    ''' case-insensitively, and the whole input is returned when no such segment exists. For
    ''' example, "/o=Org/ou=Grp/cn=Name" gives "Org", and "/O=a=b" gives "a" because only the part
    ''' after the first "=" is taken.
    ''' </summary>
    Private Function ParseX500(sValue As String) As String
        Dim sReturnValue As String = sValue
        For Each sPiece As String In sValue.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)
            If sPiece.Contains("=") Then
                Dim aPieces() = sPiece.Split("=")
                If aPieces.Count >= 2 Then
                    Dim sKey As String = aPieces(0)
                    Dim sInValue As String = aPieces(1)
                    If UCase(sKey) = "O" Then
                        sReturnValue = sInValue
                        Exit For
                    End If
                End If
            End If
        Next
        Return sReturnValue
    End Function

    ''' <summary>
    ''' Refresh is the one event that TaskAutomationEventWorker never converts to SuperDiary, even
    ''' when the firm uses SuperDiary.
    ''' </summary>
    Public Function RefreshTasks(ByVal oXML As XElement) As LEAPFunctionResult
        Return TaskAutomationEvent(oXML, TaskAutomationEvents.Refresh)
    End Function


    ''' <summary>
    ''' Works only for tracked legacy tasks; an untracked item returns with nothing shown.
    ''' </summary>
    Public Sub ShowTaskProperties(ByVal oTaskItem As Object)
        Dim objLEAPTask As LEAPTask = Nothing

        Try
            If GetItemFromCollection(oTaskItem, objLEAPTask) <> 0 Then Exit Sub

            PublicInformation.ShowObjectProperties(objLEAPTask)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        Finally
            objLEAPTask = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Shared by the XML-driven task events. It decides once whether owner warnings may be shown,
    ''' then runs the worker for each child of &lt;Tasks&gt;. A BrilaTroException from the worker,
    ''' for example a missing task id, stops the rest of the batch and is shown as an unexpected
    ''' error. The worker results are discarded, so Success only means every task was visited.
    ''' </summary>
    Friend Function TaskAutomationEvent(ByVal oXML As XElement, ByVal oEvent As TaskAutomationEvents) As LEAPFunctionResult
        Dim oTaskXML As IEnumerable(Of XElement)
        Dim iReturnCode As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' DisplayTaskMessages rethrows its own errors as BrilaTroException, which the Catch
            ' below handles.
            Dim bDisplayCurrentUserMessage As Boolean = DisplayTaskMessages(oXML)

            'Instantiate Outlook before checking if it has been got
            If IsNothing(Outlook.OutlookApplication) Then
                _logger.Debug("TaskAutomationEvent: The Outlook Application object is nothing")
                ' Exit Try leaves iReturnCode at Failure and skips every task.
                Exit Try
            End If

            oTaskXML = oXML.<Tasks>.Elements

            For Each Task As XElement In oTaskXML
                TaskAutomationEventWorker(Task, oEvent, bDisplayCurrentUserMessage)
            Next

            iReturnCode = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try

        _logger.Debug("RefreshTasks: " & iReturnCode.ToString)

        Return iReturnCode
    End Function

    Friend Function FrontendSuperdiaryTaskAction(ByVal oXML As XElement, ByVal oEvent As TaskAutomationEvents) As LEAPFunctionResult

        Dim iReturnCode As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim appItem As TaskItem = Nothing
        Try
            appItem = GetTaskUsingRedemption(oXML)
            If IsNothing(appItem) Then Exit Function
            PopulateTaskWithUnsavedDataFromFrontend(oXML, appItem)

            Select Case oEvent
                Case TaskAutomationEvents.Open
                    ' New Guid throws for a <MatterId> that is not a GUID; the Catch logs it and
                    ' the result stays Failure.
                    Dim sdTask As SuperDiaryAPITask = New SuperDiaryAPITask(appItem, oXML.<Todo_GUID>.Value, oXML.<TaskId>.Value, oXML.<FirmId>.Value, oXML.<MatterId>.Value, oXML.<MatterNo>.Value, False) With {
                        .MatterGUID = New Guid(oXML.<MatterId>.Value)
                    }

                    sdTask.PopulateOwnerInfo(oXML)
                    sdTask.DateOpened = Now
                    appItem.Display()
            End Select

            iReturnCode = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try

        Return iReturnCode
    End Function

    ''' <summary>
    ''' Only assignees with an empty &lt;StaffId&gt; are added to sdTask.Assignees.
    ''' </summary>
    Private Function PopulateSubscribersAndAttendeesListFromFrontend(ByVal oXML As XElement, ByRef sdTask As SuperDiaryAPITask)
        If oXML.<Task>.<Assignees>.Nodes.Any Then
            For Each user As XElement In oXML.<Task>.<Assignees>.Elements
                If String.IsNullOrEmpty(user.<StaffId>.Value) Then
                    Dim currentUser As New ElriZa.Services.SuperDiary.EmailAddress
                    currentUser.StaffId = user.<StaffId>.Value
                    currentUser.Name = user.<Name>.Value
                    currentUser.Address = user.<UserId>.Value
                    sdTask.Assignees.Add(currentUser)
                Else
                    Dim currentUser As New ElriZa.Services.SuperDiary.EmailAddress
                    currentUser.StaffId = user.<StaffId>.Value
                    currentUser.Name = user.<Name>.Value
                    currentUser.Address = user.<UserId>.Value
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Maps each descendant of &lt;TaskUnsavedValues&gt; onto the item by element name, with
    ''' EndDate setting DueDate; other names are ignored. Convert.ToDateTime uses the current
    ''' culture and throws on empty or invalid text, which reaches FrontendSuperdiaryTaskAction's
    ''' Catch. The item is not saved here.
    ''' </summary>
    Private Function PopulateTaskWithUnsavedDataFromFrontend(ByVal oXML As XElement, ByRef taskItem As TaskItem)
        If oXML.<TaskUnsavedValues>.Nodes.Any Then
            For Each appointmentDetail In oXML.<TaskUnsavedValues>.Descendants
                Select Case appointmentDetail.Name
                    Case "Subject"
                        taskItem.Subject = appointmentDetail.Value
                    Case "Body"
                        taskItem.Body = appointmentDetail.Value
                    Case "StartDate"
                        taskItem.StartDate = Convert.ToDateTime(appointmentDetail.Value)
                    Case "EndDate"
                        taskItem.DueDate = Convert.ToDateTime(appointmentDetail.Value)
                End Select
            Next
        End If

    End Function

    ''' <summary>
    ''' Returns False when more than one task in the batch is owned by someone else, so a batch of
    ''' foreign tasks does not raise one message box per task. Example: three tasks with two foreign
    ''' owners give False; one foreign owner gives True. Any error is rethrown as BrilaTroException.
    ''' </summary>
    Private Function DisplayTaskMessages(oXML As XElement) As Boolean
        Dim bShowMessage As Boolean = True
        Dim iCount As Integer = 0

        Try
            For Each Task As XElement In oXML.<Tasks>.Elements
                If Not IsOwnerCurrentUser(Task) Then
                    iCount += 1
                End If
            Next

            If iCount > 1 Then bShowMessage = False

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        Return bShowMessage
    End Function

    ''' <summary>
    ''' Handles one task element. It requires an entry id unless the event is Delete, and skips
    ''' tasks the current user does not own. It then looks up the Outlook item by entry id, then by
    ''' task GUID. On SuperDiary firms a found legacy item may be converted before the event runs;
    ''' otherwise the event runs on a LEAPTask. The COM item is released at the end.
    ''' </summary>
    Private Function TaskAutomationEventWorker(ByVal oTaskXML As XElement,
                                               ByVal oAutomationEvent As TaskAutomationEvents,
                                               ByVal bDisplayCurrentUserMessage As Boolean) As LEAPFunctionResult

        Dim oTask As Object = Nothing
        Dim iReturnCode As LEAPFunctionResult = LEAPFunctionResult.Failure

        Dim sTaskEntryId As String = String.Empty
        sTaskEntryId = oTaskXML.<Task_Outlook_GUID>.Value

        ' Delete can go on without an entry id, because it can flag the record in the task list
        ' XML instead.
        If String.IsNullOrEmpty(sTaskEntryId) AndAlso oAutomationEvent <> TaskAutomationEvents.Delete Then
            Throw New BrilaTroException("No task id has been passed")
        End If

        ' Another user's task is never changed here. The warning is shown only when the batch has
        ' at most one such task.
        If Not IsOwnerCurrentUser(oTaskXML) Then
            _logger.Debug("This user is not the owner of this task")
            If bDisplayCurrentUserMessage Then
                MsgBox(String.Format(My.Resources.MessageTaskNotOwner, oTaskXML.<Owner>.Value, oAutomationEvent.ToString), CType(MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, MsgBoxStyle), AutomationSettings.ApplicationName)
            End If
            Exit Function
        End If

        'See if the task can be accessed using the Outlook Object Model and the Mailbox entry id
        Try
            If Not String.IsNullOrEmpty(sTaskEntryId) Then
                _logger.Info($"Getting Task id by Entry Id {sTaskEntryId}")
                oTask = Outlook.GetItemFromId(sTaskEntryId)
            End If
        Catch ex As Exception
        End Try

        ' A Delete with no reachable Outlook item only flags DeleteCode in the matter's task list
        ' XML.
        If IsNothing(oTask) AndAlso (oAutomationEvent = TaskAutomationEvents.Delete) Then
            iReturnCode = ChangeTaskDeleteCode(oTaskXML)
        Else
            If IsNothing(oTask) Then
                _logger.Info("try getting task by leapguid")
                'See if the task can be accessed using LEAP's globally unique task id
                If GetTaskFromLEAPGuid(oTaskXML, oTask) = LEAPFunctionResult.Failure Then

                    If SuperDiary.IsFirmUsingSuperDiary() Then
                        ConvertToSuperDiary(oTaskXML)
                    Else
                        MsgBox($"{[Public].PublicInformation.ApplicationName} could not find task within this Outlook Profile.", MsgBoxStyle.Information, AutomationSettings.ApplicationName)
                    End If
                Else
                    ' When conversion returns Nothing, control falls through to the legacy
                    ' LEAPTask path below with the same item.
                    If oAutomationEvent <> TaskAutomationEvents.Refresh AndAlso SuperDiary.IsFirmUsingSuperDiary() Then

                        Dim sdLegacyConvertedTask As SuperDiaryAPITask = ConvertLegacyTaskToSuperDiary(oTask, oTaskXML)
                        If sdLegacyConvertedTask IsNot Nothing Then
                            sdLegacyConvertedTask.PerformAutomationEvent(oAutomationEvent)
                            ' Open leaves the item showing and Delete has already acted on it, so
                            ' only the other events are saved afterwards.
                            If oAutomationEvent <> TaskAutomationEvents.Open AndAlso oAutomationEvent <> TaskAutomationEvents.Delete Then sdLegacyConvertedTask.LEAPSaveAndDiscardObject()
                            Return LEAPFunctionResult.Success
                        End If

                    End If
                End If
            End If

            If IsNothing(oTask) = False Then
                Dim oLEAPTask As New LEAPTask(oTask)
                oLEAPTask.PerformAutomationEvent(oAutomationEvent)
                ' An opened task stays displayed and is not saved here; every other event saves
                ' and discards the wrapper.
                If oAutomationEvent <> TaskAutomationEvents.Open Then
                    oLEAPTask.LEAPSaveAndDiscardObject()
                End If

                iReturnCode = LEAPFunctionResult.Success
            End If
        End If

        'Destroy the Outlook task object
        If IsNothing(oTask) = False Then
            ' The COM reference is released once it is no longer used, so the Outlook item is not
            ' held open.
            ElriZa.Services.Utils.ComObjects.FinalRelease(oTask)
            oTask = Nothing
        End If

        _logger.Debug("TaskAutomationEvent:  " & iReturnCode.ToString)

        Return iReturnCode
    End Function

    ''' <summary>
    ''' Offers to recreate a missing task only when the task's LinkedOwner UserId equals the current
    ''' user's GUID. String.Equals is ordinal and Guid.ToString gives lower case, so an upper-case
    ''' GUID in the XML does not match. On Yes, the XML is reshaped by
    ''' OutlookLeapMarkup.OpenAndSaveTaskXML and created and saved through CreateAndSaveSDTask.
    ''' </summary>
    Private Sub ConvertToSuperDiary(oXML As XElement)


        Dim currentUURecId = AutomationSettings.UserGuid.ToString()
        Dim LinkedOwnerGuid As String = oXML.Elements("LinkedOwner")?.Elements("UserId")?.Value


        If String.Equals(currentUURecId, LinkedOwnerGuid) Then
            If MessageBox.Show("This task could not be found. Would you like to create it now?", $"{[Public].PublicInformation.ApplicationName}", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                CreateAndSaveSDTask(OutlookLeapMarkup.OpenAndSaveTaskXML(oXML))
            End If
        End If

    End Sub
    Private Function GetTaskUsingRedemption(taskXML As XElement) As TaskItem
        Dim strTaskEntryId As String = String.Empty
        Const level As Integer = OlDefaultFolders.olFolderTasks
        Dim appItem As Object = Nothing
        Dim rdoTaskItem As Object = Nothing
        Dim todoGuid As String = String.Empty
        Dim taskId As String = String.Empty
        Const todoGuidProperty As String = "http://schemas.microsoft.com/mapi/string/{3BCC4486-8274-4CA0-9C0D-2F2614AC56BF}/SD_TodoGuid/0x0000001F"
        Const todoTaskIdProperty As String = "http://schemas.microsoft.com/mapi/string/{3BCC4486-8274-4CA0-9C0D-2F2614AC56BF}/SD_ClientId/0x0000001F"

        Try

            If String.IsNullOrEmpty(taskXML.<TaskId>.Value) Then
                _logger.Debug("No <TaskId> provided from Front end")
                Throw New BrilaTroException("The Task cannot be opened, no TaskId has been provided")
            End If

            todoGuid = taskXML.<Todo_GUID>.Value
            taskId = taskXML.<TaskId>.Value

            Dim rdoFolder = Outlook.RDOSession.GetDefaultFolder(level)
            ' Single quotes are doubled so the id stays inside the quoted literal of the RDO SQL
            ' query.
            rdoTaskItem = rdoFolder.Items.Find($"SELECT EntryID FROM Folder WHERE ""{todoGuidProperty}"" = '{todoGuid?.Replace("'", "''")}'")
            If IsNothing(rdoTaskItem) Then
                rdoTaskItem = rdoFolder.Items.Find($"SELECT EntryID FROM Folder WHERE ""{todoTaskIdProperty}"" = '{taskId.Replace("'", "''")}'")

                If IsNothing(rdoTaskItem) Then
                    ' This is to support legacy entries converted from MAPI before outlook was updated
                    rdoTaskItem = rdoFolder.Items.Find($"SELECT EntryID FROM Folder WHERE ""http://schemas.microsoft.com/mapi/string/{{E550B918-9859-47B9-8095-97E4E72F1926}}/IOpenTypedFacet.Leap_Todo_ExtendedProperties/0x0000001F"" LIKE '%{taskId.Replace("'", "''")}%'")

                    If IsNothing(rdoTaskItem) Then
                        _logger.Debug($"The rdoTask was not found in the rdoFolder with a SD_TodoGuid of {todoGuid}")
                        MessageBox.Show($"The task cannot be found in the default outlook calendar.", $"{PublicInformation.ApplicationName}", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Function
                    End If

                End If
            End If
            strTaskEntryId = rdoTaskItem.EntryID
            appItem = Outlook.OutlookApplication.Session.GetItemFromID(strTaskEntryId)
            If IsNothing(appItem) Then
                _logger.Debug($"The TaskItem was not found using Interop for EntryId: {strTaskEntryId}")
                MessageBox.Show($"The task cannot be found in the default outlook calendar.", $"{PublicInformation.ApplicationName}", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Function
            End If

            _logger.Debug($"Successfully found the TaskItem with EntryId: {strTaskEntryId}")
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try

        Return appItem
    End Function

    ''' <summary>
    ''' Scans every item in the default Tasks folder, wraps each in LEAPTask and compares its
    ''' TaskGUID with &lt;TaskId&gt; converted to a GUID. The first match is returned through
    ''' oTaskItem with Success. The cost grows with folder size. A failure on a single item is
    ''' logged and the scan continues.
    ''' </summary>
    Private Function GetTaskFromLEAPGuid(ByVal oTaskXML As XElement, ByRef oTaskItem As Object) As LEAPFunctionResult
        Dim iReturnCode As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oNS As Object = Nothing

        Try
            oNS = Outlook.OutlookApplication.GetNamespace("MAPI")

            For Each oItem As TaskItem In oNS.GetDefaultFolder(OlDefaultFolders.olFolderTasks).Items
                Try
                    Dim oLEAPTask As New LEAPTask(oItem)
                    If oLEAPTask.TaskGUID = oTaskXML.<TaskId>.Value.ToGUID() Then
                        oTaskItem = oItem
                        iReturnCode = LEAPFunctionResult.Success
                        Exit For
                    End If
                Catch ex As Exception
                    _logger.Error(ex)
                End Try
            Next
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try

        Return iReturnCode
    End Function


    ''' <summary>
    ''' Goes through TaskHelper, so only legacy tasks that are not SuperDiary items reach
    ''' CreateDocument.
    ''' </summary>
    Public Sub TaskCreateDocument(ByVal oCurrentItem As Object)
        TaskHelper(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.CreateDocument)
    End Sub


    ''' <summary>
    ''' LEAPTaskHelper has no case for CreateSDDocument, so for legacy items this does nothing.
    ''' CreateSDDocument below goes through TaskAction and handles SuperDiary items.
    ''' </summary>
    Public Sub TaskCreateSDDocument(ByVal oCurrentItem As Object)
        TaskHelper(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.CreateSDDocument)
    End Sub


    ''' <summary>
    ''' For a legacy task, the group is shown only when the user owns the task; otherwise the
    ''' default False is used.
    ''' </summary>
    Public Function TaskGroupVisible(ByVal oCurrentItem As Object) As Boolean
        Return CBool(TaskHelper(oCurrentItem, False, TaskHelperJobs.GroupVisible))
    End Function


    ''' <summary>
    ''' Handles folder-level add and change events. Invalid items and SuperDiary items are ignored.
    ''' Any event other than ItemChange always resends, while ItemChange resends only when the
    ''' remote status is none. For a matter-based task whose resend succeeds, the wrapper is then
    ''' saved and discarded.
    ''' </summary>
    Public Sub TaskItemsEvent(ByVal oTaskItem As Object, ByVal iTaskItemsEvent As TaskItemsEvents)
        Dim oLEAPTask As LEAPTask = Nothing
        Dim bStatusChange As Boolean

        Try
            Dim oOutlookItem As New SuperDiaryOutlookItem(oTaskItem)

            If oOutlookItem.IsValidItem = False Then Exit Sub

            Dim checker As ISuperDiaryChecker = New SuperDiaryChecker(oOutlookItem)

            If checker.IsSuperDiary() Then Exit Sub

            bStatusChange = True

            If iTaskItemsEvent = TaskItemsEvents.ItemChange Then
                bStatusChange = IsRemoteStatusNone(oTaskItem)
            End If

            If bStatusChange = True Then
                oLEAPTask = New LEAPTask(oTaskItem)
                If oLEAPTask.IsMatterBased() = False Then Exit Sub
                If oLEAPTask.ResendInfoToLEAP <> LEAPFunctionResult.Success Then Exit Sub
                oLEAPTask.LEAPSaveAndDiscardObject()
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try
    End Sub


    ''' <summary>
    ''' Runs SetDueDate on the tracked legacy task, if there is one.
    ''' </summary>
    Public Sub TaskSetDueDate(ByVal oCurrentItem As Object)
        TaskHelper(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.SetDueDate)
    End Sub

    ''' <summary>
    ''' Adds a time entry through SaveNewTimeEntry on the tracked legacy task.
    ''' </summary>
    Public Sub TaskAddTimeEntry(ByVal oCurrentItem As Object)
        TaskHelper(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.TaskAddTimeEntry)
    End Sub


    ''' <summary>
    ''' The legacy helper asks for Yes/No confirmation, naming the matter file number, before
    ''' removing the matter details.
    ''' </summary>
    Public Sub TaskRemoveMatterDetails(ByVal oCurrentItem As Object)
        TaskHelper(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.RemoveMatterDetails)
    End Sub


    ''' <summary>
    ''' SuperDiary items, given either as a SuperDiaryAPITask or as a raw item found in the
    ''' SuperDiary collection, go to ProcessSuperDiaryApiTaskAction. Everything else goes to
    ''' TaskHelper. Errors are logged and shown.
    ''' </summary>
    Private Sub TaskAction(ByVal oTaskItem As Object, ByVal oDefaultResult As Object, ByVal oJob As TaskHelperJobs)
        Try
            If SuperDiary.IsSuperdiaryItem(oTaskItem) = True Then
                Dim oLEAPTask As SuperDiaryAPITask = Nothing

                If TypeOf oTaskItem Is SuperDiaryAPITask Then
                    oLEAPTask = CType(oTaskItem, SuperDiaryAPITask)
                Else
                    If GetItemFromSuperDiaryApiCollection(oTaskItem, oLEAPTask) <> 0 Then Exit Sub
                End If

                ProcessSuperDiaryApiTaskAction(oLEAPTask, oJob)
            Else
                TaskHelper(oTaskItem,
                           oDefaultResult,
                           oJob)
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try
    End Sub


    ''' <summary>
    ''' Only CreateSDDocument and ShowContactsDialog are handled; any other job passed here is
    ''' ignored.
    ''' </summary>
    Private Sub ProcessSuperDiaryApiTaskAction(ByVal superdiaryTask As SuperDiaryAPITask,
                                               ByVal taskAction As TaskHelperJobs)
        Try
            Select Case taskAction
                Case TaskHelperJobs.CreateSDDocument
                    superdiaryTask.CreateSDDocument()
                Case TaskHelperJobs.ShowContactsDialog
                    superdiaryTask.ShowContactsDialog()
            End Select
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try
    End Sub


    ''' <summary>
    ''' Chooses the SuperDiary or the legacy helper for the item and returns whatever that helper
    ''' returns. The resource sets only matter for the GetButtonLabel job.
    ''' </summary>
    Private Function TaskHelper(ByVal oCurrentItem As Object,
                                ByVal oDefaultResult As Object,
                                ByVal oJob As TaskHelperJobs,
                                Optional ByVal resourceSet As System.Resources.ResourceSet = Nothing,
                                Optional ByVal defaultResourceSet As System.Resources.ResourceSet = Nothing) As Object

        If SuperDiary.IsSuperdiaryItem(oCurrentItem) Then
            Return SuperdiaryTaskHelper(oCurrentItem, oDefaultResult, oJob, resourceSet, defaultResourceSet)
        Else
            Return LEAPTaskHelper(oCurrentItem, oDefaultResult, oJob, resourceSet, defaultResourceSet)
        End If

    End Function


    ''' <summary>
    ''' Returns oDefaultResult when the item is not tracked, when it is a SuperDiary item, or when
    ''' the job has no case below. There is no Catch, so exceptions from LEAPTask pass to the public
    ''' wrapper's caller. The Finally only drops the local reference.
    ''' </summary>
    Private Function LEAPTaskHelper(ByVal oCurrentItem As Object,
                                    ByVal oDefaultResult As Object,
                                    ByVal oJob As TaskHelperJobs,
                                    Optional ByVal resourceSet As System.Resources.ResourceSet = Nothing,
                                    Optional ByVal defaultResourceSet As System.Resources.ResourceSet = Nothing) As Object

        Dim oRetVal As Object = oDefaultResult
        Dim oTask As LEAPTask = Nothing
        Dim superDiaryChecker As ISuperDiaryChecker
        Try
            _logger.Debug($"GenericTaskHelper: {oJob}")
            If GetItemFromCollection(oCurrentItem, oTask) <> 0 Then
                _logger.Debug("GenericTaskHelper: LEAP Task not found in collection")
                Return oRetVal
            End If

            superDiaryChecker = New SuperDiaryChecker(New SuperDiaryOutlookItem(oCurrentItem))
            If superDiaryChecker.IsSuperDiary Then
                Return oRetVal
            End If
            Select Case oJob
                Case TaskHelperJobs.CreateDocument
                    oTask.CreateDocument()
                Case TaskHelperJobs.GetButtonLabel
                    oRetVal = OutlookEmail.GetAssignToMatterButtonLabel(resourceSet, defaultResourceSet, oTask.IsMatterBased, oTask.MatterFileNumber)
                Case TaskHelperJobs.GetMatterGlobalGUID
                    oRetVal = oTask.MatterGUID
                Case TaskHelperJobs.GroupVisible
                    oRetVal = oTask.IsUserTaskOwner()
                Case TaskHelperJobs.IsCreateDocumentAvailable
                    oRetVal = oTask.IsCreateDocumentAvailable()
                Case TaskHelperJobs.IsMatterBased
                    oRetVal = oTask.IsMatterBased()
                Case TaskHelperJobs.SetDueDate
                    oTask.SetDueDate()
                Case TaskHelperJobs.RemoveMatterDetails
                    If MsgBox(String.Format("Remove this task from Matter '{0}' ?", oTask.MatterFileNumber), CType(MsgBoxStyle.YesNo + MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, MsgBoxStyle), AutomationSettings.ApplicationName) = MsgBoxResult.Yes Then
                        oTask.RemoveMatterDetails()
                    End If
                Case TaskHelperJobs.BringMatterToFront
                    oTask.OpenMatterTask()
                Case TaskHelperJobs.TaskAddTimeEntry
                    oTask.SaveNewTimeEntry()
                Case TaskHelperJobs.ShowSubscribersDialog
                    oTask.ShowSubscribersDialog(True)
                Case TaskHelperJobs.ToggleIsBillable
                    oTask.ToggleBillable()
                Case TaskHelperJobs.SendToTeams
                    oTask.SendTaskToTeams()
            End Select
        Finally
            oTask = Nothing
        End Try

        Return oRetVal
    End Function
    '########################  Context menu actions  ########################

    Public Sub ShowSubscribersDialog(ByVal oCurrentItem As Object)
        TaskHelper(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.ShowSubscribersDialog)
    End Sub

    Public Sub ShowAttachmentCorrespondenceDialog(ByVal oCurrentItem As Object)
        TaskAction(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.ShowAttachCorrespondenceDialog)
    End Sub

    Public Sub ShowSubscribersAssigneesDialog(ByVal oCurrentItem As Object, ByVal isSuperdiaryItem As Boolean)
        TaskAction(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.ShowSubscribersAssigneesDialog)
    End Sub

    Public Sub ShowMatterContactsInDialog(ByVal oCurrentItem As Object, ByVal isSuperdiaryItem As Boolean)
        TaskAction(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.ShowContactsDialog)
    End Sub

    Public Sub CreateSDDocument(ByVal oCurrentItem As Object)
        TaskAction(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.CreateSDDocument)
    End Sub

    Public Sub SendToTeams(ByVal oCurrentItem As Object)
        TaskHelper(oCurrentItem,
                   Nothing,
                   TaskHelperJobs.SendToTeams)
    End Sub

    ''' <summary>
    ''' Job codes shared by TaskHelper and TaskAction. The Integer values follow declaration order,
    ''' starting at 0.
    ''' </summary>
    Private Enum TaskHelperJobs As Integer
        GetButtonLabel
        IsMatterBased
        IsCreateDocumentAvailable
        LaunchInspectorAssignment
        CreateDocument
        CreateSDDocument
        GroupVisible
        SetDueDate
        RemoveMatterDetails
        GetMatterGlobalGUID
        BringMatterToFront
        TaskAddTimeEntry
        ShowSubscribersDialog
        ShowAttachCorrespondenceDialog
        ShowSubscribersAssigneesDialog
        ShowContactsDialog
        ToggleIsBillable
        SendToTeams
    End Enum

#Region "Billable"

    ''' <summary>
    ''' Returns the tracked wrapper, either SuperDiaryAPITask or LEAPTask, for an Outlook item. It
    ''' returns Nothing when the item is not in its collection or a lookup fails. The result type is
    ''' Object, so callers either use it late-bound or convert it to TaskBase.
    ''' </summary>
    Private Function GetLEAPTask(todoItem As Object) As Object
        Try
            If SuperDiary.IsSuperdiaryItem(todoItem) Then
                Dim leapTodo As SuperDiaryAPITask = Nothing

                If todoItem IsNot Nothing AndAlso GetItemFromSuperDiaryApiCollection(todoItem, leapTodo) = 0 Then
                    Return leapTodo
                End If
            Else
                Dim leapTodo As LEAPTask = Nothing

                If todoItem IsNot Nothing AndAlso GetItemFromCollection(todoItem, leapTodo) = 0 Then
                    Return leapTodo
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return Nothing
    End Function

    Public Function IsBillable(oTaskItem As Object) As Boolean
        Try
            Dim leapTodo = GetLEAPTask(oTaskItem)
            If leapTodo IsNot Nothing Then
                ' IsBillable is read late-bound and works for either wrapper type.
                Return leapTodo.IsBillable
            End If

            Return False
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For legacy tasks this calls ToggleBillable; SuperDiary items take SuperdiaryTaskHelper's
    ''' path.
    ''' </summary>
    Public Sub ToggleBillable(oTaskItem As Object)
        TaskHelper(oTaskItem,
                       Nothing,
                       TaskHelperJobs.ToggleIsBillable)
    End Sub

    ''' <summary>
    ''' If reading the billable state fails, the label text for the non-billable state is used.
    ''' </summary>
    Public Function GetBillableLabel(ByVal oTaskItem As Object, ByVal resourceManager As System.Resources.ResourceManager) As String
        Try
            Return LabelUtils.GetBillableTextFromResourceFile(IsBillable(oTaskItem), HostApplicationTypes.MicrosoftOutlook, resourceManager)
        Catch ex As Exception
            _logger.Error(ex)
            Return LabelUtils.GetBillableTextFromResourceFile(False, HostApplicationTypes.MicrosoftOutlook, resourceManager)
        End Try
    End Function

    ''' <summary>
    ''' The Object from GetLEAPTask is converted to TaskBase. An untracked item is ignored. A
    ''' matterId that is not a GUID throws, and the error is shown as unexpected.
    ''' </summary>
    Public Sub AssignToMatter(todoItem As Object, matterId As String, matterFileNumber As String)
        Try
            Dim leapTodo As TaskBase = GetLEAPTask(todoItem)
            If leapTodo IsNot Nothing Then
                leapTodo.SetActualMatterBasedDetail(matterFileNumber, New Guid(matterId))
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
        End Try
    End Sub
#End Region

#Region "Create SD Task From Unconverted Task"

    ''' <summary>
    ''' Reads the legacy matter, firm, task and critical-date properties, then, when allowed,
    ''' rewraps the same Outlook item as a SuperDiaryAPITask. Legacy properties are stripped, any
    ''' XML values are applied and the item is saved. It returns Nothing when the item is flagged Do
    ''' Not Convert, when the ownership test fails, when the subscription or consent guards fail, or
    ''' when an exception occurs. TaskEvent and TaskAutomationEventWorker both call this.
    ''' </summary>
    Public Function ConvertLegacyTaskToSuperDiary(oTaskItem As TaskItem, Optional oTaskXML As XElement = Nothing) As SuperDiaryAPITask
        Dim odata = New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaTasks, oTaskItem.PropertyAccessor)
        If odata Is Nothing OrElse CStr(odata.GetCustomPropertyValue("LEAP Do Not Convert")).ToBoolean Then
            Return Nothing
        End If

        Dim matterGlobalId As String = odata.GetCustomPropertyValue("LEAPMatterGlobalID")
        Dim matterNumber As String = odata.GetCustomPropertyValue("LEAPMatterNo")
        Dim firmId As String = odata.GetCustomPropertyValue("LEAP Firm GUID")
        Dim taskGuid As String = odata.GetCustomPropertyValue("LEAPTaskGUID")
        Dim criticalDateId As String = odata.GetCustomPropertyValue("LEAP Crtical Date ID")

        ' Without XML the linked owner is empty. Then only a task that is not delegated passes the
        ' ownership test below, whereas with XML a linked owner matching the default Tasks mailbox
        ' also passes.
        Dim linkedOwner As String = If(oTaskXML IsNot Nothing, oTaskXML.<LinkedOwner>.<Address>.Value, String.Empty)

        ' MAPI Action deleting records automatically
        If (Not String.IsNullOrEmpty(linkedOwner) AndAlso SuperDiary.IsDefaultMailboxAndLinkedEmailTheSame(linkedOwner, OlDefaultFolders.olFolderTasks)) OrElse (
            oTaskItem.Ownership <> OlTaskOwnership.olDelegatedTask) Then
            ' Disable Legacy Task automation if SubscribedToTaskNotification is set to false
            If SuperDiary.SubscribedToTaskNotifications = False Then
                Return Nothing
            End If

            If AutomationSettings.GraphApiEnabled AndAlso Not SuperDiary.HasUserConsent Then
                Return Nothing
            End If

            Try
                Dim sdTask As New SuperDiaryAPITask(oTaskItem, String.Empty, taskGuid, firmId, matterGlobalId, matterNumber)

                If sdTask IsNot Nothing Then

                    ' Legacy properties and the legacy list entry are removed before the Save, so
                    ' the saved item no longer has its old legacy property values.
                    sdTask.RemoveLegacyProperties()
                    SuperDiary.RemoveLegacyItemFromList(oTaskItem)

                    If [Public].PublicInformation.AutoTimeEnabled Then
                        sdTask.IsBillable = True
                    End If

                    If oTaskXML IsNot Nothing Then
                        sdTask.PopulateFromLegacyXML(oTaskXML)
                    End If

                    ' The conversion is saved here. The returned wrapper lets the caller run the
                    ' pending event on the converted task.
                    sdTask.TaskItem.Save()
                    Return sdTask
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
        End If

        Return Nothing
    End Function

#End Region

End Module
End Namespace
