' Builds the XML elements this module sends for tasks, appointments and account linking, using the
' task's Outlook item, the firm GUID and the current user's settings. GetAddToListTaskXml takes a
' header from GetAddToListAppointmentXml, nests a Task element from CreateSuperdiaryApiTaskXML
' inside RequestItems and RequestItem wrappers, and hashes the result last. The Task element
' converts each date through GetDateString and the status through GetTaskStatusName. The other
' public functions each build one standalone element: task info for a matter, an account-link
' action, or an open-and-create appointment request copied from incoming XML.
Option Strict Off
Option Explicit On

Imports System.Xml.Linq
Imports ElriZa.Services

Namespace OfficeApplications.Outlook
Partial Module OutlookLeapMarkup

	''' <summary>
	''' The RemoveFromMatter action flows through to the Task element, where it changes both
	''' MatterId and DeleteCode.
	''' </summary>
	Public Function GetAddToListTaskXml(requestId As String, instanceGuid As String,
							superDiaryAPITask As SuperDiaryAPITask,
							taskAction As ElriZaActions) As XElement

		Dim leapFirstPart As XElement = GetAddToListAppointmentXml(requestId, instanceGuid,
																My.AutomationSettings.FirmGUID.ToString())
		Dim requestItems As New XElement(XName.Get("RequestItems"))
		requestItems.Add(New XAttribute(XName.Get("Type"), "Task"))
		' The empty text node gives the wrapper explicit content, so it serialises with a closing
		' tag rather than as a self-closing element.
		requestItems.Add("")
		' The copy, not the original, receives the RequestItem child and is what ends up in the
		' message.
		Dim requestItemsWhole As New XElement(requestItems)
		Dim requestItem As New XElement(XName.Get("RequestItem"))
		requestItem.Add(New XAttribute(XName.Get("Id"), superDiaryAPITask.ClientID.ToString))
		requestItem.Add("")
		Dim requestItemWhole As New XElement(requestItem)
		Dim leapApiTaskXML As XElement = CreateSuperdiaryApiTaskXML(superDiaryAPITask, taskAction)
		requestItemWhole.Add(leapApiTaskXML)
		requestItemsWhole.Add(requestItemWhole)
		leapFirstPart.Add(requestItemsWhole)
		' AddHash is called only after every child is attached, so whatever it computes covers the
		' finished request.
		LeapEncryption.AddHash(leapFirstPart)
		Return leapFirstPart
	End Function

	''' <summary>
	''' Any date in year 4501 gives an empty string. Other dates are converted to UTC first, so a
	''' local 09:30 in a zone ten hours ahead of UTC is written as 23:30 on the previous day, with a
	''' Z suffix.
	''' </summary>
	Private Function GetDateString(dt As Date) As String
		Dim XMLDueDate As String = ""
		If dt.Year <> 4501 Then
			XMLDueDate = dt.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ")
		End If
		Return XMLDueDate
	End Function

	Private Function CreateSuperdiaryApiTaskXML(superDiaryAPITask As SuperDiaryAPITask, taskAction As ElriZaActions)
		Dim startDateText As String = ""
		Dim dueDateText As String = ""
		Dim reminderText As String = ""
		Dim completedDateText As String = ""

		' Each date that is Nothing stays as an empty string, so its element is still written but
		' has no value.
		If superDiaryAPITask.TaskItem.StartDate IsNot Nothing Then startDateText = GetDateString(CDate(superDiaryAPITask.TaskItem.StartDate))
		If superDiaryAPITask.TaskItem.DueDate IsNot Nothing Then dueDateText = GetDateString(CDate(superDiaryAPITask.TaskItem.DueDate))
		If superDiaryAPITask.TaskItem.ReminderTime IsNot Nothing Then reminderText = GetDateString(CDate(superDiaryAPITask.TaskItem.ReminderTime))
		If superDiaryAPITask.TaskItem.DateCompleted IsNot Nothing Then completedDateText = GetDateString(CDate(superDiaryAPITask.TaskItem.DateCompleted))

		Dim newTimeZone As TimeZoneInfo = TimeZoneInfo.Local
		Dim matterIdToUse As String
		' Removal is sent against the matter the task was previously linked to, with DeleteCode 1.
		' Every other action uses the current matter and 0.
		If taskAction = ElriZaActions.RemoveFromMatter Then
			matterIdToUse = superDiaryAPITask.PreviousMatterGUID.ToString()
		Else
			matterIdToUse = superDiaryAPITask.MatterGUID.ToString()
		End If
		Dim deleteCode = IIf(taskAction = ElriZaActions.RemoveFromMatter, "1", "0")
		' Each owner field falls back to the current user, the Outlook item's owner, or the
		' current staff GUID when the task's own value is null or empty. IIf evaluates both
		' branches, so the fallback is read even when it is not used.
		Dim ownerUserName As String = IIf(String.IsNullOrEmpty(superDiaryAPITask.OwnerAddress), My.UserInformation.UserInformation.Username, superDiaryAPITask.OwnerAddress)
		Dim ownerName As String = IIf(String.IsNullOrEmpty(superDiaryAPITask.OwnerName), superDiaryAPITask.TaskItem.Owner, superDiaryAPITask.OwnerName)
		Dim ownerStaffId = IIf(String.IsNullOrEmpty(superDiaryAPITask.OwnerStaffId), My.Staff.Staff.StaffGUID, superDiaryAPITask.OwnerStaffId)

		Dim leapApiTaskXml As New XElement(XName.Get("Task"))
		leapApiTaskXml.Add(New XElement(XName.Get("TaskId"), superDiaryAPITask.ClientID))
		leapApiTaskXml.Add(New XElement(XName.Get("Subject"), superDiaryAPITask.TaskItem.Subject))
		leapApiTaskXml.Add(New XElement(XName.Get("Body"), superDiaryAPITask.TaskItem.Body))
		leapApiTaskXml.Add(New XElement(XName.Get("Completed_Date"), completedDateText))
		leapApiTaskXml.Add(New XElement(XName.Get("Start_Date"), startDateText))
		leapApiTaskXml.Add(New XElement(XName.Get("Due_Date"), dueDateText))
		leapApiTaskXml.Add(New XElement(XName.Get("Status"), GetTaskStatusName(superDiaryAPITask.TaskItem.Status)))
		leapApiTaskXml.Add(New XElement(XName.Get("MatterId"), matterIdToUse))
		leapApiTaskXml.Add(New XElement(XName.Get("MatterNo"), superDiaryAPITask.MatterFileNumber))
		leapApiTaskXml.Add(New XElement(XName.Get("Importance"), superDiaryAPITask.TaskItem.Importance))
		' Dates above are sent in UTC, but the zone name sent here is the local standard name, not
		' the daylight one.
		leapApiTaskXml.Add(New XElement(XName.Get("Timezone"), newTimeZone.StandardName))
		leapApiTaskXml.Add(New XElement(XName.Get("ReminderDateTime"), reminderText))
		leapApiTaskXml.Add(New XElement(XName.Get("Assignees")))
		leapApiTaskXml.Add(New XElement(XName.Get("Attachments")))
		leapApiTaskXml.Add(New XElement(XName.Get("Owner"),
		New XElement(XName.Get("Address"), ownerUserName),
		New XElement(XName.Get("Name"), ownerName),
		New XElement(XName.Get("StaffId"), ownerStaffId),
		New XElement(XName.Get("UserId"), superDiaryAPITask.OwnerUserId),
		New XElement(XName.Get("Sent")) With {.Value = "true"},
		New XElement(XName.Get("Todo_Guid"), superDiaryAPITask.TaskGUID.ToString())))
		leapApiTaskXml.Add(New XElement(XName.Get("DeleteCode"), deleteCode))
		leapApiTaskXml.Add(New XElement(XName.Get("SuperDiaryTaskId")) With {.Value = ""})
		leapApiTaskXml.Add(New XElement(XName.Get("IsLegacy")) With {.Value = "false"})
		' Billable goes on the copy only when auto time is enabled, so when present it is the last
		' child.
		Dim leapApiTaskXmlToUse As XElement = New XElement(leapApiTaskXml)
		If [Public].PublicInformation.AutoTimeEnabled Then
			leapApiTaskXmlToUse.Add(New XElement(XName.Get("Billable"), superDiaryAPITask.IsBillable))
		End If
		Return leapApiTaskXmlToUse
	End Function

	Private Function GetTaskStatusName(status As Microsoft.Office.Interop.Outlook.OlTaskStatus)
		' Strips the Outlook enum prefix, so olTaskInProgress is sent as InProgress and
		' olTaskComplete as Complete.
		Return System.Enum.GetName(GetType(Microsoft.Office.Interop.Outlook.OlTaskStatus), status).Replace("olTask", "")
	End Function


	''' <summary>
	''' An empty task GUID raises an error before any XML is built.
	''' </summary>
	Public Function CreateLEAPSuperdiaryTaskInfoXML(sdTask As SuperDiaryAPITask) As XElement
		Dim leapXmlFirstPart As XElement = Nothing
		Try
			' Any failure in this block, including this check, is rethrown as a BrilaTroException
			' with the same message.
			If sdTask.TaskGUID = Guid.Empty Then Throw New BrilaTroException("Unable to save Task Data as the GUID is empty")
			Dim leapTaskInfoOrgFirstPart As XElement = New XElement(XName.Get("TaskInfo"))
			leapTaskInfoOrgFirstPart.Add(New XElement(XName.Get("MatterId"), sdTask.MatterGUID.ToString))
			leapTaskInfoOrgFirstPart.Add(New XElement(XName.Get("FirmId"), My.AutomationSettings.FirmGUID.ToString))
			leapTaskInfoOrgFirstPart.Add(New XElement(XName.Get("ClientId"), sdTask.ClientID))
			leapTaskInfoOrgFirstPart.Add(New XElement(XName.Get("TodoGuid"), sdTask.TaskGUID))
			leapTaskInfoOrgFirstPart.Add(New XElement(XName.Get("PrecedentId"), sdTask.PrecedentId))
			leapTaskInfoOrgFirstPart.Add(New XElement(XName.Get("TaskTemplateId"), sdTask.TaskTemplateID))
			leapXmlFirstPart = New XElement(leapTaskInfoOrgFirstPart)
			' DueDateXML is appended as a ready-made node only when present. Otherwise the element
			' has no due-date child at all.
			If Not IsNothing(sdTask.DueDateXML) Then leapXmlFirstPart.Add(sdTask.DueDateXML)
		Catch ex As Exception
			' The wrapper keeps the original exception as its inner exception.
			Throw New BrilaTroException(ex.Message, ex)
		End Try
		Return leapXmlFirstPart
	End Function

	''' <summary>
	''' The message has no matter, firm or user fields, only the Account_Link action.
	''' </summary>
	Public Function GetAccountLinkXml() As XElement
		Dim xFirstPart As XElement = New XElement(XName.Get("LEAPData"))
		xFirstPart.Add(New XElement(XName.Get("Action")) With {.Value = "Account_Link"})
		Return (New XElement(xFirstPart))
	End Function

	''' <summary>
	''' Only Draft, Received and Sent have direct counterparts. Every other send type is treated as
	''' View.
	''' </summary>
	Private Function GetActionType(oSendType As PelvaVik.EmailSendType) As AutoTimeActionType
		Dim ActionType As AutoTimeActionType
		Select Case oSendType
			Case PelvaVik.EmailSendType.Draft : ActionType = AutoTimeActionType.Draft
			Case PelvaVik.EmailSendType.Received : ActionType = AutoTimeActionType.Received
			Case PelvaVik.EmailSendType.Sent : ActionType = AutoTimeActionType.Sent
			Case Else : ActionType = AutoTimeActionType.View
		End Select
		Return ActionType
	End Function

	''' <summary>
	''' Copies named children from the incoming element into a new appointment request. A missing
	''' child yields an empty element. MatterId must be present and parse as a GUID, because it is
	''' also used to look up the matter file number.
	''' </summary>
	Public Function OpenAndSaveAppointmentXML(xml As XElement) As XElement
		Dim openAndSaveAppointmentXmlFirstPart As New XElement(XName.Get("LEAP_Data"))
		openAndSaveAppointmentXmlFirstPart.Add(New XElement(XName.Get("Action")) With {.Value = "Open_And_Create_Appointment"})
		openAndSaveAppointmentXmlFirstPart.Add(New XElement(XName.Get("MatterId"), xml.<MatterId>.Value))
		openAndSaveAppointmentXmlFirstPart.Add(New XElement(XName.Get("MatterNo"), My.Matters.MatterInformation.GetMatterFileNumber(New Guid(xml.<MatterId>.Value))))
		' InstanceGuid, Body, Location and Attendees are always sent empty, whatever the input
		' contains.
		openAndSaveAppointmentXmlFirstPart.Add(New XElement(XName.Get("InstanceGuid")))
		openAndSaveAppointmentXmlFirstPart.Add(New XElement(XName.Get("AppointmentId"), xml.<AppointmentId>.Value))
		openAndSaveAppointmentXmlFirstPart.Add(New XElement(XName.Get("FirmId"), My.AutomationSettings.FirmGUID.ToString()))

		Dim appoinMentinfo2nd As New XElement(XName.Get("AppointmentInformation"))
		appoinMentinfo2nd.Add(New XElement(XName.Get("Subject"), xml.<Subject>.Value))
		appoinMentinfo2nd.Add(New XElement(XName.Get("Body")))
		appoinMentinfo2nd.Add(New XElement(XName.Get("Location")))
		appoinMentinfo2nd.Add(New XElement(XName.Get("StartDate"), xml.<StartDate>.Value))
		appoinMentinfo2nd.Add(New XElement(XName.Get("EndDate"), xml.<EndDate>.Value))
		appoinMentinfo2nd.Add(New XElement(XName.Get("AllDayEvent"), xml.<AllDayEvent>.Value))
		appoinMentinfo2nd.Add(New XElement(XName.Get("CriticalDateId"), xml.<CriticalDateId>.Value))

		appoinMentinfo2nd.Add(New XElement(XName.Get("Attendees")))
		' Organiser details come from the input's LinkedOwner child. If it is absent, all four
		' fields are empty.
		appoinMentinfo2nd.Add(New XElement(XName.Get("Organiser"),
		New XElement(XName.Get("Address"), xml.<LinkedOwner>.<Address>.Value),
		New XElement(XName.Get("Name"), xml.<LinkedOwner>.<Name>.Value),
		New XElement(XName.Get("StaffId"), xml.<LinkedOwner>.<StaffId>.Value),
		New XElement(XName.Get("UserId"), xml.<LinkedOwner>.<UserId>.Value)))
		openAndSaveAppointmentXmlFirstPart.Add(appoinMentinfo2nd)
		Return New XElement(openAndSaveAppointmentXmlFirstPart)
	End Function

End Module
End Namespace
