Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports ElriZa.Services.Logging
Imports ElriZa.Services.Communication
Imports ElriZa.Services.Utils
Imports ElriZa.Services.DI
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Contracts.PipeCommunication
Imports ElriZa.Services.SuperDiary

''' <summary>
''' TaskBase
''' </summary>
''' <remarks>
''' Base class that implements the generic task code.
''' </remarks>
Public MustInherit Class TaskBase
    Implements IDueDateTask
    Implements ITaskWithPrecedent

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("TaskBase")

    Protected m_oLEAPProperty As LEAPMAPIPropertyAccessor = Nothing

    Protected Const PROPERTY_NAME_IS_MATTER_BASED As String = "LEAPIsMatterBased"

    Private Const PROPERTY_NAME_TASK_BEFORE_DELETE_TIME As String = "LEAPTaskBeforeDeleteTime"

#Region " Property Declarations: LEAP Outlook Properties "

    ' Property Constants
    Protected MustOverride ReadOnly Property PROPERTY_NAME_TASK_GUID() As String
    Protected MustOverride ReadOnly Property PROPERTY_NAME_MATTER_GLOBAL_ID() As String
    Protected MustOverride ReadOnly Property PROPERTY_NAME_MATTER_NO() As String
    Protected MustOverride ReadOnly Property PROPERTY_NAME_PRECEDENTID() As String
    Protected Const PROPERTY_NAME_TASK_TEMPLATE_ID As String = "LEAPTaskTemplateID"
    Protected Const LEAP_INFO_DISPLAY_NAME As String = "LEAP"
#End Region

    ''' <summary>
    ''' Determines if the task is matter based, or is a task created from the Leap Outlook Plugin.
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks>Set in Sub: SetTaskProperties()</remarks>
    <Description("Flag to determine if this is a matter based task"), Category("Front End")>
    Public MustOverride ReadOnly Property IsMatterBased() As Boolean

    ''' <summary>
    ''' Returns a Guid denoting the firm, obtained either from an XML File,
    ''' or possibly a property set on the object.
    ''' </summary>
    ''' <remarks>Set in Sub: SetTaskProperties()</remarks>
    Public MustOverride Property FirmGUID() As Guid

    ''' <summary>
    ''' The main initialization routine used to populate private variables and object properties.
    ''' </summary>
    Protected MustOverride Sub SetTaskProperties()

    ''' <summary>
    ''' Removes the object from the Outlook Collection.
    ''' </summary>
    Protected MustOverride Sub RemoveFromCollection(ByVal TaskGuid As Guid)

    ''' <summary>
    ''' Adds the object to the Outlook Collection.
    ''' </summary>
    Protected MustOverride Sub AddTaskToCollection()

    ''' <summary>
    ''' Replaces the object in the Outlook Collection.
    ''' </summary>
    ''' <remarks>Called from: Me.TaskGUID()</remarks>
    Protected MustOverride Sub ReplaceFromCollection(ByVal oldTaskGuid As Guid)

    ''' <summary>
    ''' Determines if the object is visible in the Outlook Collection.
    ''' </summary>
    Protected MustOverride Function IsTaskVisible(ByVal TaskGUID As Guid) As Boolean

    ''' <summary>
    ''' Fired from the 'Before Save' Event in the parent class.
    ''' </summary>
    Public Overridable Sub EventWrite(ByRef bCancel As Boolean)
    End Sub

    ''' <summary>
    ''' This returns the actual matter this task is associated with.
    ''' </summary>
    Public MustOverride Function SetActualMatterBasedDetail(ByVal sMatterFileNumber As String, ByVal oMatterGlobalID As System.Guid) As LEAPFunctionResult

    ''' <summary>
    ''' Create an XML file that informs LEAP that the task has been assigned.
    ''' </summary>
    Public Overridable Sub AssignDelegatedTask(Optional ByVal saveOnFinish As Object = True)
    End Sub

    Protected MustOverride Function GetLEAPTaskInfoXML() As XElement

#Region "LEAP Message Queueing"

    ''' <summary>
    ''' Determines if the XML file has finished being sent through to LEAP
    ''' </summary>
    Public Property IsOutOfSync() As Boolean
        Get
            Dim ReturnValue As Boolean
            Try
                If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("SD_NotSynched")) Then
                    ReturnValue = False
                Else
                    ' Stored as CStr of a Boolean, so "True" or "False", and converted back
                    ' implicitly. A missing value or a read error gives False.
                    ReturnValue = m_oLEAPProperty.GetCustomPropertyValue("SD_NotSynched")
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ReturnValue = False
            End Try
            Return ReturnValue
        End Get
        Set(Value As Boolean)
            ' Written as the text of the Boolean, which the getter converts back.
            m_oLEAPProperty.SetValue("SD_NotSynched", CStr(Value))
        End Set
    End Property

    ''' <summary>
    ''' The queue of messages we have for this task
    ''' </summary>
    <Description("The queue of messages we have for this task"), Category("General")>
    Protected Property MessageQueue As New Queue(Of XElement)

    ''' <summary>
    ''' Determines if the 'Moving Tasks' Alert Message has been shown
    ''' </summary>
    Protected Property MoveTasksAlertShown As Boolean = False

#End Region

#Region "MAPI Properties"

    ''' <summary>
    ''' The LEAP Info file
    ''' </summary>
    Protected ReadOnly Property LeapInfoFile() As System.IO.FileInfo
        Get

            ' The path depends on TaskGUID, so reading it can generate and store a task id.
            Return New System.IO.FileInfo(Global_mMiscellaneous.CombinePath(My.DirectoryPaths.DirectoryPaths.CDEUser.FullName, TaskGUID.ToString & ".xml"))

        End Get

    End Property

    ''' <summary>
    '''  The Unique Id of the Task Template associated with this task.
    ''' </summary>
    <Category("Front End"), Description("The Id of the Task Template used to create this task")> _
    Public Property TaskTemplateID() As String
        Get

            ' Local Variables
            Dim ReturnValue As String = String.Empty

            ' Exceptions
            Try
                ReturnValue = GetProperty(PROPERTY_NAME_TASK_TEMPLATE_ID)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            ' Function Value
            Return ReturnValue

        End Get
        Set(Value As String)

            ' Exceptions
            Try
                m_oLEAPProperty.SetValue(PROPERTY_NAME_TASK_TEMPLATE_ID, Value)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

        End Set
    End Property

#End Region

#Region "Associated Matter properties"

    ''' <summary>
    ''' The LEAP Matter XML
    ''' </summary>
    <Description("The LEAP Matter XML"), Category("Front End")>
    Protected ReadOnly Property MatterXML() As XElement
        Get

            ' Local Variables
            Dim ReturnValue As XElement = Nothing

            ' Functionality
            If Me.MatterGUID <> Guid.Empty Then
                ' Nothing when no matter is linked. Callers that read elements from it depend
                ' on MatterGUID being set.
                ReturnValue = My.Matters.MatterInformation.GetMatterXML(Me.MatterGUID)
            End If

            ' Function Value
            Return ReturnValue

        End Get
    End Property


#End Region

#Region "Other task specific property declarations"

    Public Property DateOpened As System.Nullable(Of Date)
        Get
            ' Local Variables
            Dim ReturnValue As System.Nullable(Of Date)

            ' Exceptions
            Try
                If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("Date Opened")) Then
                    ReturnValue = Nothing
                Else
                    ' Uses CDate, so the stored text must parse under the current culture.
                    ' Failures are logged and give Nothing.
                    ReturnValue = CDate(m_oLEAPProperty.GetCustomPropertyValue("Date Opened"))
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ReturnValue = Nothing
            End Try

            ' Function Value
            Return ReturnValue

        End Get
        Set(Value As System.Nullable(Of Date))

            ' Variables
            m_dateOpened = Value

            ' Functionality
            m_oLEAPProperty.SetValue("Date Opened", If(Value.HasValue, CStr(Value.Value), String.Empty))

        End Set
    End Property

    ''' <summary>
    ''' Matter-related properties
    ''' </summary>
    Public Property MatterGUID As Guid Implements IDueDateTask.MatterGUID, ITaskWithPrecedent.MatterGUID
        Get

            ' Local Variables
            Dim ReturnValue As System.Guid = System.Guid.Empty

            ' Exceptions
            Try
                ReturnValue = GetProperty(PROPERTY_NAME_MATTER_GLOBAL_ID).ToGUID()
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            ' Function Value
            Return ReturnValue

        End Get
        Set(Value As Guid)

            ' Local Variables
            Dim ReturnValue As Boolean = False

            ' Exceptions
            Try

                'Set the matter global id
                m_oLEAPProperty.SetValue(PROPERTY_NAME_MATTER_GLOBAL_ID, Value.ToString)

                ' The file number is looked up and written only for a non-empty id. The
                ' matter-based flag is written as True only in that case.
                If Value <> Guid.Empty Then
                    ReturnValue = True
                    m_oLEAPProperty.SetValue(PROPERTY_NAME_MATTER_NO, My.Matters.MatterInformation.GetMatterFileNumber(Value))
                End If
                ' Written on every set, so assigning Guid.Empty stores False.
                m_oLEAPProperty.SetValue(PROPERTY_NAME_IS_MATTER_BASED, ReturnValue.ToString)

            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' The Id of the task. A new Id is created and stored when none is set.
    ''' </summary>
    <Description("The Id of the task"), Category("Front End")>
    Public Property TaskGUID As Guid
        Get

            ' Local Variables
            Dim ReturnValue As Guid = Nothing

            ' Exceptions
            Try
                ReturnValue = GetProperty(PROPERTY_NAME_TASK_GUID).ToGUID()
                ' Reading this property has a side effect. When no id is stored, a new one is
                ' generated and written back, so later reads return the same value.
                If ReturnValue = Guid.Empty Then
                    ReturnValue = Guid.NewGuid()
                    m_oLEAPProperty.SetValue(PROPERTY_NAME_TASK_GUID, ReturnValue.ToString)
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            ' Function Value
            Return ReturnValue

        End Get
        Set(Value As Guid)

            ' Exceptions
            Try
                ' The old id must be read before the new one is written, because
                ' ReplaceFromCollection looks the entry up by its previous key. Reading
                ' TaskGUID here can itself create and store an id if none existed yet.
                Dim oldTaskGuid As Guid = TaskGUID
                m_oLEAPProperty.SetValue(PROPERTY_NAME_TASK_GUID, Value.ToString)
                ReplaceFromCollection(oldTaskGuid)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' The Outlook task item wrapped by this object.
    ''' </summary>
    Public Property TaskItem As Object Implements IDueDateTask.TaskItem
        Get
            Return m_oTaskItem
        End Get
        Set(Value As Object)
            m_oTaskItem = Value
            ' Assigning a live item loads its properties. Assigning Nothing, as EventClose
            ' does, skips that.
            If m_oTaskItem IsNot Nothing Then
                SetTaskProperties()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Id of the Precedent we need to generate from this task.
    ''' </summary>
    <Description("The Id of the Precedent we need to generate from this task"), Category("Front End")>
    Public Property PrecedentId As String Implements ITaskWithPrecedent.PrecedentId
        Get

            ' Local Variables
            Dim ReturnValue As String = String.Empty

            ' Exceptions
            Try
                ReturnValue = GetProperty(PROPERTY_NAME_PRECEDENTID)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            ' Function Value
            Return ReturnValue

        End Get
        Set(Value As String)

            ' Exceptions
            Try
                m_oLEAPProperty.SetValue(PROPERTY_NAME_PRECEDENTID, Value)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' The file number of the associated matter.
    ''' </summary>
    Public Property MatterFileNumber As String Implements IDueDateTask.MatterFileNumber
        Get
            Return GetProperty(PROPERTY_NAME_MATTER_NO)
        End Get
        Set(Value As String)
            ' The file number is written only by the MatterGUID setter.
            Throw New NotSupportedException()
        End Set
    End Property

    ''' <summary>
    ''' The XML used to generate the due date based on a matter critical date.
    ''' </summary>
    <Description("The XML used to generate the due date based on a matter critical date"), Category("General")>
    Public Property DueDateXML As XElement Implements IDueDateTask.DueDateXML
        Get

            ' Local Variables
            Dim ReturnValue As XElement = Nothing
            Dim propertyValue As String = String.Empty

            ' Exceptions
            Try
                propertyValue = GetProperty("LEAPDueDate")
                If Not String.IsNullOrEmpty(propertyValue) Then
                    ' An empty property gives Nothing. Malformed XML is logged and also gives
                    ' Nothing.
                    ReturnValue = XElement.Parse(propertyValue)
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            ' Function Value
            Return ReturnValue

        End Get
        Set(Value As XElement)

            ' Local Variables
            Dim xmlText As String = ""

            ' Exceptions
            Try
                ' Nothing is stored as an empty string, which the getter reads back as
                ' Nothing.
                If Not IsNothing(Value) Then
                    xmlText = Value.ToString
                End If
                m_oLEAPProperty.SetValue("LEAPDueDate", xmlText)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' The critical dates of the associated matter.
    ''' </summary>
    <Description("The XML on how we calculated the due date based on a critical date"), Category("General")>
    Private ReadOnly Property CriticalDatesXML As IEnumerable(Of XElement) Implements IDueDateTask.CriticalDatesXML
        Get
            ' The query runs only when enumerated, so it uses the matter XML as it is at that
            ' moment.
            Return From oRecord In MatterXML.Elements("CriticalDates").Elements() Select oRecord
        End Get
    End Property

    Public ReadOnly Property PropertyAccessor As LEAPMAPIPropertyAccessor Implements IDueDateTask.PropertyAccessor
        Get
            Return m_oLEAPProperty
        End Get
    End Property

    Protected m_dateOpened As Nullable(Of Date)

    Protected m_oTaskItem As Object = Nothing

    Protected Const PROPERTY_NAME_LEAP_MATTER_NO As String = "LEAPMatterNo"
    Protected Const PROPERTY_NAME_LEAP_PRECEDENTID As String = "LEAPPrecedentID"

#End Region

#Region " Delete Flag "

    ''' <summary>
    ''' Initializes the default value of IsDeleted flag.
    ''' </summary>
    <Description("Delete flag"), Category("General")>
    Protected Property IsDeleted As Boolean = False


#End Region

#Region "Other properties/variables"

    <Description("The time the last Before Delete event was fired on this task"), Category("Front End")>
    Public Property TaskDeleteDate() As String
        Get

            ' Local Variables
            Dim ReturnValue As String = String.Empty

            ' Exceptions
            Try
                ' Stored as text. CloseEventIsDeleteEvent parses it with CDate.
                ReturnValue = m_oLEAPProperty.GetCustomPropertyValue(PROPERTY_NAME_TASK_BEFORE_DELETE_TIME)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            ' Function Value
            Return ReturnValue

        End Get
        Set(Value As String)

            ' Exceptions
            Try
                m_oLEAPProperty.SetValue(PROPERTY_NAME_TASK_BEFORE_DELETE_TIME, Value.ToString)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' One stopwatch per wrapper. Only Restart resets it to zero.
    ''' </summary>
    Public Property TimeEntry As New System.Diagnostics.Stopwatch

    ''' <summary>
    ''' Determines whether the user is the owner of the task.
    ''' </summary>
    <Description("Flag to determine if this user is the owner of the task"), Category("General")>
    Public ReadOnly Property IsUserTaskOwner() As Boolean
        Get
            ' Local Variables
            Dim ReturnValue As Boolean = True

            ' TaskItem is late bound. Only delegated ownership counts as not owned; every
            ' other value counts as owned.
            If TaskItem.Ownership = OfficeApplications.Outlook.Tasks.TaskOwnership.olDelegatedTask Then ReturnValue = False

            ' Function Value
            Return ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Flag to determine if this task is visible.
    ''' </summary>
    <Description("Flag to determine if this task is visible."), Category("General")>
    Public ReadOnly Property IsVisible() As Boolean
        Get
            Return IsTaskVisible(TaskGUID)
        End Get
    End Property

#End Region

#Region " Task Flags and Outlook Events "

    ''' <summary>
    ''' Determines if the task is billable.
    ''' </summary>
    Public Property IsBillable() As Boolean
        Get

            Dim ReturnValue As Boolean
            Dim value As String = GetProperty("LEAPIsBillable")
            If String.IsNullOrEmpty(value) Then

                ReturnValue = False

            Else

                ' Values come from the custom property or, when it is empty, from the
                ' extension model.
                ReturnValue = value.ToBoolean()

            End If

            ' Function Value
            Return ReturnValue

        End Get
        Set(Value As Boolean)


            m_oLEAPProperty.SetValue("LEAPIsBillable", CStr(Value))

        End Set
    End Property

    ''' <summary>
    ''' Determines if the task has been created from Outlook or not..
    ''' </summary>
    Public Property IsCreatedFromExplorer() As Boolean
        Get
            ' Local Variables
            Dim ReturnValue As Boolean

            ' Exceptions
            Try
                ' A missing property or a read error counts as not created from Explorer.
                If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("Created From Explorer")) Then
                    ReturnValue = False
                Else
                    ReturnValue = m_oLEAPProperty.GetCustomPropertyValue("Created From Explorer").ToBoolean
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ReturnValue = False
            End Try

            ' Function Value
            Return ReturnValue
        End Get
        Set(Value As Boolean)
            m_oLEAPProperty.SetValue("Created From Explorer", CStr(Value))
        End Set
    End Property

    ''' <summary>
    ''' Handles a property change of the Outlook task item.
    ''' </summary>
    ''' <param name="sPropertyName"></param>
    Public Sub EventPropertyChange(ByRef sPropertyName As String)

        Try
            ' Create UCase version of property for later comparison
            Select Case UCase(sPropertyName)
                ' Picking a due date by hand makes any earlier critical-date calculation
                ' stale, so its XML is dropped.
                Case UCase("DueDate")
                    'This deletes the stale Critical Date due date XML
                    'when the user picks a different due date in OL
                    m_oLEAPProperty.DeleteProperty("LEAPDueDate")
                Case UCase("ResponseState")
                    If TaskItem.UnRead = True And TaskItem.ResponseState = 2 Then
                        'is a cancelled task but we have no close event when cancelling a task
                        ' to have a close event fired, manually call EventOpen and then EventClose
                        EventOpen()
                        Dim currentTaskVisible As Boolean = False
                        ' The cancel flag from EventClose comes back through this local and is
                        ' ignored, so choosing Cancel in any prompt here has no effect.
                        EventClose(currentTaskVisible)
                    End If
                Case Else
                    ' Other property names are only logged while a debugger is attached.
                    If Debugger.IsAttached Then
                        _logger.Debug("Property Change: " & sPropertyName)
                    End If
            End Select
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    ''' <summary>
    ''' Determines if the close event of the task was caused by deleting it or not.
    ''' </summary>
    ''' <returns>True: Task was deleted, False: task was not deleted.</returns>
    ''' <remarks>Assuming there is a delay of less than 5 seconds between task delete action and close event, we will consider the task has been deleted and return TRUE in such case.</remarks>
    Public Function CloseEventIsDeleteEvent() As Boolean

        ' Local Variables
        Dim dateTimeNow As DateTime 'current date/time
        Dim ReturnValue As Boolean = False

        ' Exceptions
        Try

            dateTimeNow = DateTime.Now

            'assuming there is a delay of at least 5 seconds between task delete action and off scheduled close event
            'example: millisecond difference is 2010.6228485. We consider the record is deleted from outlook.
            If String.IsNullOrEmpty(TaskDeleteDate) Then Exit Try
            ' Worked example: with a delete time stored 3 seconds ago the difference is 3,
            ' below 5, so this counts as a delete. At 5 seconds or more it does not. A stored
            ' time in the future gives a negative difference and also counts as a delete. A
            ' value CDate cannot parse is logged and reported, and the result is False.
            If dateTimeNow.Subtract(CDate(TaskDeleteDate)).TotalSeconds >= 5 Then Exit Try
            ReturnValue = True
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        ' Function Value
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Handles the close event of the Outlook task item.
    ''' </summary>
    ''' <param name="bCancel"></param>
    Public Sub EventClose(ByRef bCancel As Boolean)
        Try

            'if the task item is set to nothing the current object does not have any associations to any task.
            'So, ignore any code execution hereafter for this invalid task object.
            If IsNothing(TaskItem) Then Exit Sub

            ' Stop the time entry
            If Not IsNothing(TimeEntry) AndAlso TimeEntry.IsRunning Then
                TimeEntry.Stop()
            End If

            ' The stopwatch is stopped before the prompt so the time the dialog is open is not
            ' counted. On Cancel the task stays in the collection and the COM object is kept.
            If LEAPSaveAndDiscardObject(True) = LEAPFunctionResult.Cancel Then
                bCancel = True
                Exit Sub
            End If

            ' Remove Task from Collection
            RemoveFromCollection(TaskGUID)

            ' Release Object
            If Not IsNothing(TaskItem) Then
                ' FinalReleaseComObject drops every reference held by this wrapper, so no
                ' other code may use this item afterwards. Setting TaskItem to Nothing does
                ' not run SetTaskProperties.
                ElriZa.Services.Utils.ComObjects.FinalRelease(TaskItem)
                TaskItem = Nothing
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Public Sub EventOpen()
        Try
            ' Obtain Referenced Properties

            InitializeTask()


        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Determines whether the stored critical date in the task property has changed from the stored critical date in the associated LEAP Matter
    ''' </summary>
    Public Sub CheckDueDateCriticalDateChange()

        OutlookDueDate.CheckDueDateCriticalDateChange(Me)

    End Sub

#End Region

#Region " Synching Routines "

    ''' <summary>
    ''' Syncs and saves the task, prompting the user where required.
    ''' </summary>
    ''' <param name="isCloseEvent">True when called from the close event of the task.</param>
    Friend Function LEAPSaveAndDiscardObject(Optional ByVal isCloseEvent As Boolean = False) As LEAPFunctionResult

        ' Local Variables
        Dim ReturnValue As LEAPFunctionResult = LEAPFunctionResult.Success
        Dim blnIsOutOfSync As Boolean = False

        ' Exceptions
        Try

            ' VERY IMPORTANT: THIS MUST BE AT THE TOP:
            ' .SAVED MUST BE SET TO FALSE FOR THIS TO WORK.

            ' Note: Entering this or even just referencing this line of code in debugger will cause the MessageQueue.Count() to show zero..
            If TaskItem Is Nothing Then Exit Try

            If IsDeleted Then Exit Try

            ' Read into a local before the property can be deleted on a close event, so the
            ' prompt logic below still sees whether the task came from Explorer.
            Dim isCreatedFromExplorer As Boolean = Me.IsCreatedFromExplorer

            Try
                ' The out-of-sync flag is read before SD_NotSynched is deleted a few lines
                ' down, so the check that decides on prompting still sees the value it had on
                ' entry.
                blnIsOutOfSync = IsOutOfSync
                ' These creation and sync markers are cleared on every save pass, whether or
                ' not the task is matter based.
                m_oLEAPProperty.DeleteProperty("LEAP Front End Created")
                m_oLEAPProperty.DeleteProperty("Time Created")
                m_oLEAPProperty.DeleteProperty("SD_NotSynched")
                If isCloseEvent Then
                    ' The Explorer marker is cleared only on close, so it still applies to
                    ' later saves while the task stays open.
                    m_oLEAPProperty.DeleteProperty("Created From Explorer")
                End If
            Catch rEx As Exception
                _logger.Error(rEx, Nothing)
            End Try

            ' Save Item
            If IsMatterBased = False Then Exit Try

            ' A prompt or save is needed only when Outlook reports unsaved changes or the
            ' out-of-sync marker was set.
            If TaskItem.Saved = False OrElse blnIsOutOfSync Then

                ' Ignore prompt if invoked due to close event caused by deleting task from outlook.
                If Not CloseEventIsDeleteEvent() Then

                    ' store owner property locally as we change this value temporarily
                    Dim ownerFlag As Boolean = Me.IsUserTaskOwner()

                    ' Tasks created from Explorer, or not visible, get no prompt. The owner
                    ' flag alone then decides between save and discard.
                    If Not isCreatedFromExplorer AndAlso Me.IsVisible Then

                        If ownerFlag Then

                            Select Case MsgBox("Would you like to save the Task ?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, My.AutomationSettings.ApplicationName)
                            Case MsgBoxResult.Cancel
                                ' Returning Cancel makes EventClose cancel the close.
                                ReturnValue = LEAPFunctionResult.Cancel
                                Exit Try

                            Case MsgBoxResult.Yes
                            Case MsgBoxResult.No
                                ' Choosing No turns this into a discard for this call only;
                                ' IsUserTaskOwner itself is unchanged.
                                ownerFlag = False ' If we clicked no we don't return this value, it is just temporary.
                            End Select

                        End If

                    End If

                    ' STEP 2: Save the Task Item
                    If ownerFlag Then
                        TaskItem.Save()
                    Else
                        CloseAndDiscardTask()
                    End If

                End If

            End If

            ' The queue is only flushed once the item reports Saved. Otherwise messages stay
            ' queued for a later call.
            If Not TaskItem Is Nothing AndAlso TaskItem.Saved = True Then
                WriteMessageQueue()
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        ' Function Value
        Return ReturnValue

    End Function

    Private Sub CloseAndDiscardTask()

        ' An empty EntryId means the item was never stored, so it is left untouched and not
        ' closed.
        If Not String.IsNullOrEmpty(m_oTaskItem.EntryId) Then

            'the code below was changed to only do one save
            'no need to do a save if we are closing no matter how in sync it is.
            'if the user opens the form and closes it it usually makes a change after save so they are out of sync
            'and gets a save after the object has been closed

            If OfficeApplications.Outlook.Tasks.OutlookTask.IsTaskOutOfSync(m_oTaskItem, True) = True Then
                ' Saved at most once, and only when it is out of sync. The close that follows
                ' discards any later changes.
                m_oTaskItem.Save()
            End If

            ' Release Object
            m_oTaskItem.Close(1) '01 means discard
        End If

    End Sub

    ''' <summary>
    ''' Sends an XML Message to LEAP.
    ''' </summary>
    Protected Sub WriteMessageQueue()

        ' Exceptions
        Try

            ' Incoming tasks that are not matter based are not sent.
            If Not (Me.IsUserTaskOwner = False And Me.IsMatterBased = True) AndAlso Me.IsUserTaskOwner = False Then
                MessageQueue.Clear()
                Exit Sub
            End If

            ' Messages are sent oldest first. A message is already dequeued when it is
            ' written, so if writing fails it is not requeued; messages still in the queue are
            ' kept for the next call.
            Do While MessageQueue.Count <> 0

                ' Initializations
                Dim Message As XElement = MessageQueue.Dequeue()

                ' LEAP should actually perform the function I've set with the global id due to so many complications synching date fields.

                If String.IsNullOrEmpty(Message.<Task_Outlook_GUID>.Value) Then
                    TaskItem.Save()
                    ' allow a moment to pass.
                    Threading.Thread.Sleep(250)
                    ' This isn't a hack to fix an infinite loop, rather a method of obtaining the EntryID
                    ' and adding it later to the task XML, so we don't get a new Outlook task created by LEAP.
                    Message.<Task_Outlook_GUID>.Value = TaskItem.EntryID
                End If

                ' Save XML to File System
                Tools.XML.XML.SaveXML(New IO.FileInfo(Tools.FileSystem.FileSystem.ConstructFileName(My.DirectoryPaths.DirectoryPaths.TasksSend.FullName, Message.<TaskId>.Value, ".xml", Tools.FileSystem.FileSystem.FileNameSuffix.DateTime)).FullName, Message)

            Loop
            ' Exceptions
        Catch ex As Exception
            ' Failures are wrapped and rethrown instead of shown here; the caller's handler
            ' reports them.
            Throw New BrilaTroException(ex.Message, ex)
        End Try

    End Sub

#End Region

#Region " Context Menu Routines "

    ''' <summary>
    ''' Opens the task that is selected, after learning the matter information and bringing it to the front as well.
    ''' </summary>
    Public Function OpenMatterTask() As LEAPFunctionResult

        ' Local Variables
        Dim ReturnValue As LEAPFunctionResult

        _logger.Debug("[OpenMatterTask] - building the XML for front end")

        ' Exceptions
        Try

            If IsNothing(TaskItem) Then
                _logger.Debug("TaskItem not found, XML creation failed.")
                Exit Try
            End If

            If My.AutomationSettings.ApplicationRunning(False, "") = False Then
                _logger.Debug("Exception: LEAP not running - XML creation cannot continue.")
                Windows.Forms.MessageBox.Show(String.Format("Please ensure that the {0} appliction is running, then try again.", [Public].PublicInformation.ApplicationName), [Public].PublicInformation.ApplicationName, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                Return LEAPFunctionResult.Failure
            End If

            ' Create Save Data XML (Used when Updating existing Projects and Matters)
            _logger.Debug(String.Format("Generating [OpenMatterTask] XML for Matter: {0}, selected OutLook_Task_Id = {1}. ", Me.MatterGUID, TaskItem.EntryId))

            Dim ovoReturnedXML As XElement = New XElement("LEAP_Data")

            ovoReturnedXML.Add("")
            Dim SendXml As XElement = New XElement(ovoReturnedXML)

            ' The action text is the description attribute of the enum value.
            SendXml.Add(New XElement("Action", Tools.Toolbox.ReturnEnumDescription(OfficeApplications.Outlook.Tasks.TaskXMLActions.OpenMatterSelectTask)))

            ' The matter and task ids tell LEAP which matter to open and which task to select.
            SendXml.Add(New XElement("MatterId", MatterGUID.ToString))
            SendXml.Add(New XElement("TaskId", TaskGUID.ToString))

            ' Save XML to File System
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, SendXml)

            ' Supplementary automation tasks (Bring into focus, and wait for a number of seconds)
            System.Threading.Thread.Sleep(1000)
            Tools.Toolbox.BringToFront()

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        _logger.Debug($"OpenMatterTask: {ReturnValue}")

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Adds time to the LEAP Matter that is associated with this task.
    ''' </summary>
    Public Sub SaveNewTimeEntry()

        ' Local Variables
        Dim ReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

        ' Exceptions
        Try

            ' Returns before any send when the stopwatch is unavailable.
            If IsNothing(TimeEntry) AndAlso Not TimeEntry.IsRunning Then
                _logger.Debug("TimeEntry object is nothing - cannot perform save")
                Exit Try
            End If

            If String.IsNullOrWhiteSpace(TaskItem.Subject) Then
                ' A blank subject is replaced with the matter file number. This edits the
                ' Outlook item itself.
                Me.TaskItem.Subject = $"Matter - {Me.MatterFileNumber}"
            End If

            ' Stopping first fixes the elapsed time that the time-entry XML sends.
            TimeEntry.Stop()

            If OfficeApplications.Outlook.OutlookLeapMarkup.SendSaveNewTimeEntryXML(Me) = LEAPFunctionResult.Failure Then Exit Try

            ' Restart resets to zero after a successful send so the next entry does not count
            ' the same time again. On failure the stopwatch stays stopped with its time kept.
            TimeEntry.Restart()

            Tools.Toolbox.BringToFront()

            ReturnValue = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        If (ReturnValue = LEAPFunctionResult.Failure) Then
            MsgBox(String.Format("Could not create time entry."), MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
        End If

        ' Function Value
        _logger.Debug($"SaveNewTimeEntry: {ReturnValue} in LEAPTask")

    End Sub

    ''' <summary>
    ''' Used when setting the due date for a task through the context menu in Outlook.
    ''' </summary>
    Public Overridable Sub SetDueDate()
        OutlookDueDate.SetDueDate(Me)
    End Sub

#End Region

#Region "Main Task Initializers"

    ''' <summary>
    ''' Initializes the outlook task, assigns delegated tasks and checks the critical date of the due date.
    ''' </summary>
    Public Sub InitializeTask()

        If Not String.IsNullOrEmpty(TaskItem.Delegator) Then

            ' Delegated tasks are assigned and saved on every initialization where a delegator
            ' is set.
            Me.AssignDelegatedTask(True)

        End If

        Me.CheckDueDateCriticalDateChange()

        ' Create Time Entry
        If Not IsNothing(TimeEntry) AndAlso Not TimeEntry.IsRunning Then TimeEntry.Start()

    End Sub

    ''' <summary>
    ''' Sets the task Due Date, using the details contained in the Critical Date.
    ''' </summary>
    ''' <param name="iCriticalDateID">The ID of the Critical Date</param>
    ''' <param name="iOffset">The number of days after the Critical Date</param>
    ''' <param name="oInterval">Days, Weeks, Months, Years etc</param>
    Public Sub SetTaskDueDate(ByVal iCriticalDateID As String, ByVal iOffset As Integer, ByVal oInterval As LEAPDateIntervals)

        Try

            ' The stored id is lowercased before the comparison, so iCriticalDateID only
            ' matches when it is passed in lowercase.
            Dim oCriticalDate As XElement = (From oRecord In MatterXML.Elements("CriticalDates").Elements() Where oRecord.<CriticalDateId>.Value.ToLower = iCriticalDateID).FirstOrDefault

            ' An unknown id is raised as an automation exception, which the handler below logs
            ' and shows.
            If IsNothing(oCriticalDate) Then Throw New BrilaTroException(String.Format("Unable to find information for Critical Date '{0}'", iCriticalDateID))

            Dim sJSName As String = oCriticalDate.<JSName>.Value

            If String.IsNullOrEmpty(sJSName) Then Throw New BrilaTroException(String.Format("Unable to return the JSName for Critical Date '{0}'", oCriticalDate.<Name>.Value))

            ' A critical date with no value shows a message and returns, leaving the due date
            ' and its XML unchanged.
            If String.IsNullOrEmpty(oCriticalDate.<Value>.Value) Then

                MsgBox(String.Format(My.Resources.MessageTaskMissingCriticalDateValue, oCriticalDate.<Name>.Value), MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                Exit Sub

            End If

            ' Set Due Date; call XML into existence
            Using oCriticalDateCalculator As CriticalDateCalculator = New CriticalDateCalculator(MatterGUID, sJSName)
                ' The calculator is disposed when this block ends, after both the date and its
                ' XML have been taken.
                TaskItem.DueDate = oCriticalDateCalculator.CalculateDate(iOffset, oInterval)
                ' If a DueDate change reaches EventPropertyChange, that handler deletes
                ' LEAPDueDate. The calculation XML is therefore written after the date so it
                ' is not removed.
                DueDateXML = oCriticalDateCalculator.ReturnCalculationAsXML()
            End Using

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

#End Region

#Region "Move Assigned Task Alert Message"

    Protected Sub ShowMoveAssignedTasksAlert()

        Try
            If My.AutomationSettings.DoNotShowAgainXML IsNot Nothing Then
                ' The do-not-show setting is looked up by the alert's enum name.
                Dim moveTasksAlert = My.AutomationSettings.DoNotShowAgainXML.Element(AlertType.MoveTasksAlert.ToString())

                If moveTasksAlert IsNot Nothing AndAlso moveTasksAlert.Value.ToBoolean Then
                    _logger.Debug("ShowMoveAssignedTasksAlert() exiting - do not show setting for this alert is True")
                    ' The flag is set on both paths so callers can tell the alert was handled.
                    ' After an exception it stays unchanged.
                    MoveTasksAlertShown = True
                    Return
                End If
            End If

            Dim moveTasksAlertDialog = New fDoNotShowAgain(AlertType.MoveTasksAlert, fDoNotShowAgain.ButtonType.OkOnly, [Public].PublicInformation.ApplicationName, $"This task has been sent successfully but will not be moved from the Sent Items Folder. {[Public].PublicInformation.ApplicationName} is unable to move tasks that are being sent or assigned to recipients.")

            moveTasksAlertDialog.ShowDialog()

            If moveTasksAlertDialog.IsDoNotShowChecked = True Then
                ' The suppression is saved only when the user ticks the box; the alert is
                ' shown this time in any case.
                My.AutomationSettings.SetDoNotShowAgainToTrue(AlertType.MoveTasksAlert)
            End If

            MoveTasksAlertShown = True

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

#End Region

#Region "LEAP Info File"

    Public Sub AttachLEAPInfo()

        ' Local Variables
        Dim oXML As XElement = Nothing

        ' Code
        Try

            ' Any earlier info attachment is removed first, so the task carries at most one.
            RemoveLEAPInfo()

            ' Get UpdateTask Message Parameter
            oXML = GetLEAPTaskInfoXML()

            ' Save Info File
            Tools.XML.XML.SaveXML(LeapInfoFile.FullName, oXML)

            ' Attach Info File To Task
            m_oTaskItem.Attachments.Add(LeapInfoFile.FullName, 1, 0, LEAP_INFO_DISPLAY_NAME)
            _logger.Debug("Added LEAP Info to Task")

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            oXML = Nothing
        End Try

        ' Delete LEAP Info File 
        Try
            ' The temporary file is deleted once attached. If attaching throws, the exception
            ' propagates and this deletion does not run.
            If LeapInfoFile.Exists Then LeapInfoFile.Delete()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

    End Sub

    Public Sub RemoveLEAPInfo()

        ' Initializations
        Dim colAttachments As Object = Nothing

        Try

            ' Remove LEAP Info File From Attachments
            colAttachments = m_oTaskItem.Attachments

            ' Walks backwards because removing an item shifts the 1-based indexes of those
            ' after it.
            For intCount As Integer = colAttachments.Count To 1 Step -1
                Dim oAttachment As Object = colAttachments(intCount)
                _logger.Debug(String.Format("Attachment: {0} ({1})", oAttachment.DisplayName, oAttachment.FileName))
                ' Both the display name and the file name must match, ignoring case, so other
                ' attachments named the same are kept.
                If UCase(oAttachment.DisplayName) = UCase(LEAP_INFO_DISPLAY_NAME) And UCase(oAttachment.FileName) = UCase(LeapInfoFile.Name) Then
                    colAttachments.Remove(intCount)
                    _logger.Debug("Removed LEAP Info from Task")
                End If
            Next

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            colAttachments = Nothing
        End Try

    End Sub

#End Region

#Region "Billable Toggle"

    ''' <summary>
    ''' Toggles the IsBillable property.
    ''' </summary>
    Public Sub ToggleBillable()

        ' Reads through GetProperty, including the extension fallback, but always writes the
        ' custom property.
        IsBillable = Not IsBillable

    End Sub

#End Region

#Region "GetProperty method"

    Protected Function GetProperty(leapPropertyName) As String

        ' Local Variables
        Dim ReturnValue As String

        ' The custom property is tried first. The extension model is used only when that value
        ' is empty, and only for the names listed below.
        If Not IsNothing(m_oLEAPProperty) Then ReturnValue = m_oLEAPProperty.GetCustomPropertyValue(leapPropertyName)

        'Get the information
        Dim extensionModel As LeapTodoOpenExtensionModelProperties = m_oLEAPProperty.GetPropertyExtensions()

        ' Names without a case here return the empty or missing custom value.
        If String.IsNullOrEmpty(ReturnValue) AndAlso Not IsNothing(extensionModel) Then

            'Get from extension model
            Select Case leapPropertyName

                Case "SD_FirmGuid"
                    Return extensionModel.FirmId

                Case PROPERTY_NAME_MATTER_NO
                    Return extensionModel.MatterNo

                Case "LEAPDueDate"
                    Return extensionModel.LeapDueDateXML

                Case PROPERTY_NAME_TASK_GUID
                    Return extensionModel.TodoGuid

                Case PROPERTY_NAME_MATTER_GLOBAL_ID
                    Return extensionModel.MatterId

                Case "LEAPIsBillable"
                    Return extensionModel.IsBillable

                Case PROPERTY_NAME_PRECEDENTID
                    Return extensionModel.PrecedentId

                Case "SD_IsAssignedTask"
                    Return extensionModel.AssignedTaskFlag

                Case "SD_TaskTimeZone"
                    Return extensionModel.TaskTimezone

            End Select

        End If

        Return ReturnValue

    End Function

#End Region

    Public Sub SendTaskToTeams()
        Try
            If Me.IsCreatedFromExplorer = False Then

                ' Only owners of visible tasks that were not created from Explorer can send.
                If Me.IsVisible() AndAlso Me.IsUserTaskOwner Then

                    Dim oTeamsSendDocumentRequest As TeamsSendDocumentRequest
                    ' The prompt appears only when there are unsaved or out-of-sync changes.
                    ' Any answer other than Yes, Cancel included, aborts the send.
                    If TaskItem.Saved = False OrElse OfficeApplications.Outlook.Tasks.OutlookTask.IsTaskOutOfSync(TaskItem, False) Then

                        Select Case MsgBox("Would you like to save the Task ?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, My.AutomationSettings.ApplicationName)
                            Case MsgBoxResult.Yes
                                TaskItem.Save()
                            Case Else
                                Exit Sub
                        End Select

                    End If

                    ' Sent over the pipe transport. The request carries the task and matter
                    ' ids.
                    Dim leapCommunicationService As ILeapCommunicationService = ServiceLocator.Resolve(Of LeapCommunicationServiceFactory).Resolve(CommunicationServiceType.Pipes)
                    oTeamsSendDocumentRequest = New TeamsSendDocumentRequest(TaskGUID, MatterGUID)

                    leapCommunicationService.SendMessage(oTeamsSendDocumentRequest.ToString)
                End If


            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' Runs on every exit, including the early Exit Sub after the prompt.
            Tools.StatusForm.StatusFormHide()
        End Try
    End Sub
End Class
