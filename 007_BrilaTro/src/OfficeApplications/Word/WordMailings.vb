Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Microsoft.Office.Core
Imports System.IO
Imports System.Xml.Linq
Imports BrilaTro.My
Imports BrilaTro.WordCustomPart

Namespace OfficeApplications.Word
	Public Module WordMailings

#Region "Module Variables"

		''' <summary>
		''' Filled through SetProcessID and returned to the caller as PID.
		''' </summary>
		Private Property WordProcessID As Integer

		Public Property MailingInProgress As Boolean = True

		Private Const APP_NAME As String = "WORD"
		Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordMailings")
		''' <summary>
		''' Set only by a successful non-mailing InitialiseDocument.
		''' </summary>
		Private _currentTalveRexument As TalveRexument = Nothing

#End Region

#Region "Mailings"

		''' <summary>
		'''     Process Word-based Mailings
		''' </summary>
		''' <param name="oXML">The XmlDocument containing the details of the Word Mailing.</param>
		''' <param name="oFile">The File Info that represents the SPA directory for this Word Mailing.</param>
		''' <returns>The response.</returns>
		''' <remarks></remarks>
		Public Function PrepareWordMailing(oXML As XElement, oFile As FileInfo) As String

			Dim oFunctionReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

			Dim oReturnXML As XElement = <LEAP_Data>
											 <Result><%= oFunctionReturn %></Result>
										 </LEAP_Data>

			' A separate copy is filled in by InitialiseDocument through ByRef, and oReturnXML is
			' left as the initial template.
			Dim oWordResponseXml As XElement = New XElement(oReturnXML) 'Initalise Word Response XML

			Try
				' Create the XML file for Word Mailings, e.g. create the instance record
				Mailings.Mailings.WriteIntaliseMailingInstanceXML(oXML)
				Dim sessionId = Guid.NewGuid().ToString() ' track Word in logs
				CreateWordSession(sessionId)

				If IsNothing(WordApplication) Then
					_logger.Debug("Could not create Word.Application for Mailings")
					Exit Try
				End If

				With WordApplication
					' MailingInProgress is set only after a successful initialisation. It already
					' defaults to True.
					If InitialiseDocument(oXML, oWordResponseXml, True) = LEAPFunctionResult.Success Then
						MailingInProgress = True
					End If
				End With

				_logger.Debug("ProcessRequest: Delaying for 5 sec to give time for word to load")
				' The worst case is this fixed 5 s plus up to 15 s in WaitForWordAddIn, about 20 s
				' before the response is saved. A timeout is only logged, and the response is
				' still written.
				Threading.Thread.Sleep(5000)
				WaitForWordAddIn(sessionId)

				'Save XML to Response Directory
				Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.FrontEndResponse(Path.GetFileNameWithoutExtension(oFile.FullName.ToString)).ToString, oWordResponseXml)

			Catch ex As Exception
				_logger.Error(ex)
				ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
			End Try

			Return oWordResponseXml.ToString '- Return LEAP_Data XML to OfficeAppRouter
		End Function

		Private Sub WaitForWordAddIn(sessionId As String)
			' Polls every 500 ms, so at most 15000 / 500 = 30 checks are made.
			Const maxWaitTime As Integer = 15000
			Dim waitTime As Integer = 0
			Dim isTimedOut As Boolean

			' The status is checked before the first sleep, so an add-in that has already loaded
			' adds no wait.
			Do Until (AddinStatusService.IsFinishedLoading(sessionId, APP_NAME))
				Threading.Thread.Sleep(500)
				waitTime = waitTime + 500
				_logger.Debug($"PrepareWordMailing: Waiting for Word Addin to finished loading. Current wait time:{waitTime} ms")

				If waitTime >= maxWaitTime Then
					isTimedOut = True
					Exit Do
				End If
			Loop

			If isTimedOut Then
				_logger.Debug($"PrepareWordMailing: Wait for Word AddIn timed out")
			Else
				_logger.Debug($"PrepareWordMailing: Word AddIn finished loading")
			End If
		End Sub

		Private Sub CreateWordSession(Optional sessionId As String = "")
			Dim wordApp As Microsoft.Office.Interop.Word.Application = Nothing
			Dim CreatedWord As Integer = 0
			Dim wordProcs As Process()

			Try
				' The winword process list is taken before the new instance starts, and
				' SetProcessID is given this earlier list.
				wordProcs = Process.GetProcessesByName("winword")

				While (CreatedWord <> 5)
					Try
						' Starts a fresh Word instance (the Word.Application coclass, CLSID 000209FF-...)
						' on each call rather than attaching to a running one. A failed attempt is only
						' logged, and the loop tries again.
						wordApp = New Microsoft.Office.Interop.Word.Application
						' Only the mailing path passes a session id, so only mailing instances get
						' the session caption. In both paths the window is hidden again below.
						If Not String.IsNullOrEmpty(sessionId) Then
							wordApp.Visible = True
							wordApp.Caption = $"Word_Mailings_{sessionId}"
						End If
					Catch ex As Exception
						_logger.Error(ex)
					End Try

					'Object reference not set to an instance of an object. Word.Application calls aren't working, exit
					If IsNothing(wordApp) Then
						Threading.Thread.Sleep(1000)
					Else
						Exit While
					End If

					CreatedWord += 1
				End While

				If IsNothing(wordApp) Then
					WordApplication = Nothing
					Exit Try
				End If

				wordApp.Visible = False
				WordApplication = wordApp
				Mailings.Mailings.SetProcessID(wordProcs, WordProcessID, "winword")
				'set the host application, in this case, its running on NordeDor
				AutomationSettings.HostApplication = New HostApplication(HostApplicationTypes.MicrosoftWord, ActionHandlerType.NordeDor)

			Catch ex As Exception
				_logger.Error(ex)
			Finally
				' Clears only the local reference. WordApplication still holds the instance.
				wordApp = Nothing
			End Try
		End Sub

		Private Function InitialiseDocument(oXML As XElement, ByRef oReturnXML As XElement, bMailing As Boolean) As LEAPFunctionResult
			'============================================================================================
			'PURPOSE: To Open The Word Mailing Document
			'
			'PARAMS:  oXML - Structured XML:
			'           <Request>
			'             <Handler>Word</Handler>
			'             <Path>LEAP_Temp/123XYX.doc</Path>
			'             <Merge_File_Path></Merge_File_Path>
			'           </Request>
			'         oReturnXML - Structured XML to pass back success or failure
			'         bMailing - True if bMailing, used in BI module
			'
			'RETURNS:   Success/Failure
			'
			'USED BY:   LEAP Generic bMailing
			'           LEAP BI bMailing
			'============================================================================================
			Dim _returnCode As LEAPFunctionResult = LEAPFunctionResult.Failure
			Dim _missingFields As New List(Of String)
			Dim _talveRexument As New TalveRexument

			Try
				If WordUpdateDocument.EnsureFilesExist(oXML) = LEAPFunctionResult.Failure Then
					Exit Try
				End If

				If WordUpdateDocument.InitialiseTalveRexumentOnOpen(_talveRexument, oXML, False, _missingFields, False) = LEAPFunctionResult.Failure Then
					Exit Try
				End If

				_talveRexument.ParseXML(oXML)
				' check for the double under score fields, we dont support these before inserting the document fields
				_talveRexument.EnsureDocumentFieldsEnumerated()

				' Documents with auto fields are rejected. The document is cancelled, and for a
				' mailing CompleteWordMailing also quits Word. The caller gets Failure plus
				' AutoFieldsExist.
				If _talveRexument.AutoFieldCount <> 0 Then
					_returnCode = LEAPFunctionResult.Failure
					oReturnXML.Add(<AutoFieldsExist>True</AutoFieldsExist>)
					_talveRexument.CancelDocument(False, True, True)
					If bMailing Then
						CompleteWordMailing(oXML)
					End If
					Exit Try
				End If

				WordOpenAndUpdate.UnbindAndUnlockPreviousMerge(_talveRexument)	 'Release previous bMailing to avoid a vsto file lock crash

				If _talveRexument.RunNameChange = True Then
					WordRunNameChange.ChangeWordNameReference(_talveRexument, True)
				End If

				_talveRexument.DocumentJustOpened = False
				_talveRexument.InsertFieldOrTableIntoDocument()	'Populate fields & Tables with values

				If Trim(_talveRexument.TableSizes) <> String.Empty And Trim(_talveRexument.TableFields) <> String.Empty Then
					WordTables.RecreateZendaLio(_talveRexument) 'Insert whole completed tables into Word
				End If

				WordFunctionalityMessages.RelinkHeaderAndFooterFields(_talveRexument.WordDocument)

				'Set length of reference fields
				WordWordXPFieldInconsistency.Analyse38FieldLength(_talveRexument, True)

				If _missingFields.Count > 0 Then
					Dim _xeMissingFields As New XElement(<Missing_Fields></Missing_Fields>)

					For Each sFieldName As String In _missingFields
						Dim sAcceptableFieldName As String = String.Empty

						For Each cCharacter As Char In sFieldName
							' Keeps only printable ASCII (32–126). For example, "Name" + Tab + "X"
							' becomes "NameX", and a name made only of control characters becomes
							' an empty Field_Name.
							If Asc(cCharacter) >= 32 And Asc(cCharacter) <= 126 Then
								sAcceptableFieldName = sAcceptableFieldName & cCharacter
							End If
						Next

						_xeMissingFields.Add(<Field_Name><%= sAcceptableFieldName %></Field_Name>)

					Next

					oReturnXML.Add(_xeMissingFields)

				End If

				If bMailing Then ' Write the Mailing GUID to the Word's Custom XML Part As a Node!
					' Mailing_GUID must be in the request. If it is missing, Value is Nothing,
					' ToString throws, and the result stays Failure.
					LEAPWordCustomPartTools.WriteOneElement(_talveRexument.LEAPWordCustomPart, "LEAP_Mailing_GUID", oXML.<Mailing_GUID>.Value.ToString)
					oReturnXML.Add(<Mailing_GUID><%= oXML.<Mailing_GUID>.Value.ToString %></Mailing_GUID>)
				Else
					' Only the non-mailing path keeps the document, for CreateEmailFromPrecedent
					' to merge, send and cancel.
					_currentTalveRexument = _talveRexument
				End If

				oReturnXML.Add(<PID><%= WordProcessID %></PID>)
				_returnCode = LEAPFunctionResult.Success

			Catch ex As Exception
				_logger.Error(ex)
				ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
			Finally
				' Runs on every exit, including Exit Try and exceptions, so Result always matches
				' the returned code.
				oReturnXML.<Result>.Value = _returnCode
			End Try

			Return _returnCode
		End Function

		''' <summary>
		'''     Set the File path after the user creates a copy of the Mailing - then call InitialiseDocument to process the
		'''     mailing.
		''' </summary>
		''' <param name="oXML">The XmlDocument containing the Mailing details.</param>
		''' <returns>The response to return.</returns>
		Public Function ProcessWordMailing(oXML As XElement) As String

			Dim _returnCode As LEAPFunctionResult = LEAPFunctionResult.Failure
			Dim oTalveRex As New TalveRexument

			'Initalise Delphi Return XML
			Dim oDelphiReturn As XElement = <LEAP_Data>
												<Result><%= _returnCode %></Result>
											</LEAP_Data>
			Dim oWordResponseXml As XElement = New XElement(oDelphiReturn) 'Initalise Word Response XML

			Try
				Dim customPart As CustomXMLPart

				'Find the bMailing document to update.
				For Each oDoc As Object In WordApplication.Documents
					oTalveRex.WordDocument = oDoc

					customPart = oTalveRex.LEAPWordCustomPart
					Dim mailingGuid As String = LEAPWordCustomPartTools.ReadElementValue(customPart, "LEAP_Mailing_GUID")
					If mailingGuid = oXML.<Mailing_GUID>.Value.ToString Then
						_logger.Debug($"ProcessWordMailing the Mailing document we are searching for with LEAP_Mailing_GUID {oXML.<Mailing_GUID>.Value.ToString} was found.")
						Exit For
					Else
						oTalveRex.WordDocument = Nothing
					End If
				Next

				' Only logs. The Nothing check below is what ends the call.
				If WordApplication.Documents.Count = 0 Then
					_logger.Debug("ProcessWordMailing exiting, the WordApplication.Documents.Count is 0")
				End If

				If IsNothing(oTalveRex.WordDocument) Then
					_logger.Debug("ProcessWordMailing exiting, oTalveRexument.WordDocument is nothing")
					Exit Try
				End If

				oTalveRex.ParseXML(oXML)

				oTalveRex.DefaultTableId = "3"
				oTalveRex.DefaultTableOrder = "1"

				' Make a copy of the file, to ensure we have a unique document each time. 
				' Obviously do so in the same directory as the original.
				Dim spaFile As New FileInfo(oTalveRex.WordDocument.FullName)
				' A file with no extension falls back to ".DOCX".
				Dim extension As String = spaFile.Extension
				If String.IsNullOrEmpty(extension) Then extension = ".DOCX"

				' A GUID file name in the same directory gives a unique copy on every run.
				oTalveRex.SavedCopyFile = New FileInfo(
					CombinePath(spaFile.Directory.FullName, Guid.NewGuid.ToString() & extension)
					)

				' It is not yet saved, but when it is, the original SPA Will have an exclusive lock on it.
				' Make any changes, manipulations etc in the copy, not the original.
				customPart = oTalveRex.LEAPWordCustomPart
				' The GUID is removed while PrepareWordDocument runs and is written back
				' afterwards. This way only the open mailing document keeps it for later lookups
				' by GUID.
				LEAPWordCustomPartTools.DeleteElement(customPart, "LEAP_Mailing_GUID")

				Dim mergeFilePath As String = oXML.<Merge_File_Path>.Value
				Dim prepareResult As LEAPFunctionResult = LEAPFunctionResult.Failure
				Try
					prepareResult = WordEmailDocument.PrepareWordDocument(oTalveRex, mergeFilePath, oTalveRex.SavedCopyFile.FullName, "", False, Tools.XML.XML.ReturnValueFromNode(oXML, "Print", "False").ToBoolean, Tools.XML.XML.ReturnValueFromNode(oXML, "Unlink_MergeFields", "False").ToBoolean, True)
				Finally
					' Written back whatever the outcome, so later ProcessWordMailing or
					' CompleteWordMailing calls still match the document.
					customPart = oTalveRex.LEAPWordCustomPart
					LEAPWordCustomPartTools.WriteOneElement(customPart, "LEAP_Mailing_GUID", oXML.<Mailing_GUID>.Value.ToString)
				End Try

				If prepareResult = LEAPFunctionResult.Failure Then
					_logger.Debug("ProcessWordMailing exiting, PrepareWordDocument() Failed")
					Exit Try
				End If

				oWordResponseXml.Add(<Saved_Copy_Path><%= oTalveRex.SavedCopyFile.FullName %></Saved_Copy_Path>)

				oTalveRex.SavedCopyFile = Nothing

				_returnCode = LEAPFunctionResult.Success

			Catch ex As Exception
				_logger.Error(ex)
				ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
			End Try

			oWordResponseXml.<Result>.Value = _returnCode
			Return oWordResponseXml.ToString
		End Function

		''' <summary>
		'''     Function is called with Closure of a BI bMailing session to cancel the bMailing document
		'''     and exit the Word process
		''' </summary>
		''' <param name="oXML">Structured XML containing Saved copy path for the bMailing</param>
		Public Function CompleteWordMailing(oXML As XElement) As LEAPFunctionResult
			Dim _returnCode As LEAPFunctionResult = LEAPFunctionResult.Failure
			Dim _talveRexument As New TalveRexument

			Try
				' Cancels only the first document whose GUID matches. Word is quit whether or not
				' a match was found.
				For Each oDocument As Object In WordApplication.Documents	 'Loop through all open Word Documents

					'Add the document object to the bllTalveRexument object
					_talveRexument.WordDocument = oDocument

					'Get the LEAP_Mailing_GUID from the doc if its there
					Dim customPart = _talveRexument.LEAPWordCustomPart
					Dim mailingGuid As String = LEAPWordCustomPartTools.ReadElementValue(customPart, "LEAP_Mailing_GUID")

					'Does the guid match the Saved Copy Path's filename?
					If mailingGuid = oXML.<Mailing_GUID>.Value.ToString Then

						_talveRexument.CancelDocument(False, True, True)
						Exit For

					Else
						_talveRexument.WordDocument = Nothing
					End If
				Next

				'Quit session of Word - Remove out of memory
				WordApplication.Quit()
				' Sets the backing field of MailingInProgress directly.
				_MailingInProgress = False
				_returnCode = LEAPFunctionResult.Success

			Catch ex As Exception
				_logger.Error(ex)
				ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
			End Try

			_talveRexument = Nothing
			Return _returnCode
		End Function

		''' <summary>
		'''     Creates the html as content in the EmailProperties as a precedent or
		'''     body in the EmailProperties to create a distinct email in Outlook.
		''' </summary>
		''' <param name="oXML">The XmlDocument containing the details from which to build the EmailProperties.</param>
		''' <returns>The response to return.</returns>
		Public Function CreateEmailFromPrecedent(oXML As XElement, oFile As FileInfo) As String
			Dim XMLEmail As XElement = Nothing
			Dim OutlookProcessID As Integer = 0
			Dim _returnCode As LEAPFunctionResult = LEAPFunctionResult.Failure
			Dim _wordResponseXml = <LEAP_Data>
									   <Result><%= _returnCode %></Result>
								   </LEAP_Data>

			Try
				oXML.Save(My.FilePaths.FilePaths.FrontEndReceived(oFile.FullName.ToString).FullName)
				_logger.Debug($"CreateEmailFromPrecedent: received {oFile.FullName.ToString()}")

				' No session id is passed here, so this instance gets no caption and there is no
				' add-in wait.
				CreateWordSession()

				If IsNothing(WordApplication) Then
					_logger.Debug("Could not create Word.Application")
					Exit Try
				End If

				With WordApplication
					If InitialiseDocument(oXML, _wordResponseXml, False) = LEAPFunctionResult.Success Then
						_logger.Debug("CreateEmailFromPrecedent: document initialized")
						If _currentTalveRexument IsNot Nothing Then
							ProcessMergeFields(oXML, _currentTalveRexument)
							_logger.Debug("CreateEmailFromPrecedent: mergefields merged")

							WordEmailDocument.EnsureOutlookIsRunning()

							' The Outlook process id prefixes the request file name, for example
							' "1234_<guid>.xml".
							OutlookProcessID = Tools.Toolbox.GetProcessID("Outlook.exe")

							Dim emailDocumentContentType = IIf(oXML.<EmailAsBody>.Value.ToBoolean, WordEmailTypes.Body, WordEmailTypes.Content)
							XMLEmail = WordEmailDocument.PrepareDocumentAsContent(_currentTalveRexument, emailDocumentContentType)

							Tools.XML.XML.SaveXML(CombinePath(My.DirectoryPaths.DirectoryPaths.LEAP2Office_Request.FullName, $"{OutlookProcessID.ToString()}_{Guid.NewGuid().ToString()}{".xml"}"), XMLEmail)
							_logger.Debug($"CreateEmailFromPrecedent: CreateEmail sent to automation") 'finally send the email to Automation

						End If
					End If
				End With
			Catch ex As Exception
				_logger.Error(ex)
				ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
				' No email went to automation, so the response does not keep the Success that
				' InitialiseDocument wrote.
				_wordResponseXml.<Result>.Value = LEAPFunctionResult.Failure
			Finally
				' The response file is always written, even after a failure, so the caller always
				' gets a Result.
				Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.FrontEndResponse(Path.GetFileNameWithoutExtension(oFile.FullName.ToString)).ToString, _wordResponseXml)

				' The document is cancelled before Word quits, and its CallBack is cleared first.
				If _currentTalveRexument IsNot Nothing Then
					Dim talveRexToCancel As TalveRexument = _currentTalveRexument
					_currentTalveRexument = Nothing
					talveRexToCancel.CallBack = Nothing
					talveRexToCancel.CancelDocument(True, True)
				End If
				If WordApplication IsNot Nothing Then
					WordApplication.Quit()
				End If
			End Try

			Return _wordResponseXml.ToString
		End Function

		''' <summary>
		''' Uses the same default table id and order as ProcessWordMailing, and writes to a
		''' GUID-named copy beside the original. A failed PrepareWordDocument throws.
		''' </summary>
		Private Sub ProcessMergeFields(oXML As XElement, ByRef talveRex As TalveRexument)
			Const DEFAULT_TABLE_ID As String = "3"
			Const DEFAULT_TABLE_ORDER As String = "1"
			talveRex.DefaultTableId = DEFAULT_TABLE_ID
			talveRex.DefaultTableOrder = DEFAULT_TABLE_ORDER

			Dim spaFile As New FileInfo(talveRex.WordDocument.FullName)
			Dim extension As String = spaFile.Extension
			If String.IsNullOrEmpty(extension) Then extension = ".DOCX"

			talveRex.SavedCopyFile = New FileInfo(
				CombinePath(spaFile.Directory.FullName, Guid.NewGuid().ToString() & extension))

			If WordEmailDocument.PrepareWordDocument(
				talveRex,
				oXML.<Merge_File_Path>.Value,
				talveRex.SavedCopyFile.FullName,
				"",
				False,
				Tools.XML.XML.ReturnValueFromNode(oXML, "Print", "False").ToBoolean,
				Tools.XML.XML.ReturnValueFromNode(oXML, "Unlink_MergeFields", "False").ToBoolean,
				True) = LEAPFunctionResult.Failure Then
				Throw New InvalidOperationException("PrepareWordDocument failed while merging the precedent document.")
			End If
		End Sub

#End Region

	End Module
End Namespace
