Imports Microsoft.Office.Interop
Imports System.IO
Imports BrilaTro.OfficeApplications.Outlook.Tasks
Imports System.Xml
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Outlook
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.Tools
Imports BrilaTro.[Public]
Imports ElriZa.Bag.Automation
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Outlook
Partial Module OutlookLeapMarkup

#Region "Loggers"

#End Region

#Region "Tasks"


    ''' <summary>
    ''' Creates the LEAP Task XML to send to the front end
    ''' </summary>
    ''' <param name="oLEAPTask">Type LEAPTask - LEAP Task Document Object to create the XML from</param>
    ''' <param name="oTaskXMLAction">Task XML Action</param>
    ''' <returns>XElement - LEAP Task XML</returns>
    Public Function CreateLEAPTaskXML(ByVal oLEAPTask As LEAPTask, oTaskXMLAction As TaskXMLActions) As XElement
        Dim isDeleted As Integer = 0
        Dim oRootXML As XElement = Nothing
        Dim eStatus As TaskStatus = Nothing
        Dim oCategoriesXML As XElement
        Dim objNS As Object
        Dim outlookCats As List(Of String)
        Dim categoryIds As List(Of String)

        Try
            'Update the Task data XML to save the task information back.
            'Check for task GUID, throw if empty
            If oLEAPTask.TaskGUID = Guid.Empty Then
                'Write any errors.
                Throw New BrilaTroException("Unable to save Task Data as the GUID is empty")
            End If

            'Get the Status of the task, if it has been successfully saved proceed to save further properties.
            eStatus = oLEAPTask.TaskItem.Status

            'Update the action for removing the Task
            If oTaskXMLAction = TaskXMLActions.RemoveTask Then
                ' A removal is sent as an update carrying DeleteCode 1, so the front end only ever
                ' receives UpdateTask for an existing task.
                oTaskXMLAction = TaskXMLActions.UpdateTask
                isDeleted = 1
            End If

            'Have the status of the Task save it to the current XML.
            'First create the XML structure with names and import the data into the XML structure.
            oRootXML = New XElement(
                                        <Task Action=<%= Tools.ReturnEnumDescription(oTaskXMLAction) %>>
                                            <MatterId><%= oLEAPTask.MatterGUID.ToString %></MatterId>
                                            <FirmId><%= My.AutomationSettings.FirmGUID.ToString %></FirmId>
                                            <TaskId><%= oLEAPTask.TaskGUID %></TaskId>
                                            <StaffId><%= My.UserInformation.UserInformation.UserGUID.ToString %></StaffId>
                                            <Last_Modified_Date><%= Now.ToUniversalTime %></Last_Modified_Date>
                                            <Created_Date></Created_Date>
                                            <Completed_Date></Completed_Date>
                                            <Status><%= Tools.ReturnEnumDescription(eStatus) %></Status>
                                            <Subject><%= oLEAPTask.TaskItem.Subject %></Subject>
                                            <Task_Outlook_GUID><%= oLEAPTask.TaskItem.EntryID %></Task_Outlook_GUID>
                                            <DeleteCode><%= isDeleted %></DeleteCode>
                                            <Owner><%= oLEAPTask.TaskItem.Owner %></Owner>
                                            <TaskTemplateId><%= oLEAPTask.TaskTemplateID %></TaskTemplateId>
                                        </Task>
                                    )

            ' Billable is only sent when auto time is enabled.
            If PublicInformation.AutoTimeEnabled Then oRootXML.Add(<Billable><%= oLEAPTask.IsBillable %></Billable>)

            ' If the task doesn't have an ID set, it's a new task previous filled in the front end
            ' In this scenario the following properties: categories, dates etc cannot be set in the front end, so we set thme here instead
            If Not (String.IsNullOrEmpty(oLEAPTask.TaskItem.EntryID)) Then
                objNS = Outlook.OutlookApplication.GetNamespace("MAPI")
                outlookCats = Nothing
                categoryIds = New List(Of String)

                oLEAPTask.Importance = oLEAPTask.TaskItem.Importance
                oLEAPTask.DueDate = oLEAPTask.TaskItem.DueDate
                ' Spaces are stripped before splitting, so "Client Work, Urgent" becomes
                ' ClientWork and Urgent. Names are matched on the same stripped form below.
                outlookCats = If((Not String.IsNullOrEmpty(oLEAPTask.TaskItem.Categories)), oLEAPTask.TaskItem.Categories.ToString.Replace(" ", "").Split(","c).ToList(), Nothing)

                'Capture the Category ID's of the category names
                If outlookCats IsNot Nothing AndAlso outlookCats.Count <> 0 Then
                    For Each objCategory As Microsoft.Office.Interop.Outlook.Category In objNS.Session.Categories
                        If outlookCats.Contains(objCategory.Name.Replace(" ", "")) Then categoryIds.Add(objCategory.CategoryID)
                    Next
                    ' CategoryIdList is replaced only when Outlook lists at least one category.
                    ' With no categories the previous list is kept.
                    oLEAPTask.CategoryIdList = categoryIds
                End If
            End If

            If oLEAPTask.DueDate <> Nothing Then
                ' "/" in a custom format is the current culture's date separator, so the output is
                ' not always slash-separated.
                If oLEAPTask.DueDate.Year <> 4501 AndAlso oLEAPTask.DueDate.Year <> 1001 AndAlso oLEAPTask.DueDate.Year <> 4500 Then oRootXML.Add(<DueDate><%= oLEAPTask.DueDate.ToString("dd/MM/yyyy") %></DueDate>)
            End If
            ' An enum name such as olImportanceHigh is lowercased and stripped to "high". -1
            ' leaves Importance out.
            If oLEAPTask.Importance <> -1 Then oRootXML.Add(<Importance><%= oLEAPTask.Importance.ToString.ToLower.Replace("olimportance", String.Empty) %></Importance>)

            oCategoriesXML = New XElement(<Categories></Categories>)
            ' Count() is used as a Boolean here, so any non-zero count passes.
            If oLEAPTask.CategoryIdList IsNot Nothing AndAlso oLEAPTask.CategoryIdList.Count() Then
                For index As Integer = 0 To oLEAPTask.CategoryIdList.Count - 1
                    ' A category id that is not a GUID string throws here, and the error is
                    ' rethrown wrapped below. ToString gives the lowercase form without braces.
                    oCategoriesXML.Add(<Id><%= New Guid(oLEAPTask.CategoryIdList.Item(index)).ToString %></Id>)
                Next
            End If

            ' Categories is only added when at least one Id was written.
            If oCategoriesXML.HasElements Then
                If oCategoriesXML IsNot Nothing Then oRootXML.Add(oCategoriesXML)
            End If

            ' Delegation_State is only written for delegated tasks.
            If oLEAPTask.TaskItem.DelegationState <> TaskDelegationState.olTaskNotDelegated Then
                Dim oCurrentState As TaskDelegationState = CType(oLEAPTask.TaskItem.DelegationState, TaskDelegationState)
                oRootXML.Add(<Delegation_State><%= Tools.ReturnEnumDescription(oCurrentState) %></Delegation_State>)
            End If

            ' Created_Date and Completed_Date already exist, empty, in the root, so they are
            ' filled in place. With bExcludeNoDate False an unset date leaves them empty rather
            ' than removing them.
            AddValidDate(oRootXML, "Created_Date", oLEAPTask.TaskItem.CreationTime, False, "", True)
            AddValidDate(oRootXML, "Completed_Date", oLEAPTask.TaskItem.DateCompleted, False, "", True)

            ' Start and due dates are moved six hours forward before conversion. Midnight local
            ' becomes 06:00 local, which in a UTC+10 zone is 20:00 UTC the previous day. A
            ' 1/1/4501 value keeps its date part, so the no-date check below still matches it and
            ' the element is skipped.
            AddValidDate(oRootXML, "Start_Date", DateAdd(DateInterval.Hour, 6, oLEAPTask.TaskItem.StartDate), True, "", True)
            AddValidDate(oRootXML, "Due_Date", DateAdd(DateInterval.Hour, 6, oLEAPTask.TaskItem.DueDate), True, "", True)

            ' Activity is recorded only once the task has been opened. CInt rounds the elapsed
            ' seconds to the nearest whole number.
            If oLEAPTask.DateOpened IsNot Nothing Then SetActivityXML(oRootXML, oLEAPTask.DateOpened.Value, Date.Now, CInt(oLEAPTask.TimeEntry.Elapsed.TotalSeconds))

        Catch ex As Exception
            ' Every failure, including the empty-GUID check, reaches the caller as
            ' BrilaTroException with the original message.
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        Return oRootXML
    End Function

    ''' <summary>
    ''' Saves a LEAP Task XML with additional data such as Status, Body Text and RTF Text for use by the Automated Process and uploaded to the DB when required.  
    ''' </summary>
    ''' <param name="oXML">Type XElement - LEAP Task XML to save.</param>
    Public Sub SendLEAPTaskXML(ByVal oXML As XElement)
        Try
            ' Save Task XML
            oXML.@Action = Tools.ReturnEnumDescription(TaskXMLActions.UpdateTask)
            ' CStr formats the date in the current culture, not the XML date format used when the
            ' task XML is built.
            oXML.Elements("Last_Modified_Date").Value = CStr(Now.ToUniversalTime)

            'Make sure the action is return to a update document.
            XML.SaveXML(New FileInfo(CombinePath(My.DirectoryPaths.DirectoryPaths.TasksSend.FullName, oXML.Elements("TaskId").Value & ".xml")).FullName, oXML)
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Compares the dates passed in from existing Task data against what is in Outlook.  If they have changed update.
    ''' </summary>
    ''' <param name="oXML">XElement - LEAP Task XML</param>
    ''' <param name="sElementName">Name of XML Element</param>
    ''' <param name="oDate">Date to check</param>
    ''' <param name="bExcludeNoDate">Determine to include a blank date.</param>
    ''' <param name="timeZone">The user defined time zone</param>
    Private Sub AddValidDate(ByRef oXML As XElement, ByVal sElementName As String, ByVal oDate As Date, Optional ByVal bExcludeNoDate As Boolean = False, Optional timeZone As String = "", Optional setUTC As Boolean = True)
        ' This is True only when the element had to be created. Elements that already exist are
        ' changed in place.
        Dim setCurrentElement As Boolean = False
        Try

            Dim xlCurrentElement = (From oElement In oXML.Elements
                                    Where oElement.Name = sElementName).FirstOrDefault()

            If IsNothing(xlCurrentElement) Then
                xlCurrentElement = New XElement(<<%= sElementName %>/>)
                setCurrentElement = True
            End If


            ' Outlook reports an unset date as 1/1/4501. Only the date part is compared, so any
            ' time on that day counts as no date.
            If FormatDateTime(oDate, vbShortDate) <> #1/1/4501# Then
                If String.IsNullOrEmpty(timeZone) Then
                    ' "u" writes yyyy-MM-dd HH:mm:ssZ in UTC.
                    xlCurrentElement.Value = oDate.ToUniversalTime.ToString("u")
                Else
                    Dim dateOffset As DateTimeOffset = GetDateTimeOfset(oDate, timeZone)
                    If setUTC Then
                        xlCurrentElement.Value = dateOffset.ToUniversalTime.ToString("u")
                    Else
                        ' Unlike "u", this keeps the zone's local time and writes its offset, for
                        ' example +10:00.
                        xlCurrentElement.Value = dateOffset.ToString("yyyy-MM-ddTHH:mm:sszzz")
                    End If
                End If
            ElseIf FormatDateTime(oDate, vbShortDate) = #1/1/4501# And bExcludeNoDate = True Then
                Exit Sub
            End If

            If setCurrentElement Then
                oXML.Add(xlCurrentElement)
            End If

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Create a DateTimeOfset from a DateTime.
    ''' </summary>
    ''' <param name="dt">The Outlook DateTime Value</param>
    ''' <param name="timeZoneId">The users TimeZone Id</param>
    ''' <returns>If the TimeZone Id does not exist the return the DateTime as Local Time (to follow Clio)</returns>
    Private Function GetDateTimeOfset(dt As DateTime, timeZoneId As String) As DateTimeOffset
        Try
            Dim timeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(timeZoneId)
            ' The offset is taken for dt itself, so daylight saving on that date is applied.
            Dim offset As TimeSpan = timeZone.GetUtcOffset(dt)
            ' This constructor throws when dt is Local or Utc and its kind disagrees with offset,
            ' which also lands in the fallback below.
            Return New DateTimeOffset(dt, offset)
        Catch ex As Exception
            _logger.Error(ex)
            ' This path is reached for an unknown zone id or a rejected offset. The Date converts
            ' to a DateTimeOffset carrying the machine's local offset.
            Return DateTime.SpecifyKind(dt, DateTimeKind.Local)
        End Try
    End Function

#End Region

#Region "Cancel Document"

    ''' <summary>
    ''' Sends the XML to acknowledge Processing Complete.
    ''' </summary>
    ''' <param name="oPelvaVik">Type PelvaVik</param>
    Public Sub SendLEAPCancelDocumentXML(ByVal oPelvaVik As PelvaVik)
        Dim oXML As XElement = Nothing

        Try
            oXML = CreateStandardPrecedentXML(oPelvaVik, Tools.ReturnEnumDescription(ElriZaActions.CancelDocumentTC), True)
            ' All documents share one output path, so each send replaces the previous output file.
            XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            ' Garbage collection
            oXML = Nothing
        End Try
    End Sub

#End Region

#Region "Insert Field"

    ''' <summary>
    ''' Writes the Insert Field XML back to the frontnd.
    ''' </summary>
    ''' <param name="oInsertFieldXML">Type XElement - Insert Field XML</param>
    ''' <param name="oWordDocument">Word Document</param>
    Public Sub SendLEAPInsertFieldIntoDocument(ByVal oInsertFieldXML As XElement, ByVal oWordDocument As Object)
        Dim oPelvaVik As PelvaVik = Nothing
        Dim oXML As XElement = Nothing

        Try
            ' When GetItemFromCollection returns False nothing is written and no error is raised.
            If GetItemFromCollection(oWordDocument.Variables.Item("LEAP_GUID").Value.ToString.ToGUID, oPelvaVik) Then
                If IsNothing(oPelvaVik) Then
                    Throw New BrilaTroException("Unable to locate the LEAP Email")
                Else
                    ' The draft is saved first when it is a front-end reply or forward, or has not
                    ' been saved there yet, and the two-second pause comes before the output file
                    ' is written.
                    If oPelvaVik.FrontEndReplyOrForward Or oPelvaVik.NotSavedToFrontEnd Then
                        oPelvaVik.SaveDraft(False, False)
                        Threading.Thread.Sleep(2000)
                    End If
                    oXML = CreateStandardPrecedentXML(oPelvaVik, Tools.ReturnEnumDescription(ElriZaActions.InsertField), False)
                    oXML.Add(<File_Code><%= oInsertFieldXML.Elements("TableCode").Value %></File_Code>)
                    oXML.Add(<File_Order><%= oInsertFieldXML.Elements("TableOrder").Value %></File_Order>)
                    oXML.Add(<Field_Code><%= oInsertFieldXML.Elements("FieldCode").Value %></Field_Code>)
                    oXML.Add(<Field_Format><%= oInsertFieldXML.Elements("FieldFormat").Value %></Field_Format>)
                    XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXML)
                End If
            End If

        Catch ex As Exception
            ' Errors here are logged and shown to the user, not rethrown to the caller.
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

#End Region

#Region "Save & Close Document"

    ''' <summary>
    ''' Sends the Save & Close Document XML for use by the front end.
    ''' </summary>
    ''' <param name="oPelvaVik">Type PelvaVik</param>
    Public Sub SendLEAPSaveAndCloseDocumentXML(ByVal oPelvaVik As PelvaVik)
        ' The save XML is sent before the cancel acknowledgement.
        SendLEAPSaveDocumentXML(oPelvaVik)
        SendLEAPCancelDocumentXML(oPelvaVik)
    End Sub

#End Region

End Module
End Namespace
