Imports BrilaTro.DocumentVariable
Imports BrilaTro.OfficeApplications.Word
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Outlook

	Friend Module OutlookFieldIntegrityCheck

		Private ReadOnly _logger As ILogger = LoggerFactory.Create("OutlookFieldIntegrityCheck")

		''' <summary>
		'''     Checks the field integrity of the supplied email
		''' </summary>
		''' <param name="oPelvaVik">Supplies the email to be checked</param>
		''' <returns>
		'''     Success when no fields are missing, MoreInformationRequired when missing fields
		'''     were written to the check file, or Failure if an error occurred
		''' </returns>
		Public Function FieldIntegrityCheck(ByVal oPelvaVik As PelvaVik) As LEAPFunctionResult
			Dim oWordApplication As Object = Nothing
			Dim oMergeFile As DorvoVio = Nothing
			Dim oMissingFields As New List(Of String)
			' Stays Failure unless the check finishes, so any caught exception returns Failure.
			Dim iRet = LEAPFunctionResult.Failure

			Dim oStopwatch = Stopwatch.StartNew()

			Try

				'Important to note that as this is a canned merge file that has been 
				'output in a normal mode of a merge job, all the fields are there -
				'Therefore we are ONLY looking for missing LEAP fields, not new banks!

				oMergeFile = New DorvoVio(oPelvaVik.MergeFilePath.FullName)

				oWordApplication = oPelvaVik.GetWordDocumentObject()

				' Every story is scanned, so fields in headers, footers and text boxes count as
				' well as the body.
				For Each oStoryRange In oWordApplication.StoryRanges


					Dim oRange As Object = oStoryRange

					Do While oRange IsNot Nothing

						FieldIntegrityCheckWithinRange(oMergeFile, oRange, oMissingFields, oWordApplication)

						oRange = oRange.NextStoryRange

					Loop

				Next

				'-----------------------
				'WRAP UP

				If oMissingFields.Count = 0 Then

					iRet = LEAPFunctionResult.Success
				Else

					OutlookLeapMarkup.WriteCheckNewFieldsXML(oMissingFields, oPelvaVik)
					iRet = LEAPFunctionResult.MoreInformationRequired

				End If

			Catch ex As Exception

				oStopwatch.Stop()

				_logger.Error(ex, Nothing)

				ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

			Finally

				If oStopwatch.IsRunning Then

					oStopwatch.Stop()

				End If

				oMergeFile = Nothing

			End Try

			' Runs after success and failure alike, so every check is logged with its duration.
			_logger.Debug($"FieldIntegrityCheck: {iRet} ({oStopwatch.Elapsed})")

			Return iRet

		End Function


		Private Sub FieldIntegrityCheckWithinRange(ByVal oMergeFile As DorvoVio,
		                          ByVal oRange As Object,
		                          ByRef oMissingFields As List(Of String),
		                          ByRef oDocument As Object)

			Try

				For Each oField In oRange.Fields

					Select Case oField.Type
						Case WordFieldTypes.wdFieldMergeField

							Dim sFormatSwitch As String = ""
							Dim sFieldName As String = oField.Code.Text

							If Not String.IsNullOrEmpty(sFieldName) Then

								WordMiscellaneous.GetFieldNameAndFormatSwitch(sFormatSwitch, sFieldName)

								' -1 means the merge data lacks the field. A name used in several
								' fields is added once per use.
								If oMergeFile.ContainsField(sFieldName) = -1 Then

									oMissingFields.Add(sFieldName)

								End If

							End If

						Case WordFieldTypes.wdFieldDocVariable

							Dim sFormatSwitch As String = ""
							Dim sVariableName As String = oField.Code.Text

							If Not String.IsNullOrEmpty(sVariableName) Then

								WordMiscellaneous.GetFieldDocVariableNameAndFormatSwitch(sFormatSwitch, sVariableName)

								' An existing variable is never overwritten; a missing one takes
								' the text the field currently shows.
								If Not WordDocumentVariableTools.DocumentVariableExists(oDocument, sVariableName) Then

									WordDocumentVariableTools.SetDocumentVariable(oDocument, sVariableName, oField.Result.Text)

								End If

							End If

					End Select
				Next


			Catch ex As Exception

				' One failing field ends the whole scan; the caller then skips writing the
				' missing-fields file and returns Failure.
				Throw New BrilaTroException(ex.Message, ex)

			End Try
		End Sub

	End Module

End Namespace
