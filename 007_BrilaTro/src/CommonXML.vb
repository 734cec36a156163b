Imports Microsoft.Office.Interop
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Logging

''' <summary>
''' Builds the LEAP_Data XML elements used for automation actions and time recording.
''' </summary>
Public Module CommonXML

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("CommonXML")

    ''' <summary>Set Activity XML Noe</summary>
    ''' <param name="xElement">XElement Object</param>
    ''' <param name="dateTimeOpened">dateTimeOpened datetime</param>
    ''' <param name="dateTimeClosed">dateTimeClosed datetime</param>
    ''' <param name="elapsedSeconds">elapsedSeconds Integer</param>
    Public Sub SetActivityXML(xElement As XElement, dateTimeOpened As DateTime, dateTimeClosed As DateTime,
                              elapsedSeconds As Integer)

        ' The "u" format does not convert time zones, so both times are changed to UTC first. For
        ' example, 09:30 local at UTC+10 is written as 23:30 with a Z suffix.
        xElement.Add(New XElement("DateTimeOpened", dateTimeOpened.ToUniversalTime.ToString("u")))
        xElement.Add(New XElement("DateTimeClosed", dateTimeClosed.ToUniversalTime.ToString("u")))
        ' This holds whole seconds. SetActiveTimeFragmentsXML overwrites this node when it is
        ' called on the same element.
        xElement.Add(New XElement("TimeElapsed", elapsedSeconds))

    End Sub

    ''' <summary>Set Active Time Fragments and Active Time Elapsed Nodes (in Milliseconds)</summary>
    Public Sub SetActiveTimeFragmentsXML(xElement As XElement, dateTimeOpened As DateTime,
                                         activeTimeFragments As List(Of ActiveTimeFragment), activeTimeElapsedOverride As Integer)

        ' This is the sum of the fragment lengths in milliseconds.
        Dim ActiveTimeElapsed As Long = 0

        'Create XElement containing all time fragments
        Dim xTimeFragments = New XElement("ActiveTimeFragments")
        Dim fragmentNumber As Integer = 0
        'Iterate Active Time Fragments and add nodes to the xTimeFragments XElement
        For Each timeFragment In activeTimeFragments
            Dim startFragment As Long = 0
            Dim endFragment As Long = 0

            ' The first fragment always starts at 0, and its end is its stored duration, which
            ' already includes the inactive time.
            If fragmentNumber = 0 Then
                'For the first time fragment the start offset from when the task is began must be zero, 
                'but we need to factor in a duration for when the window was not active, which has been
                'precalculated in the Timing.vb module upon regain of focus, and is stored on the first
                'fragment's duration value
                endFragment = CLng(timeFragment.Duration.TotalMilliseconds)
            Else
                ' Offsets are milliseconds from dateTimeOpened. If the item opened at 10:00:00 and
                ' a fragment runs from 10:00:05 to 10:00:08, it gives Start 5000, End 8000 and
                ' Elapsed 3000.
                startFragment = CLng((timeFragment.StartTime - dateTimeOpened).TotalMilliseconds)
                endFragment = CLng((timeFragment.EndTime - dateTimeOpened).TotalMilliseconds)
            End If

            'Calculate duration of this one fragment
            Dim fragmentElapsed As Long = endFragment - startFragment

            'Increment total time fragments elapsed
            ActiveTimeElapsed += fragmentElapsed

            'Add start and end time Xml nodes
            xTimeFragments.Add(New XElement("ActiveTimeFragment",
                                            New XElement("Start", startFragment),
                                            New XElement("End", endFragment),
                                            New XElement("Elapsed", fragmentElapsed)))
            fragmentNumber += 1
        Next

        ' The Integer is tested as a Boolean. Any non-zero value, including a negative one,
        ' replaces the summed total, and zero keeps it.
        If activeTimeElapsedOverride Then
            'If a deliberate value has been passed for the override
            'Override the active time elapsed value (in the event operation is taking longer than four seconds)
            ActiveTimeElapsed = activeTimeElapsedOverride
        End If

        'Add Elapsed Fragments And Elapsed TIme Nodes
        'Add total elapsed time nodes
        xElement.Add(xTimeFragments)
        ' The same total is written to TimeElapsed below in whole seconds. SetElementValue
        ' replaces that node or adds it, and CLng rounds halves to even, so 2500 ms gives 2 and
        ' 3500 ms gives 4.
        xElement.Add(New XElement("ActiveTimeElapsed", ActiveTimeElapsed))

        'Change value of the <TimeElapsed> node to whole seconds
        xElement.SetElementValue("TimeElapsed", CLng(ActiveTimeElapsed / 1000))

    End Sub

    ''' <summary>Generate RecordAttachmentTime Automation XML File</summary>
    Public Sub SendRecordAttachmentTimeXML(billableAttachment As BillableAttachment, actionType As AutoTimeActionType)

        ' This is declared outside the Try block so the Finally block can reach it.
        Dim fXML As XElement = Nothing

        Try
            'Create Xml Parent Node and add relevant elements
            Dim dataXML = New XElement("LEAP_Data")
            dataXML.Add(New XElement("Action", "RecordAttachmentTime"))
            dataXML.Add(New XElement("EmailDocumentId", billableAttachment.EmailDocumentId))
            dataXML.Add(New XElement("AttachmentDocumentId", billableAttachment.AttachmentDocumentId))
            dataXML.Add(New XElement("Name", billableAttachment.FileName))
            dataXML.Add(New XElement("MatterId", billableAttachment.MatterId))
            dataXML.Add(New XElement("Current_Path", billableAttachment.FilePath))
            ' The enum is written as its number, so renumbering AutoTimeActionType changes the
            ' output.
            dataXML.Add(New XElement("ActionType", CInt(actionType)))
            dataXML.Add(New XElement("Billable", "true"))

            'Copy the dataXML xml element
            fXML = New XElement(dataXML)

            'Populate Date Time Opened And Date Time Closed
            Dim dateTimeClosed = System.DateTime.Now
            'Calculate the number of seconds elapsed, which will be written to the <TimeElapsed> node
            Dim elapsedSeconds As Integer = CInt(DateDiff(DateInterval.Second, billableAttachment.DateTimeOpen.LocalDateTime, dateTimeClosed))

            'Add Activity Nodes
            SetActivityXML(fXML, billableAttachment.DateTimeOpen.LocalDateTime, dateTimeClosed, elapsedSeconds)

            'Save XML file
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, fXML)

        Catch ex As Exception
            _logger.Error(ex)
            ' The exception is wrapped and rethrown so callers see the failure.
            ' SendXMLIfBillableAttachment then keeps the attachment listed.
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            'Release Memory
            fXML = Nothing
        End Try
    End Sub

    ''' <summary>Generate The LEAP_Data Automation XML Nodes</summary>
    Public Function LeapDataXML(action As ElriZaActions, documentGUID As Guid, matterGuid As Guid, path As String, name As String, folderId As String) As XElement

        'Create Xml Parent Node and add relevant elements
        Dim dataXML = New XElement("LEAP_Data")
        dataXML.Add(New XElement("PID", My.AutomationSettings.HostApplication.Process.Id))
        ' Unlike ActionType in the attachment XML, the action is written as its description text.
        dataXML.Add(New XElement("Action", Tools.Toolbox.ReturnEnumDescription(action)))
        dataXML.Add(New XElement("Code_Document", documentGUID))
        dataXML.Add(New XElement("Current_Path", path))
        dataXML.Add(New XElement("Name", name))
        dataXML.Add(New XElement("MatterId", matterGuid))
        dataXML.Add(New XElement("FolderId", folderId))

        Return New XElement(dataXML)

    End Function

End Module
