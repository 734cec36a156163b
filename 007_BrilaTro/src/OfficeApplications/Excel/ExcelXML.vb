' Builds the LEAP_Data XML messages that describe actions on an Excel workbook: cancel, check
' fields, delete, insert field, print, replace references, save, update, new time entry and open
' matter. Every builder starts from GetStandardXML, which fills a shared header from the
' LEAPWorkbook and adds Billable, ActionType and CallBack elements depending on the action. Each
' public function then appends its own child elements. Nine functions return the element to the
' caller, and eight of those rewrap failures in BrilaTroException. GetInsertFieldXML and the two
' Send methods log and show errors instead, and the Send methods write the XML to the automation
' output file rather than returning it.
Imports BrilaTro.Public
Imports BrilaTro.Tools
Imports ElriZa.Services.Logging
Imports ElriZa.Services
Imports ElriZa.Services.Utils
Imports System.Xml.Linq

Namespace OfficeApplications.Excel
Public Module ExcelXML

    ''' <summary>
    ''' Shared by the module and used only by the three methods that log and display errors instead
    ''' of rethrowing.
    ''' </summary>
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("ExcelXML")

#Region "Overriden Functions for Excel"

    Public Function GetCancelWorkbookXML(oLEAPWorkbook As LEAPWorkbook) As XElement
        Dim oBaseXML As XElement = Nothing

        Try
            ' Exit Function skips the Return below, so a null workbook yields Nothing rather than
            ' an empty header.
            If IsNothing(oLEAPWorkbook) Then Exit Function

            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.CancelDocumentTC)

            ' Without an open date no activity or fragment data is added, and only the header with
            ' its cancel extras is sent.
            If oLEAPWorkbook.DateOpened.HasValue Then

                Dim aot As AutoTimeOverrides = oLEAPWorkbook.AdvancedActivityProperties
                ' With no overrides, elapsed time is the time before the workbook joined LEAP plus
                ' the time-entry stopwatch. For example, 30 s plus 90.6 s gives 120.6, which CInt
                ' rounds to 121.
                If aot Is Nothing Then
                    Dim TotalTimeSinceRTL As Double = oLEAPWorkbook.TimeElapsedBeforeAddedToLeap.TotalSeconds + oLEAPWorkbook.TimeEntry.Elapsed.TotalSeconds

                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Total time: {TotalTimeSinceRTL} s, Before Added To Leap:{oLEAPWorkbook.TimeElapsedBeforeAddedToLeap.TotalSeconds} s, TimeEntry: {oLEAPWorkbook.TimeEntry.Elapsed.TotalSeconds} s")

                    CommonXML.SetActivityXML(oBaseXML, oLEAPWorkbook.DateOpened.Value, Date.Now, CInt(TotalTimeSinceRTL))
                    CommonXML.SetActiveTimeFragmentsXML(oBaseXML, oLEAPWorkbook.DateOpened.Value, oLEAPWorkbook.ActiveTimeFragments, 0)
                Else
                    ' Override values replace the measured time. The activity takes whole seconds,
                    ' while the fragments call receives the same duration in milliseconds.
                    CommonXML.SetActivityXML(oBaseXML, oLEAPWorkbook.DateOpened.Value, Date.Now, CInt(aot.TimeElapsed.TotalSeconds))
                    CommonXML.SetActiveTimeFragmentsXML(oBaseXML, oLEAPWorkbook.DateOpened.Value, oLEAPWorkbook.ActiveTimeFragments, CInt(aot.TimeElapsed.TotalMilliseconds))
                    ' The staff id is only sent when overrides exist.
                    oBaseXML.Add(<TimeRecordingStaffId><%= aot.TimeRecordingStaffId %></TimeRecordingStaffId>)
                End If
            End If
        Catch ex As Exception
            ' Every failure is rewrapped as a BrilaTroException that keeps the original message.
            Throw New BrilaTroException(ex.Message, ex)
        Finally
        End Try
        Return oBaseXML
    End Function

    Public Function GetCheckNewFieldsXML(oLEAPWorkbook As LEAPWorkbook, oMissingFields As List(Of String)) As XElement
        Dim oBaseXML As XElement = Nothing

        Try
            If IsNothing(oLEAPWorkbook) Then Exit Function

            ' One Field_Name element is appended per entry, so an empty list sends just the
            ' header. A null list fails in the loop and surfaces as a BrilaTroException.
            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.CheckNewFields)

            For Each sField As String In oMissingFields
                oBaseXML.Add(<Field_Name><%= sField %></Field_Name>)
            Next

        Catch e As Exception
            Throw New BrilaTroException(e.Message, e)
        Finally
        End Try

        Return oBaseXML

    End Function

    Public Function GetDeleteDocumentXML(oLEAPWorkbook As LEAPWorkbook, sDeleteReason As String) As XElement
        Dim oBaseXML As XElement = Nothing

        Try
            If IsNothing(oLEAPWorkbook) Then Exit Function

            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.DeleteDocument)
            ' The reason is added unconditionally, unlike the save builders, which skip an empty
            ' ChangeReason.
            oBaseXML.Add(<Reason><%= sDeleteReason %></Reason>)


        Catch e As Exception
            Throw New BrilaTroException(e.Message, e)
        Finally
        End Try

        Return oBaseXML

    End Function

    ''' <summary>
    ''' Copies four children of the input into renamed elements: TableCode becomes File_Code and
    ''' TableOrder becomes File_Order. Errors are logged and shown rather than thrown. A failure
    ''' after the header exists returns the partly built element.
    ''' </summary>
    Public Function GetInsertFieldXML(oLEAPWorkbook As LEAPWorkbook, oInsertFieldXML As XElement) As XElement
        Dim oBaseXML As XElement = Nothing

        Try
            If IsNothing(oLEAPWorkbook) Then Exit Function

            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.InsertField)

            ' A missing source child gives a Value of Nothing, which produces an empty target
            ' element instead of an error.
            oBaseXML.Add(<Field_Code><%= oInsertFieldXML.<FieldCode>.Value %></Field_Code>)
            oBaseXML.Add(<Field_Format><%= oInsertFieldXML.<FieldFormat>.Value %></Field_Format>)
            oBaseXML.Add(<File_Code><%= oInsertFieldXML.<TableCode>.Value %></File_Code>)
            oBaseXML.Add(<File_Order><%= oInsertFieldXML.<TableOrder>.Value %></File_Order>)

            ' Only reached once all four fields are added, so a failure above leaves the changed
            ' flag untouched.
            oLEAPWorkbook.WorkSheetChanged = True

        Catch ex As Exception
            _logger.Error(ex, vbNullString)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oBaseXML

    End Function

    Public Function GetMultiplePrintXML(oLEAPWorkbook As LEAPWorkbook, oMultiplePrintXML As XElement) As XElement
        Dim oBaseXML As XElement = Nothing

        Try
            If IsNothing(oLEAPWorkbook) Then Exit Function

            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.MultiplePrint)
            ' Every child of the supplied element is appended. LINQ to XML copies elements that
            ' already have a parent, so the source is not modified.
            oBaseXML.Add(oMultiplePrintXML.Elements)

        Catch e As Exception
            Throw New BrilaTroException(e.Message, e)
        Finally
        End Try

        Return oBaseXML

    End Function

    Public Function GetReplaceReferencesXML(oLEAPWorkbook As LEAPWorkbook, oReplaceReferencesXML As XElement) As XElement
        Dim oBaseXML As XElement = Nothing

        Try
            If IsNothing(oLEAPWorkbook) Then Exit Function

            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.ReplaceReferences)
            oBaseXML.Add(oReplaceReferencesXML.Elements)

        Catch e As Exception
            Throw New BrilaTroException(e.Message, e)
        Finally
        End Try

        Return oBaseXML

    End Function

    Public Function GetSaveAndCloseWorkbookXML(oLEAPWorkbook As LEAPWorkbook) As XElement
        Dim oBaseXML As XElement = Nothing

        Try
            ' A null workbook returns Nothing because Return is bypassed.
            If IsNothing(oLEAPWorkbook) Then Exit Function

            'SAVE AND CLOSE
            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.SaveDocument)

            ' The reason is only sent when a change reason was recorded.
            If Not String.IsNullOrEmpty(oLEAPWorkbook.ChangeReason) Then
                oBaseXML.Add(<Reason><%= oLEAPWorkbook.ChangeReason %></Reason>)
            End If

        Catch e As Exception
            Throw New BrilaTroException(e.Message, e)
        Finally
        End Try

        Return oBaseXML

    End Function

    ''' <summary>
    ''' Save workbook without closing. Create a copy of the document after save and send the copy path in the XML
    ''' </summary>
    ''' <param name="oLEAPWorkbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSaveWorkbookWithoutClosingXML(oLEAPWorkbook As LEAPWorkbook, oCopy As IO.FileInfo) As XElement
        ' Defaults to a save, but imported workbooks are reported as an import. GetStandardXML
        ' only adds Billable for SaveDocument, so imported workbooks never carry it.
        Dim leapAction As ElriZaActions = ElriZaActions.SaveDocument
        Dim oBaseXML As XElement = Nothing

        Try
            If IsNothing(oLEAPWorkbook) Then Exit Function

            If oLEAPWorkbook.ImportedWorkbook Then leapAction = ElriZaActions.ImportDocument

            oBaseXML = GetStandardXML(oLEAPWorkbook, leapAction)
            ' The copy's full path tells the receiver where the saved copy is. A null oCopy throws
            ' and is rewrapped.
            oBaseXML.Add(<Saved_Copy_Path><%= oCopy.FullName %></Saved_Copy_Path>)
            If Not String.IsNullOrEmpty(oLEAPWorkbook.ChangeReason) Then
                oBaseXML.Add(<Reason><%= oLEAPWorkbook.ChangeReason %></Reason>)
            End If

        Catch e As Exception
            Throw New BrilaTroException(e.Message, e)
        Finally
        End Try

        Return oBaseXML

    End Function

    Public Function GetUpdateWorkbookRequestXML(oLEAPWorkbook As LEAPWorkbook) As XElement
        Dim oBaseXML As XElement = Nothing

        Try
            If IsNothing(oLEAPWorkbook) Then Exit Function

            ' The update request carries only the standard header and any callback.
            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.UpdateDocumentTC)
        Catch e As Exception
            Throw New BrilaTroException(e.Message, e)
        Finally
        End Try

        Return oBaseXML

    End Function

#End Region

    ''' <summary>
    ''' The workbook is not null-checked here. Callers that skip the check, such as the two Send
    ''' methods, fail with an exception that is rewrapped below.
    ''' </summary>
    Private Function GetStandardXML(oLEAPWorkbook As LEAPWorkbook, oAction As ElriZaActions) As XElement

        Dim oBaseXML As XElement = Nothing

        Try
            Dim oBaseParms As XElement = <LEAP_Data>
                                             <PID><%= My.AutomationSettings.HostApplication.Process.Id %></PID>
                                             <Action><%= Toolbox.ReturnEnumDescription(oAction) %></Action>
                                             <MatterId><%= oLEAPWorkbook.MatterGUID.ToString() %></MatterId>
                                             <FolderId><%= oLEAPWorkbook.FolderId %></FolderId>
                                             <Code_Document><%= oLEAPWorkbook.WorkbookGUID.ToString() %></Code_Document>
                                             <Current_Path><%= oLEAPWorkbook.ExcelWorkbook.FullName %></Current_Path>
                                             <Name><%= oLEAPWorkbook.Name %></Name>
                                         </LEAP_Data>

            'set the Base XML
            oBaseXML = New XElement(oBaseParms)

            If oAction = ElriZaActions.CancelDocumentTC Then
                ' Billable is only sent when AutoTime is on and the workbook is not a precedent.
                ' ActionType is always sent for cancels, as the integer value of the enum.
                If PublicInformation.AutoTimeEnabled AndAlso Not oLEAPWorkbook.IsPrecedent Then oBaseXML.Add(New XElement("Billable", oLEAPWorkbook.IsBillable.ToString()))
                oBaseXML.Add(New XElement("ActionType", CInt(oLEAPWorkbook.AutoTimeAction)))
            ElseIf oAction = ElriZaActions.SaveDocument Then
                ' Saves get the same Billable rule but no ActionType.
                If PublicInformation.AutoTimeEnabled AndAlso Not oLEAPWorkbook.IsPrecedent Then oBaseXML.Add(New XElement("Billable", oLEAPWorkbook.IsBillable.ToString()))
            End If

            'Callback is used for systems that require direct return info instead of using the event pipeline

            If Not IsNothing(oLEAPWorkbook.CallBack) Then
                ' The callback element is appended as it is, after any Billable or ActionType
                ' elements.
                oBaseXML.Add(oLEAPWorkbook.CallBack)
            End If

        Catch e As Exception
            Throw New BrilaTroException(e.Message, e)
        Finally
        End Try
        Return oBaseXML
    End Function


    ''' <summary>
    ''' updates automation file used for automating Office Programs with Lacewing data
    ''' </summary>
    ''' <param name="oLEAPWorkbook">Workbook that contain information passed back to Lacewing</param>
    ''' <remarks></remarks>
    Public Function SendSaveNewTimeEntryXML(oLEAPWorkbook As LEAPWorkbook) As LEAPFunctionResult
        ' Starts as Failure and becomes Success only after the file has been written, so any
        ' exception leaves Failure.
        Dim oFunctionrtn As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oBaseXML As XElement = Nothing

        Try
            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.SaveNewTimeEntry)

            ' Sends the raw fractional seconds, unlike the cancel path, which rounds to whole
            ' seconds.
            oBaseXML.Add(<Time_Entry><%= oLEAPWorkbook.TimeEntry.Elapsed.TotalSeconds %></Time_Entry>)

            ' Uses the same output file path as SendBringMatterToFrontRequest.
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oBaseXML)

            oFunctionrtn = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, vbNullString)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return oFunctionrtn

    End Function

    ''' <summary>
    ''' Writes a header-only OpenMatter message to the automation output file. No result is
    ''' returned, so callers cannot detect failure, which is only logged and shown.
    ''' </summary>
    Public Sub SendBringMatterToFrontRequest(oLEAPWorkbook As LEAPWorkbook)

        Dim oBaseXML As XElement = Nothing

        Try

            oBaseXML = GetStandardXML(oLEAPWorkbook, ElriZaActions.OpenMatter)

            'Save the file
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oBaseXML)

        Catch ex As Exception
            _logger.Error(ex, vbNullString)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

End Module
End Namespace
