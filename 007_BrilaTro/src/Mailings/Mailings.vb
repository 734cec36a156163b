' Coordinates an Office instance that was started for a mail merge.
' WriteIntaliseMailingInstanceXML writes a marker file to disk.
' ApplicationInstanceInitialisedByMailings treats that file as a signal only if it was written
' within a short window of seconds. On the first positive check it calls SetApplicationTimeout,
' which reads the file's Timeout value and calls CreateNewMailingTimer, and that in turn wires
' HandleMailingsTimeout to quit a hidden Word or Excel instance. The marker file, TimeOutInMinutes
' and MailingApplicationTimeOut are the shared state. SetProcessID is separate: it finds a newly
' started process by excluding the ones from an earlier snapshot.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.OfficeApplications

Namespace Mailings
Public Module Mailings
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("Mailings")
#Region "Variables"
    ''' <summary>
    ''' This stays Nothing until the first positive check. Once set, it acts as the guard that stops
    ''' the timer from being created again.
    ''' </summary>
    Friend Property MailingApplicationTimeOut As TimeOut = Nothing
    ''' <summary>
    ''' The default is 10 minutes, replaced only by a non-empty, non-zero Timeout value read from
    ''' the marker file.
    ''' </summary>
    Public Property TimeOutInMinutes As Integer = 10
#End Region

#Region "Functions"
    ''' <summary>
    ''' The old file is deleted before the new one is saved, so the file's LastWriteTime reflects
    ''' this call. The age check in ApplicationInstanceInitialisedByMailings depends on that.
    ''' </summary>
    Public Sub WriteIntaliseMailingInstanceXML(ByVal oRequestXML As XElement)
        'Initialise the variables used
        Dim oRootNode As XElement = <BrilaTro_Mailing></BrilaTro_Mailing>
        ' This makes a copy of the literal element, and the optional Timeout element is then added
        ' to the copy. The Timeout is copied only when the request contains exactly one such
        ' child.
        Dim oRootElement As New XElement(oRootNode)

        Try

            'Check if the file exists - if so delete it
            If My.FilePaths.FilePaths.MailingsXML.Exists Then Call My.FilePaths.FilePaths.MailingsXML.Delete()

            'Read the request XML
            If oRequestXML.<Timeout>.Count = 1 Then oRootElement.Add(<Timeout><%= oRequestXML.<Timeout>.Value %></Timeout>)

            'Write the XML to disk
            Call Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.MailingsXML.FullName, oRootElement)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Returns True only if the mailings directory and file both exist and the file is no older
    ''' than the wait window. For example, with a 15-second window, a file written 10 seconds ago
    ''' gives True, and one written 20 seconds ago gives False.
    ''' </summary>
    Public Function ApplicationInstanceInitialisedByMailings() As Boolean
        Dim maxWaitTime As Integer = 15
        ApplicationInstanceInitialisedByMailings = False

        Try
            If Not My.DirectoryPaths.DirectoryPaths.Mailings.Exists Then
                _logger.Debug($"ApplicationInstanceInitialisedByMailings {My.DirectoryPaths.DirectoryPaths.Mailings.ToString()} Exists = False - exiting")
                Exit Try
            End If

            If Not My.FilePaths.FilePaths.MailingsXML.Exists Then
                _logger.Debug($"ApplicationInstanceInitialisedByMailings {My.FilePaths.FilePaths.MailingsXML.ToString()} exists = false - exiting")
                Exit Try
            End If

            ' A WaitForMailings setting of zero counts as unset, so the 15-second default stays.
            If Not IsNothing(My.AutomationSettings.WaitForMailings) AndAlso Not My.AutomationSettings.WaitForMailings = 0 Then
                maxWaitTime = My.AutomationSettings.WaitForMailings
            End If

            Dim currentDateTime As DateTime = DateTime.Now
            _logger.Debug($"current time: {currentDateTime.ToString()}")
            _logger.Debug($"mailings xml last write time: {My.FilePaths.FilePaths.MailingsXML.LastWriteTime}")
            _logger.Debug($"time difference: {currentDateTime.Subtract(My.FilePaths.FilePaths.MailingsXML.LastWriteTime).TotalSeconds}, max wait time set to : {maxWaitTime}")

            If currentDateTime.Subtract(My.FilePaths.FilePaths.MailingsXML.LastWriteTime).TotalSeconds > maxWaitTime Then
                _logger.Debug($"ApplicationInstanceInitialisedByMailings MailingsXml is older than {maxWaitTime} seconds - exiting.")
                Exit Try
            End If

            ' The result is set before the guard below, so later calls still return True but do
            ' not create a second timer.
            ApplicationInstanceInitialisedByMailings = True

            'Ensure the required variables are instantiated only once
            If Not IsNothing(MailingApplicationTimeOut) Then Exit Try

            ' Errors inside SetApplicationTimeout are handled there, so the result stays True even
            ' if the timer could not be created.
            SetApplicationTimeout()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        _logger.Debug($"ApplicationInstanceInitialisedByMailings: {ApplicationInstanceInitialisedByMailings}")

    End Function
    ''' <summary>
    ''' Returns the first process with this name whose Id is not in oldProcesses. For example, old
    ''' ids {100, 200} and current ids {100, 200, 300} give 300. If no new process is found,
    ''' processID keeps the value the caller passed in.
    ''' </summary>
    Public Sub SetProcessID(ByVal oldProcesses() As Process, ByRef processID As Integer, ByVal processName As String)
        Try
            ' An empty snapshot means there is nothing to exclude, so the lookup is left to
            ' Tools.Toolbox.GetProcessID. A Nothing array throws here and is reported by the
            ' Catch.
            If oldProcesses.Count = 0 Then
                'There are no intial applications running - proceed normally - we won't have to kill them
                processID = Tools.Toolbox.GetProcessID(processName)
                Exit Sub
            End If

            Dim theseProcesses() As Process = System.Diagnostics.Process.GetProcessesByName(processName)
            For Each oThisProcess As Process In theseProcesses
                'Check if the process is already known to the oldProcesses
                If oldProcesses.Where(Function(oRecord) oRecord.Id = oThisProcess.Id).FirstOrDefault Is Nothing Then
                    'Do this only if not assigned
                    processID = oThisProcess.Id
                    Exit For
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' A Timeout such as "30" sets 30 minutes. A missing or empty element leaves the value at 10,
    ''' because a Nothing string equals String.Empty in VB. A non-numeric value throws during the
    ''' comparison with 0, and then no timer is created.
    ''' </summary>
    Friend Sub SetApplicationTimeout()
        Dim requestXML As XElement = Nothing
        Try

            'Set the timeout value
            If Tools.XML.XML.LoadXMLFile(requestXML, My.FilePaths.FilePaths.MailingsXML.FullName, False, 5, True) = LEAPFunctionResult.Success AndAlso requestXML.<Timeout>.Value <> String.Empty AndAlso requestXML.<Timeout>.Value <> 0 Then
                TimeOutInMinutes = requestXML.<Timeout>.Value
            End If


            _logger.Debug($"Initalising Mailing Application Time Out ({TimeOutInMinutes} minutes)")
            ' The timer is built only after TimeOutInMinutes is final, because
            ' CreateNewMailingTimer reads it.
            CreateNewMailingTimer()

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Exit Sub
        End Try


    End Sub
    ''' <summary>
    ''' Word is checked first. If a Word application object exists, Excel is not considered at all.
    ''' Only a hidden instance is quit, and one the user can see is left running. The 0 passed to
    ''' Word's Quit means do not save changes.
    ''' </summary>
    Friend Sub HandleMailingsTimeout()
        Try
            _logger.Debug("Mailing has timed out.")
            If Not IsNothing(Word.Word.WordApplication) Then
                _logger.Debug("Word Visible: " & Word.Word.WordApplication.Visible.ToString())
                If Word.Word.WordApplication.Visible = False Then
                    ' Terminate the instance of word
                    Word.Word.WordApplication.Quit(0)
                End If
            ElseIf Not IsNothing(Excel.Excel.ExcelApplication) Then
                _logger.Debug("Excel Visible: " & Excel.Excel.ExcelApplication.Visible.ToString())
                If Excel.Excel.ExcelApplication.Visible = False Then
                    ' Terminate the instance of excel
                    Excel.Excel.ExcelApplication.Quit()
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Builds a TimeOut of TimeOutInMinutes minutes with zero hours and seconds. TimeSpan
    ''' normalises large values, so 90 minutes becomes 1 hour 30 minutes. It then subscribes
    ''' HandleMailingsTimeout to that object's TimedOut event.
    ''' </summary>
    Public Sub CreateNewMailingTimer()
        Try

            MailingApplicationTimeOut = New TimeOut(New System.TimeSpan(0, TimeOutInMinutes, 0))
            AddHandler MailingApplicationTimeOut.TimedOut, AddressOf HandleMailingsTimeout

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Exit Sub
        End Try

    End Sub
#End Region
End Module
End Namespace
