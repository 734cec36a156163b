' Wraps an Outlook task item for LEAP and keeps its LEAP metadata (matter, precedent, firm, flags)
' as MAPI properties through m_oLEAPProperty, which SetTaskProperties creates and most properties
' here read and write. CreateTaskFromXML builds a new item from incoming XML, links it to a matter
' and, when it displays the item, stamps FrontEndCreated and TimeCreated. EventWrite uses that
' stamp, via ByPassWriteEvent, to cancel the write that follows within two seconds. Later writes
' of matter-based tasks may move the item into a per-matter folder and queue UpdateTask XML for
' LEAP. Delegated tasks take their LEAP details from an attached info XML in AssignDelegatedTask,
' and LEAPTaskCollection tracks open tasks by TaskGUID.
Imports System.ComponentModel
Imports System.Xml.Linq
Imports BrilaTro.OfficeApplications.Outlook.Tasks
Imports BrilaTro.Tools
Imports BrilaTro.OfficeApplications.Outlook
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Interfaces
Imports ElriZa.Services.Extensions
Imports ElriZa.Services.Models
Imports ElriZa.Services.SuperDiary
Imports ElriZa.Services

Public Class LEAPTask
    Inherits TaskBase

#Region "Private Property"
    ''' <summary>
    ''' Name of the MAPI property holding the custom precedent GUID as text; RemoveLeapProperties
    ''' deletes it along with the other link properties.
    ''' </summary>
    Private Const PROPERTY_NAME_CUSTOM_PRECEDENT_GUID As String = "LEAPCustomPrecedentGUID"
#End Region

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("LEAPTask")

#Region "Properties"
    Public Property OrganiserStaffId As String = Nothing
    Public Property Importance As Microsoft.Office.Interop.Outlook.OlImportance
    Public Property DueDate As Date
    Public Property CategoryIdList As List(Of String)
    ''' <summary>
    ''' Recipient list that ShowSubscribersDialog passes into the subscriber form and replaces when
    ''' the user confirms.
    ''' </summary>
    Public Property SuperdiaryAssignees As List(Of EmailAddress)

    ''' <summary>
    ''' Stored as a GUID string; a missing accessor or an unreadable value is logged and read as
    ''' Guid.Empty rather than thrown.
    ''' </summary>
    <Description("The Id of the Custom Precedent we need to generate from this task"), Category("Front End")>
    Public Property CustomPrecedentGUID() As Guid
        Get
            Dim gResult As Guid = Guid.Empty

            Try
                gResult = m_oLEAPProperty.GetCustomPropertyValue(PROPERTY_NAME_CUSTOM_PRECEDENT_GUID).ToGUID
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            Return gResult
        End Get
        Set(ByVal value As Guid)
            Try
                m_oLEAPProperty.SetValue(PROPERTY_NAME_CUSTOM_PRECEDENT_GUID, value.ToString)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Stored as the text of a Boolean ("True"/"False"); any read failure is logged and returns
    ''' False, so the default is to allow conversion.
    ''' </summary>
    Public Property DoNotConvert() As Boolean
        Get
            Dim bResult As Boolean = False

            Try
                bResult = m_oLEAPProperty.GetCustomPropertyValue("LEAP Do Not Convert").ToBoolean
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            Return bResult
        End Get
        Set(ByVal value As Boolean)
            Try
                m_oLEAPProperty.SetValue("LEAP Do Not Convert", value.ToString)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Example: PrecedentId "42" gives True; PrecedentId "0" or empty gives True only when
    ''' CustomPrecedentGUID is not Guid.Empty.
    ''' </summary>
    <Description("Flag to determine if we show the Generate Document button"), Category("General")>
    Public ReadOnly Property IsCreateDocumentAvailable() As Boolean
        Get
            Dim bResult As Boolean
            Dim sPrecedentId As String = PrecedentId

            If Not String.IsNullOrEmpty(sPrecedentId) AndAlso sPrecedentId <> "0" Then
                bResult = True
            Else
                bResult = CustomPrecedentGUID <> Guid.Empty
            End If

            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' Marks a task created and shown by CreateTaskFromXML; ByPassWriteEvent only considers
    ''' cancelling writes while this reads True, and EventWrite deletes it once the first write has
    ''' been cancelled.
    ''' </summary>
    Public Property FrontEndCreated() As Boolean
        Get
            Dim bResult As Boolean = False

            Try
                bResult = m_oLEAPProperty.GetCustomPropertyValue("LEAP Front End Created").ToBoolean
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            Return bResult
        End Get
        Set(ByVal value As Boolean)
            Try
                m_oLEAPProperty.SetValue("LEAP Front End Created", value.ToString)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Round-trips through Date.ToString and DateTime.Parse in the current culture, so sub-second
    ''' parts are lost: created at 10:00:00.9, it reads back as 10:00:00. A parse failure is logged
    ''' and yields the default Date, which makes any write look far older than two seconds.
    ''' </summary>
    Public Property TimeCreated() As Date
        Get
            Dim dtResult As Date = Nothing

            Try
                dtResult = DateTime.Parse(m_oLEAPProperty.GetCustomPropertyValue("Time Created").ToString)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            Return dtResult
        End Get
        Set(ByVal value As Date)
            Try
                m_oLEAPProperty.SetValue("Time Created", value.ToString)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Parameterless constructor leaves TaskItem unset; a caller must then use NewWithTaskItem
    ''' before anything reads the LEAP properties.
    ''' </summary>
    Public Sub New()
        'Needed if we want to invoke the object.
        Return
    End Sub
    Public Sub New(ByVal oObject As Object)
        NewWithTaskItem(oObject)
    End Sub
#End Region

#Region "New Method"
    ''' <summary>
    ''' Assigns the Outlook item, then picks up LEAP info immediately when the item has a delegator,
    ''' so a task received from another user is linked to its matter as soon as it is wrapped.
    ''' </summary>
    Public Sub NewWithTaskItem(ByVal oTaskItem As Object)
        Me.TaskItem = oTaskItem

        If (Not String.IsNullOrEmpty(Me.TaskItem.Delegator)) Then
            AssignDelegatedTask()
        End If
    End Sub
#End Region

#Region "Create TaskFromXML"
    ''' <summary>
    ''' Builds and fills a new Outlook task from LEAP XML; bDisplay decides whether it is registered
    ''' in LEAPTaskCollection, stamped as front-end created and shown. AttachLEAPInfo runs last,
    ''' after all fields are set.
    ''' </summary>
    Public Sub CreateTaskFromXML(ByVal oXML As XElement, ByVal bDisplay As Boolean)

        ' The Guid constructor throws on a missing or malformed MatterId before any Outlook item
        ' is created.
        Dim MatterGUID As Guid = New Guid(oXML.<MatterId>.Value)
        Dim sDocumentId As String = oXML.<DocumentId>.Value

        Me.TaskItem = OfficeApplications.Outlook.OutlookApplication.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem)

        'Prevent Auto Disptach from trying to process the task
        Me.DoNotConvert = True

        If [Public].PublicInformation.AutoTimeEnabled Then
            Me.IsBillable = True
        End If

        ' Matter details are set before the task fields, since SetActualMatterBasedDetail rejects
        ' an empty file number or Guid.Empty.
        If Me.SetActualMatterBasedDetail(oXML.<MatterFileNumbers>.Value, MatterGUID) Then
            Throw New BrilaTroException("Unable to set matter information")
        End If

        If Not String.IsNullOrEmpty(oXML.<RecordId>.Value) Then
            Me.TaskGUID = New Guid(oXML.<RecordId>.Value)
        End If

        ' PrecedentId wins; CustomPrecedentGUID is used only when PrecedentId is absent or empty,
        ' and both end up in the same PrecedentId property.
        If Not String.IsNullOrEmpty(oXML.<PrecedentId>.Value) Then
            Me.PrecedentId = oXML.<PrecedentId>.Value
        ElseIf Not String.IsNullOrEmpty(oXML.<CustomPrecedentGUID>.Value) Then
            Me.PrecedentId = oXML.<CustomPrecedentGUID>.Value
        End If

        Me.TaskTemplateID = oXML.<TaskTemplateId>.Value

        With Me.TaskItem
            ' The client name is added only when the setting is on and a Client_Name element
            ' exists at all; an empty element still counts as present.
            If My.OutlookSettings.IncludeClientNameInSubject AndAlso Not IsNothing(oXML.<Client_Name>.FirstOrDefault) Then
                .Subject = OutlookMiscellaneous.GetSubjectIncludingClientName(My.Debug.GetTaskSubject(oXML.<Subject>.Value), oXML.<Client_Name>.Value)
            Else
                .Subject = My.Debug.GetTaskSubject(oXML.<Subject>.Value)
            End If

            If Not String.IsNullOrEmpty(oXML.<Body>.Value) Then .Body = oXML.<Body>.Value
            ' CDate parses in the current culture and throws on text it cannot read; missing or
            ' empty elements leave Outlook's defaults in place.
            If Not String.IsNullOrEmpty(oXML.<DueDate>.Value) Then .DueDate = CDate(oXML.<DueDate>.Value)
            If Not String.IsNullOrEmpty(oXML.<StartDate>.Value) Then .StartDate = CDate(oXML.<StartDate>.Value)

            ' A DocumentId means the task body gets a link: the matter's document list is fetched,
            ' the matching entry is resolved to a DocumentLink and inserted into the item.
            If Not String.IsNullOrEmpty(sDocumentId) Then
                Dim oDocumentListResult As DocumentListResult = My.Matters.MatterInformation.GetDocList(MatterGUID, False)

                Dim oDocumentLink As DocumentLink = DI.ServiceLocator.Resolve(Of IDocumentLinkService).GetDocumentLinkFromDocList(oDocumentListResult.DocumentList, sDocumentId, MatterGUID.ToString)

                OutlookTask.InsertLink(Me.TaskItem, oDocumentLink.LinkName, oDocumentLink.LinkUrl)
            End If

        End With

        ' A critical date rule overrides any DueDate set above. Example: CriticalDateId "Hearing",
        ' no Unit and DueDateCriticalDatePlus "5" calls SetTaskDueDate("hearing", 5, Days). CInt
        ' throws on non-numeric offsets.
        If Not String.IsNullOrEmpty(oXML.<CriticalDateId>.Value) Then
            Dim lDateInterval As LEAPDateIntervals = LEAPDateIntervals.Days
            Dim iNumberOfDates As Integer = 0
            Dim sCriticalDateName As String = oXML.<CriticalDateId>.Value.ToLower

            If Not String.IsNullOrEmpty(oXML.<Unit>.Value) Then
                lDateInterval = Toolbox.ReturnEnum(GetType(LEAPDateIntervals), oXML.<Unit>.Value)
            End If

            If Not String.IsNullOrEmpty(oXML.<DueDateCriticalDatePlus>.Value) Then
                iNumberOfDates = CInt(oXML.<DueDateCriticalDatePlus>.Value)
            End If

            SetTaskDueDate(sCriticalDateName, iNumberOfDates, lDateInterval)
        End If

        If bDisplay Then
            ' The key check prevents a duplicate-key failure when the same TaskGUID is opened
            ' twice; the existing entry is kept.
            If Not Outlook.LEAPTaskCollection.ContainsKey(TaskGUID) Then
                Outlook.LEAPTaskCollection.Add(TaskGUID, Me)
            End If

            ' FrontEndCreated and TimeCreated are written before Display, so the save that showing
            ' the item triggers can be recognised by ByPassWriteEvent as an echo of this creation.
            FrontEndCreated = True
            TimeCreated = DateTime.Now
            DisplayTask()
        End If

        AttachLEAPInfo()
    End Sub
#End Region

#Region "Display Task"
    ''' <summary>
    ''' On Error Resume Next silently drops any failure from Display, so the rest of
    ''' CreateTaskFromXML still runs.
    ''' </summary>
    Private Sub DisplayTask()
        On Error Resume Next
        Me.TaskItem.Display()
    End Sub
#End Region

#Region "Move Task"
    ''' <summary>
    ''' Moves a task item to the appropriate folder
    ''' </summary>
    ''' <returns>Return the Success When the Task is Moved Correctly. Otherwise will return Faliure</returns>
    ''' <remarks></remarks>
    Private Function MoveTask() As LEAPFunctionResult

        ' Stays Failure when the item already sits in the target folder; EventWrite then treats
        ' the task as not moved and continues with normal write processing.
        Dim oLEAPMatterTaskFolder As Object = Nothing
        Dim sResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' With matter-based folders on, the target comes from MatterBasedTaskFolder, which can
            ' be Nothing after an error; the EntryID access below then throws and is reported
            ' here.
            If My.OutlookSettings.CreateMatterBasedFolder Then
                oLEAPMatterTaskFolder = Me.MatterBasedTaskFolder
            Else
                oLEAPMatterTaskFolder = Outlook.LEAPTaskItems
            End If

            ' Compares folders by EntryID so an item already in place is neither saved nor moved
            ' again.
            If Me.TaskItem.Parent.EntryID = oLEAPMatterTaskFolder.EntryID Then
                Exit Try
            End If

            ' The item is saved before Move so pending edits travel with it.
            Me.TaskItem.Save()
            Me.TaskItem.Move(oLEAPMatterTaskFolder)

            sResult = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return sResult
    End Function
#End Region

#Region "Matter Based Task Folder"
    ''' <summary>
    ''' Example: MatterFileNumber "1234" gives "Matter #1234".
    ''' </summary>
    Private ReadOnly Property LEAPTaskFolderName As String
        Get
            Return String.Format("{0}{1}", "Matter #", MyBase.MatterFileNumber)
        End Get
    End Property

    ''' <summary>
    ''' Returns the Matter based Task folder or if it's nonexistent creates it.
    ''' If oTaskFolder = Nothing then an error occured.
    ''' </summary>
    ''' <returns></returns>
    Private ReadOnly Property MatterBasedTaskFolder() As Object
        Get
            Dim oMatterFolder As Object = Nothing
            Dim bFound As Boolean = False

            Try
                ' Outlook folder collections are 1-based; names are compared upper-cased, so an
                ' existing "matter #1234" is reused rather than duplicated.
                For iCtr As Object = 1 To Outlook.LEAPTaskItems.Folders.Count
                    If Outlook.LEAPTaskItems.Folders.Item(iCtr).Name.ToString.ToUpper = Me.LEAPTaskFolderName.ToUpper Then
                        oMatterFolder = Outlook.LEAPTaskItems.Folders.Item(iCtr)
                        bFound = True

                        Exit For
                    End If
                Next

                ' Creates the subfolder under LEAPTaskItems when no name matched; a failure in
                ' lookup or creation is logged, shown, and leaves the result Nothing.
                If Not bFound Then
                    oMatterFolder = Outlook.LEAPTaskItems.Folders.Add(Me.LEAPTaskFolderName)
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            Return oMatterFolder
        End Get
    End Property
#End Region

#Region "MAPI Convert"
    ''' <summary>
    ''' Order matters: the accessor must exist before ConvertUserPropertiesToMAPIProperties, because
    ''' ConvertUserProperty writes each value through m_oLEAPProperty.
    ''' </summary>
    Protected Overrides Sub SetTaskProperties()
        SetPropertyAccessor(m_oTaskItem)

        ConvertUserPropertiesToMAPIProperties()
    End Sub

    Private Sub SetPropertyAccessor(ByVal TaskItem As Object)
        Try
            ' Wraps the item's PropertyAccessor with the task property schema from resources; if
            ' this fails, m_oLEAPProperty stays unset and property reads elsewhere fall back to
            ' their logged defaults.
            m_oLEAPProperty = New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaTasks, m_oTaskItem.PropertyAccessor)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Checks to see if user properties for LEAP exist.
    ''' If they do, attempts to convert to MAPI property.
    ''' </summary>
    ''' <returns></returns>
    Private Function ConvertUserPropertiesToMAPIProperties() As LEAPFunctionResult
        ' Returns Failure, not Success, when there is no item or it has no user properties at all;
        ' SetTaskProperties ignores the result either way.
        Dim sResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim bSave As Boolean = False

        Try
            If IsNothing(Me.TaskItem) Then Exit Try

            If Me.TaskItem.UserProperties.Count = 0 Then Exit Try

            ' Walks backwards because ConvertUserProperty deletes each matching user property,
            ' which would shift later indexes in a forward loop. Only names starting with
            ' LEAP_INFO_DISPLAY_NAME are converted.
            For iCtr As Integer = Me.TaskItem.UserProperties.Count To 1 Step -1
                With Me.TaskItem.UserProperties(iCtr)
                    If .Name.ToString.StartsWith(Me.LEAP_INFO_DISPLAY_NAME) Then
                        Me.ConvertUserProperty(.Name)
                        bSave = True
                    End If
                End With
            Next
            ' One save after the loop commits all conversions and deletions together, and only
            ' when at least one property was converted.
            If bSave Then
                Me.TaskItem.Save()
            End If

            sResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return sResult
    End Function
    ''' <summary>
    ''' Take all old LEAP po user properties and convert them to a mapi
    ''' </summary>
    ''' <param name="sPropertyName"></param>
    ''' <remarks></remarks>
    Private Sub ConvertUserProperty(ByVal sPropertyName As String)
        ' Copies one legacy user property into the MAPI property of the same name, then deletes
        ' the user property. If SetValue throws, Delete is skipped so the value is not lost;
        ' errors are logged only at debug level.
        Dim oUserProperty As Object = Nothing

        Try
            If String.IsNullOrEmpty(sPropertyName) Then Exit Sub

            oUserProperty = Me.TaskItem.UserProperties.Find(sPropertyName)
            If IsNothing(oUserProperty) Then Exit Sub

            m_oLEAPProperty.SetValue(sPropertyName, oUserProperty.Value)

            'Once we have copied the User property value, delete the user property
            oUserProperty.Delete()
        Catch ex As Exception
            _logger.Debug(ex, Nothing)
        Finally
            oUserProperty = Nothing
        End Try
    End Sub
#End Region

#Region "Inherited Members"

    ''' <summary>
    ''' Outlook write handler. Setting bCancel stops the write, either because it echoes front-end
    ''' creation or because MoveTask has already saved and moved the item.
    ''' </summary>
    Public Overrides Sub EventWrite(ByRef bCancel As Boolean)
        Try

            ' Failure here means ByPassWriteEvent already cancelled this write; the front-end
            ' stamps are deleted so the next write is processed normally, and nothing is queued.
            If Me.ByPassWriteEvent(bCancel) = LEAPFunctionResult.Failure Then
                Try
                    m_oLEAPProperty.DeleteProperty("LEAP Front End Created")
                    m_oLEAPProperty.DeleteProperty("Time Created")
                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                    Exit Try
                End Try
                Exit Try
            End If

            ' Only matter-based tasks are moved or reported to LEAP.
            If Not Me.IsMatterBased Then Exit Try

            ' A task with recipients is not moved; the user is alerted once, as tracked by
            ' MoveTasksAlertShown. With no recipients the item is moved, and a successful move
            ' cancels this write.
            If (My.OutlookSettings.MoveAssignedTask AndAlso Me.TaskItem IsNot Nothing _
        AndAlso Me.TaskItem.Recipients.Count > 0 AndAlso Not Me.MoveTasksAlertShown) Then
                Me.ShowMoveAssignedTasksAlert()

            ElseIf My.OutlookSettings.MoveAssignedTask AndAlso Me.TaskItem.Recipients.Count = 0 Then
                If Me.MoveTask = LEAPFunctionResult.Success Then
                    bCancel = True
                    Exit Try
                End If
            End If

            ' An empty queue gets an UpdateTask message so every processed write reports the
            ' task's current state; messages already queued, for example by
            ' SetActualMatterBasedDetail, are sent as they are.
            If Me.MessageQueue.Count = 0 Then
                Me.MessageQueue.Enqueue(OutlookLeapMarkup.CreateLEAPTaskXML(Me, TaskXMLActions.UpdateTask))
            End If

            Me.WriteMessageQueue()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
#End Region

#Region "Create Document"
    ''' <summary>
    ''' Asks LEAP to generate the document, then optionally completes and saves-closes the task by
    ''' setting, and brings the application to the front.
    ''' </summary>
    Public Sub CreateDocument()

        Try
            OutlookLeapMarkup.SendLEAPCreateDocumentXML(Me)

            If My.OutlookSettings.CreateDocumentCompletesTask Then
                With Me.TaskItem
                    .Complete = True
                    .Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olSave)
                End With
            End If
            Toolbox.BringToFront()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
#End Region

#Region "XML Send"
    ''' <summary>
    ''' Queues and writes an UpdateTask message only when the item has no unsaved changes; otherwise
    ''' it returns Failure with nothing sent. Exceptions are rethrown wrapped in BrilaTroException.
    ''' </summary>
    Public Function ResendInfoToLEAP() As LEAPFunctionResult
        Dim sResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If Me.m_oTaskItem.Saved = False Then Exit Try

            Me.MessageQueue.Enqueue(OutlookLeapMarkup.CreateLEAPTaskXML(Me, TaskXMLActions.UpdateTask))
            Me.WriteMessageQueue()
            sResult = LEAPFunctionResult.Success
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Writes the task XML straight to the TasksSend folder, bypassing MessageQueue; the file name
    ''' is the TaskId with a date-time suffix, so repeated sends do not overwrite each other.
    ''' </summary>
    Private Sub SendTaskXML(ByVal action As TaskXMLActions)
        Dim oXML As XElement = OutlookLeapMarkup.CreateLEAPTaskXML(Me, action)
        XML.SaveXML(New IO.FileInfo(FileSystem.ConstructFileName(My.DirectoryPaths.TasksSend.FullName, oXML.<TaskId>.Value, ".xml", FileSystem.FileNameSuffix.DateTime)).FullName, oXML)
    End Sub
#End Region

#Region "Automation"
    ''' <summary>
    ''' Events other than the five handled here do nothing.
    ''' </summary>
    Public Sub PerformAutomationEvent(ByVal oAutomationEvent As TaskAutomationEvents)
        Select Case oAutomationEvent
            Case TaskAutomationEvents.Complete
                Me.TaskItem.MarkComplete()
                SendTaskXML(TaskXMLActions.UpdateTask)
            Case TaskAutomationEvents.UnComplete
                Me.TaskItem.Status = TaskStatus.NotStarted
                SendTaskXML(TaskXMLActions.UpdateTask)
            Case TaskAutomationEvents.Delete
                ' IsDeleted is set and the RemoveTask XML is built before TaskItem.Delete, while
                ' the item can still be read.
                Me.IsDeleted = True
                SendTaskXML(TaskXMLActions.RemoveTask)
                Me.TaskItem.Delete()
            Case TaskAutomationEvents.Open
                Me.DateOpened = Now
                Me.TaskItem.Display()
            Case TaskAutomationEvents.Refresh
                ' Refresh sends nothing when the item has unsaved changes, and any exception from
                ' ResendInfoToLEAP propagates to the caller.
                Me.ResendInfoToLEAP()
        End Select
    End Sub
#End Region

#Region "Remove Matter Details"
    ''' <summary>
    ''' Unlinks the task from LEAP: the info attachment is removed, a RemoveTask file is written,
    ''' the task gets a fresh identity, and the link properties are deleted.
    ''' </summary>
    Public Function RemoveMatterDetails() As LEAPFunctionResult
        Dim sReturnObject As LEAPFunctionResult

        Try
            If IsNothing(Me.TaskItem) Then Exit Try

            RemoveLEAPInfo()
            ' Built while TaskGUID still holds the old value, so the removal file names the task
            ' LEAP knows about.
            Dim oXML As XElement = OutlookLeapMarkup.CreateLEAPTaskXML(Me, TaskXMLActions.RemoveTask)
            XML.SaveXML(New IO.FileInfo(FileSystem.ConstructFileName(My.DirectoryPaths.TasksSend.FullName, oXML.<TaskId>.Value, ".xml", FileSystem.FileNameSuffix.DateTime)).FullName, oXML)
            ' A new GUID is assigned so any later report from this item is not matched to the
            ' removed LEAP task.
            Me.TaskGUID = Guid.NewGuid
            Me.RemoveLeapProperties()

            sReturnObject = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        _logger.Debug(String.Format("RemoveMatterDetails: {0}", sReturnObject))
        Return sReturnObject
    End Function

    ''' <summary>
    ''' Deletes the matter-based flag along with matter and precedent identifiers, task template and
    ''' LEAP due date; TaskGUID and firm GUID are not touched.
    ''' </summary>
    Public Sub RemoveLeapProperties()
        Me.m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_CUSTOM_PRECEDENT_GUID)
        Me.m_oLEAPProperty.DeleteProperty("LEAPDueDate")
        Me.m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_IS_MATTER_BASED)
        Me.m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_MATTER_NO)
        Me.m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_MATTER_GLOBAL_ID)
        Me.m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_PRECEDENTID)
        Me.m_oLEAPProperty.DeleteProperty(PROPERTY_NAME_TASK_TEMPLATE_ID)
    End Sub

#End Region

#Region "WriteEvent Logic"

    ''' <summary>
    ''' Returns Failure and sets bCancel only for a front-end-created task written within two
    ''' seconds of TimeCreated. Example: created 10:00:00 and written 10:00:01.5 gives 1.5 s, so it
    ''' is cancelled; written 10:00:03 gives 3 s, so Success and normal processing.
    ''' </summary>
    Public Function ByPassWriteEvent(ByRef bCancel As Boolean) As LEAPFunctionResult
        Dim sReturnObject As LEAPFunctionResult = LEAPFunctionResult.Success
        Dim dtTimeOfTaskWrite As Date

        Try
            If Not Me.FrontEndCreated Then Exit Try

            dtTimeOfTaskWrite = DateTime.Now

            ' Strictly greater than two seconds passes through; exactly 2.0 seconds is still
            ' cancelled.
            If dtTimeOfTaskWrite.Subtract(Me.TimeCreated).TotalSeconds > 2 Then
                Exit Try
            End If
            _logger.Debug("Cancel Task_Write: Time Since Task opened by front end " & dtTimeOfTaskWrite.Subtract(Me.TimeCreated).TotalSeconds)

            bCancel = True
            sReturnObject = LEAPFunctionResult.Failure
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return sReturnObject
    End Function

#End Region

#Region "WriteCloseEvent Logic"
    ''' <summary>
    ''' SuperdiaryAssignees changes only when the dialog returns OK; Cancel keeps the existing list.
    ''' </summary>
    Public Sub ShowSubscribersDialog(Optional bShowError As Boolean = True)
        Try

            Using oForm As New fSelectSubscribers(SuperdiaryAssignees)
                If oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    SuperdiaryAssignees = oForm.SelectedEmails
                End If
            End Using

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
#End Region

#Region " InheritedMembers "
    'Used to replace between outlook and framework
    Protected Overrides Sub ReplaceFromCollection(taskGuid As Guid)
        ' Removes and re-adds so the collection entry for this GUID points at this instance;
        ' nothing is added when the GUID was not already present.
        If Outlook.LEAPTaskCollection.Contains(taskGuid) Then
            RemoveFromCollection(taskGuid)
            AddTaskToCollection()
        End If
    End Sub
    Protected Overrides Sub RemoveFromCollection(taskGuid As Guid)
        Outlook.LEAPTaskCollection.Remove(taskGuid)
    End Sub

    ''' <summary>
    ''' Adds without a key check, so a TaskGUID already in the collection makes Add fail.
    ''' </summary>
    Protected Overrides Sub AddTaskToCollection()
        Outlook.LEAPTaskCollection.Add(TaskGUID, Me)
    End Sub
    Protected Overrides Function IsTaskVisible(TaskGUID As Guid) As Boolean
        Return Outlook.LEAPTaskCollection.ContainsKey(TaskGUID)
    End Function

    ''' <summary>
    ''' Links the task to a matter and queues the matching message for LEAP. An empty file number or
    ''' Guid.Empty returns Failure with nothing changed.
    ''' </summary>
    Public Overrides Function SetActualMatterBasedDetail(sMatterFileNumber As String, oMatterGlobalID As System.Guid) As LEAPFunctionResult
        Dim oOldGuid As Guid = Guid.Empty
        Dim oXml As XElement = Nothing
        Dim res As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            If (String.IsNullOrEmpty(sMatterFileNumber) Or oMatterGlobalID = Guid.Empty) Then
                Return res

            End If
            ' Built before MatterGUID changes, so this RemoveTask XML still describes the old
            ' matter.
            oXml = OutlookLeapMarkup.CreateLEAPTaskXML(Me, TaskXMLActions.RemoveTask)

            oOldGuid = MatterGUID
            ' For delegated tasks the old GUID is set to the new one, so the check below always
            ' chooses UpdateTask rather than a removal.
            If Not String.IsNullOrEmpty(m_oTaskItem.Delegator) Then
                oOldGuid = oMatterGlobalID
            End If


            Me.FirmGUID = IIf(oMatterGlobalID = Guid.Empty, oMatterGlobalID, My.AutomationSettings.FirmGUID)

            Me.MatterGUID = oMatterGlobalID
            AttachLEAPInfo()
            ' Messages are queued only for items already saved (with an EntryId) or already
            ' linked. Example: old matter A, new matter B queues the RemoveTask for A; old
            ' Guid.Empty on a saved item, or re-linking to A, queues UpdateTask.
            If Not String.IsNullOrEmpty(Me.TaskItem.EntryId) OrElse oOldGuid <> Guid.Empty Then
                If Me.MatterGUID <> Guid.Empty Then
                    If Me.MatterGUID <> oOldGuid And oOldGuid <> Guid.Empty Then
                        Me.MessageQueue.Enqueue(oXml)
                    Else
                        Me.MessageQueue.Enqueue(OutlookLeapMarkup.CreateLEAPTaskXML(Me, TaskXMLActions.UpdateTask))
                    End If

                End If
            End If


            res = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Missing accessor or unreadable value is logged and read as False, so such tasks skip the
    ''' move and queue logic in EventWrite.
    ''' </summary>
    Public Overrides ReadOnly Property IsMatterBased() As Boolean
        Get
            Dim bResult As Boolean = False

            Try
                bResult = Me.m_oLEAPProperty.GetCustomPropertyValue(PROPERTY_NAME_IS_MATTER_BASED).ToBoolean
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            Return bResult
        End Get
    End Property
    <Description("The GUID for the firm for which the task is assigned"), Category("Front End")>
    Public Overrides Property FirmGUID() As Guid
        Get
            ' Returns Guid.Empty when no accessor exists; the setter has no such check and throws
            ' instead.
            If Not IsNothing(Me.m_oLEAPProperty) Then Return m_oLEAPProperty.GetCustomPropertyValue("LEAP Firm GUID").ToGUID

            Return Guid.Empty
        End Get
        Set(ByVal value As Guid)
            Me.m_oLEAPProperty.SetValue("LEAP Firm GUID", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' MAPI property names used by TaskBase for this LEAP task type.
    ''' </summary>
    Protected Overrides ReadOnly Property PROPERTY_NAME_TASK_GUID() As String
        Get
            Return "LEAPTaskGUID"
        End Get
    End Property

    Protected Overrides ReadOnly Property PROPERTY_NAME_MATTER_GLOBAL_ID() As String
        Get
            Return "LEAPMatterGlobalID"
        End Get
    End Property

    Protected Overrides ReadOnly Property PROPERTY_NAME_MATTER_NO() As String
        Get
            Return PROPERTY_NAME_LEAP_MATTER_NO
        End Get
    End Property
    Protected Overrides ReadOnly Property PROPERTY_NAME_PRECEDENTID() As String
        Get
            Return PROPERTY_NAME_LEAP_PRECEDENTID
        End Get
    End Property

    ''' <summary>
    ''' Reads LEAP details from the info XML attached to a delegated task and links it to its
    ''' matter. It runs only for a task that is not yet matter-based, has a delegator, and belongs
    ''' to the current user.
    ''' </summary>
    Public Overrides Sub AssignDelegatedTask(Optional ByVal saveOnFinish As Object = True)
        Dim oAttachment As Object = Nothing
        Dim xXml As XElement = Nothing
        Dim gTaskMatterGuid As Guid = Nothing

        Try
            If Me.IsMatterBased Then
                'Exit if this task is linked to a matter. It will be ignored otherwise
                Exit Try
            End If

            If String.IsNullOrEmpty(Me.m_oTaskItem.Delegator) Then
                _logger.Debug("AssignDelegatedTask: The task isn't delegated")
                Exit Try
            End If

            If Not IsUserTaskOwner() Then
                'Only the task owner needs to assign our automation info to task
                _logger.Debug("AssignDelegatedTask: This user is not the task owner")
                Exit Try
            End If


            Dim attachmentExists As Boolean = False

            ' Matches the info attachment by display name, with or without ".XML",
            ' case-insensitively, and requires the file name without extension to be a GUID.
            For Each oAttachment In Me.m_oTaskItem.Attachments
                If (UCase(oAttachment.DisplayName) = UCase(Me.LEAP_INFO_DISPLAY_NAME) Or UCase(oAttachment.DisplayName) = String.Format("{0}.XML", UCase(Me.LEAP_INFO_DISPLAY_NAME))) And IO.Path.GetFileNameWithoutExtension(oAttachment.FileName).IsGUID Then
                    attachmentExists = True

                    Exit For
                End If
            Next

            ' After For Each, oAttachment holds the last attachment looked at even when none
            ' matched, so attachmentExists is what shows a real match.
            If IsNothing(oAttachment) Or Not attachmentExists Then
                _logger.Debug("AssignDelegatedTask: Info file isn't attached to this task")
                Exit Try
            End If

            ' The attachment is saved to LeapInfoFile before loading because LoadXMLFile reads
            ' from a path; the file is deleted at the end.
            oAttachment.SaveAsFile(Me.LeapInfoFile.FullName)

            If XML.LoadXMLFile(xXml, Me.LeapInfoFile.FullName, True, 5, True) Then Exit Try


            ' Only the firm that assigned the task may apply its details; a FirmId from another
            ' firm leaves the task untouched.
            If xXml.<FirmId>.Value <> My.AutomationSettings.FirmGUID.ToString Then
                'Only the firm that assigned the task can write changeds
                _logger.Debug("AssignDelegatedTask: Task FirmId doesn't match this user's Firm Id")
                Exit Try
            End If


            If String.IsNullOrEmpty(xXml.<TaskId>.Value) Then
                _logger.Debug("AssignDelegatedTask: Task Id is empty")
                Exit Try
            End If

            gTaskMatterGuid = xXml.<MatterId>.Value.ToGUID

            ' TaskGUID, DueDateXML and PrecedentId are set before the matter check below, so an
            ' info file with an empty MatterId still leaves them on the object, but unsaved.
            Me.TaskGUID = xXml.<TaskId>.Value.ToGUID
            Me.DueDateXML = xXml.<LEAPCriticalDate>.FirstOrDefault
            If Not String.IsNullOrEmpty(xXml.<PrecedentId>.Value) Then
                Me.PrecedentId = xXml.<PrecedentId>.Value
            ElseIf Not String.IsNullOrEmpty(xXml.<CustomPrecedentGUID>.Value) Then
                Me.PrecedentId = xXml.<CustomPrecedentGUID>.Value
            End If

            If gTaskMatterGuid = Guid.Empty Then
                _logger.Debug("AssignDelegatedTask: Matter Guid is empty")
                Exit Try
            End If

            ' The matter file number is looked up from the GUID because SetActualMatterBasedDetail
            ' needs both; saving is skipped when saveOnFinish is False.
            Me.SetActualMatterBasedDetail(My.Matters.MatterInformation.GetMatterFileNumber(gTaskMatterGuid), gTaskMatterGuid)

            If saveOnFinish Then Me.m_oTaskItem.Save()

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            oAttachment = Nothing
            xXml = Nothing
            gTaskMatterGuid = Nothing
        End Try

        Try
            ' Removes the temporary info file; a failure to delete is logged at debug level only.
            If Me.LeapInfoFile.Exists Then Me.LeapInfoFile.Delete()
        Catch ex As Exception
            _logger.Debug(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' AttachLEAPInfo runs after the base update so the attached info carries the new due date.
    ''' </summary>
    Public Overrides Sub SetDueDate()
        MyBase.SetDueDate()
        AttachLEAPInfo()
    End Sub

    Protected Overrides Function GetLEAPTaskInfoXML() As XElement
        Return OutlookLeapMarkup.CreateLEAPTaskInfoXML(Me)
    End Function

#End Region

#Region "Task Sync to DB"
    ''' <summary>
    ''' Checks to see if the Delete code in the task XML on FE matches current Task GUID.
    ''' Also checks to see if the current task exists or has been deleted.
    ''' </summary>
    ''' <returns>
    ''' True if the delete code is 1. False otherwise.
    ''' </returns>
    Public Function IsTaskDeleted() As Boolean
        ' Looks up this task in the matter's task list XML and reports True only when its
        ' DeleteCode is "1".
        Dim bIsDeleted As Boolean
        Dim deleteCode As String

        Try

            Dim xTaskIdElement As IEnumerable(Of XElement) = From taskElement In XElement.Load(My.FilePaths.TaskListXML(Me.MatterGUID.ToString).FullName).Elements _
                Where taskElement.Element("TaskId") = Me.TaskGUID.ToString _
                    Select taskElement

            ' Value takes the first matching DeleteCode; with no matching TaskId it is Nothing,
            ' which compares unequal to "1" and gives False.
            deleteCode = (xTaskIdElement.Select(Function(taskElement) taskElement)).<DeleteCode>.Value

            bIsDeleted = deleteCode = "1"

            Return bIsDeleted
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        ' Reached when loading or querying the list throws; the error is logged and the task is
        ' treated as not deleted.
        Return False
    End Function
#End Region

End Class
