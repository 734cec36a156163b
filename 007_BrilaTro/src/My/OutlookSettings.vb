' Keeps the Outlook options in module-level properties with defaults, fills them from the Outlook
' child of a settings element, and writes them back as a rebuilt Outlook element.
' ReadOutlookSettings and SaveOutlookSettings share these properties, so a save after a read
' writes back what was loaded plus any later changes. Some options are always overwritten on read.
' Others keep their current value when their element is absent or cannot be parsed.
Imports BrilaTro.Common.Routines.XMLSupport

Namespace My

	Public Module OutlookSettings

		'Outlook Settings
		Public Property AutoRouting As Boolean = False
		Public Property CleanContactsAtStartup As Boolean = True
		Public Property CleanMatterBasedCache As Boolean = True
		Public Property CloseAssignedEmail As Boolean = True
		Public Property AssignLeapCategoryToEmails As Boolean = True
		Public Property CreateDocumentCompletesTask As Boolean = False
		Public Property MoveAssignedTask As Boolean = False
		Public Property CreateMatterBasedFolder As Boolean = False
		Public Property MoveAssignedEmail As Boolean = True
		Public Property UseOutlookAddressBook As Boolean = True
		Public Property OutlookDebugMode As Boolean = False
		Public Property IncludeClientNameInSubject As Boolean = True
		Public Property SetCurrentDateToEmails As Boolean = False
		Public Property PreviewMailAutotimeEntryMinSeconds As Integer = 10
		Public Property MaxActivityPropertyTime As Integer = 360
		Public Property EnableAutotimeForAttachments As Boolean = False

		Friend Sub ReadOutlookSettings(ByVal oSettingsXML As XElement)

			' Takes the Outlook children of the passed element; the Value of an axis query below
			' is the first match's text, or Nothing when there is no match.
			Dim oOutlookSettings As IEnumerable(Of XElement) = oSettingsXML.<Outlook>

			AutoRouting = oOutlookSettings.<AutoRouting>.Value.ToBoolean
			CleanContactsAtStartup = oOutlookSettings.<CleanContactsAtStartup>.Value.ToBoolean

			' A missing or empty element sets the option to True instead of passing the empty
			' value to ToBoolean.
			If String.IsNullOrEmpty(oOutlookSettings.<CleanMatterBasedCache>.Value) Then
				CleanMatterBasedCache = True
			Else
				CleanMatterBasedCache = oOutlookSettings.<CleanMatterBasedCache>.Value.ToBoolean
			End If

			If String.IsNullOrEmpty(oOutlookSettings.<UseOutlookAddressBook>.Value) Then
				UseOutlookAddressBook = True
			Else
				UseOutlookAddressBook = oOutlookSettings.<UseOutlookAddressBook>.Value.ToBoolean
			End If

			' The element name is EnableAutoTimeForAttachments, with a capital T, and XML names
			' are case-sensitive. A missing or empty element sets the option to True.
			If String.IsNullOrEmpty(oOutlookSettings.<EnableAutoTimeForAttachments>.Value) Then
				EnableAutotimeForAttachments = True
			Else
				EnableAutotimeForAttachments = oOutlookSettings.<EnableAutoTimeForAttachments>.Value.ToBoolean
			End If
			CloseAssignedEmail = oOutlookSettings.<CloseAssignedEmail>.Value.ToBoolean
			CreateDocumentCompletesTask = oOutlookSettings.<GenerateDocCompletesTask>.Value.ToBoolean
			MoveAssignedTask = oOutlookSettings.<MoveAssignedTask>.Value.ToBoolean
			MoveAssignedEmail = oOutlookSettings.<MoveAssignedEmail>.Value.ToBoolean
			OutlookDebugMode = oOutlookSettings.<OutlookDebugMode>.Value.ToBoolean
			SetCurrentDateToEmails = oOutlookSettings.<SetCurrentDateToEmails>.Value.ToBoolean
			' The option changes only when the element exists, so a missing element keeps the
			' current value, which is True by default. An element that exists but is empty still
			' goes through ToBoolean.
			If Not IsNothing(oOutlookSettings.<IncludeClientNameInSubject>.FirstOrDefault) Then
				IncludeClientNameInSubject = oOutlookSettings.<IncludeClientNameInSubject>.Value.ToBoolean
			End If

			If Not IsNothing(oOutlookSettings.<AssignLeapCategoryToEmails>.FirstOrDefault) Then
				AssignLeapCategoryToEmails = oOutlookSettings.<AssignLeapCategoryToEmails>.Value.ToBoolean
			End If

			Dim iValue As Integer
			' Parses with the invariant culture, allowing surrounding whitespace and a leading
			' sign: " 360 " gives 360. A missing or non-numeric value leaves the property
			' unchanged.
			If Integer.TryParse(oOutlookSettings.<MaxActivityPropertyTime>.Value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, iValue) Then
				MaxActivityPropertyTime = iValue
			End If

			' iValue is reused here. It is assigned only when the parse succeeds, so a failed
			' parse keeps the earlier PreviewMailAutotimeEntryMinSeconds.
			If Integer.TryParse(oOutlookSettings.<PreviewMailAutotimeEntryMinSeconds>.Value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, iValue) Then
				PreviewMailAutotimeEntryMinSeconds = iValue
			End If

			oOutlookSettings = Nothing

		End Sub

		''' <summary>
		''' Changes the passed element in place. It drops every existing Outlook child and appends
		''' one newly built Outlook element.
		''' </summary>
		Friend Sub SaveOutlookSettings(ByRef oSettingsXML As XElement)
			Dim oSettingsXMLe As XElement = Nothing

			Try

				'오피스 설정에서 Outlook 부분을 분리하고 다시 작성합니다.
				oSettingsXML.Elements.Where(Function(oRecord) oRecord.Name = "Outlook").Remove()
				Dim oOutlookSettingsXMLe As XElement = <Outlook/>

				With oOutlookSettingsXMLe
					' Boolean.ToString writes "True" or "False". The element names match the ones
					' ReadOutlookSettings looks up, including GenerateDocCompletesTask for
					' CreateDocumentCompletesTask.
					.Add(<AutoRouting><%= AutoRouting.ToString %></AutoRouting>)
					.Add(<CleanContactsAtStartup><%= CleanContactsAtStartup.ToString %></CleanContactsAtStartup>)
					.Add(<CleanMatterBasedCache><%= CleanMatterBasedCache.ToString %></CleanMatterBasedCache>)
					.Add(<CloseAssignedEmail><%= CloseAssignedEmail.ToString %></CloseAssignedEmail>)
					.Add(<GenerateDocCompletesTask><%= CreateDocumentCompletesTask.ToString %></GenerateDocCompletesTask>)
					.Add(<MoveAssignedTask><%= MoveAssignedTask.ToString %></MoveAssignedTask>)
					.Add(<MoveAssignedEmail><%= MoveAssignedEmail.ToString %></MoveAssignedEmail>)
					.Add(<UseOutlookAddressBook><%= UseOutlookAddressBook.ToString %></UseOutlookAddressBook>)
					.Add(<OutlookDebugMode><%= OutlookDebugMode.ToString %></OutlookDebugMode>)
					.Add(<IncludeClientNameInSubject><%= IncludeClientNameInSubject.ToString %></IncludeClientNameInSubject>)
					.Add(<SetCurrentDateToEmails><%= SetCurrentDateToEmails.ToString %></SetCurrentDateToEmails>)
					.Add(<AssignLeapCategoryToEmails><%= AssignLeapCategoryToEmails.ToString %></AssignLeapCategoryToEmails>)
					' Here the Boolean is embedded without ToString, so LINQ to XML writes it in
					' XML form as "true" or "false".
					.Add(<EnableAutoTimeForAttachments><%= EnableAutotimeForAttachments %></EnableAutoTimeForAttachments>)
					.Add(<MaxActivityPropertyTime><%= MaxActivityPropertyTime %></MaxActivityPropertyTime>)
					.Add(<PreviewMailAutotimeEntryMinSeconds><%= PreviewMailAutotimeEntryMinSeconds %></PreviewMailAutotimeEntryMinSeconds>)
					.Add(<SetCurrentDateToEmails><%= SetCurrentDateToEmails %></SetCurrentDateToEmails>)
				End With

				' Appends a deep copy made by the XElement copy constructor, not the element built
				' above.
				oSettingsXMLe = New XElement(oOutlookSettingsXMLe)
				oSettingsXML.Add(oSettingsXMLe)

			Catch ex As Exception
				' Any failure, including a Nothing settings element, comes back to the caller
				' wrapped in a BrilaTroException.
				Throw New BrilaTroException(ex.Message, ex)
			End Try
		End Sub

	End Module

End Namespace
