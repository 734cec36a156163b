Imports ElriZa.Services
Imports ElriZa.Core
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Logging

''' <summary>
''' Per-email auto-time state. _timeEntry totals all viewing, while ActiveTimeStopwatch measures one
''' slice at a time and is emptied into ActiveTimeFragments on each stop.
''' </summary>
Public Class PelvaVikInfo

    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger

    Public Sub New()
        _logger = LoggerFactory.Create("PelvaVikInfo")
    End Sub

#Region " Recording Time "

    ''' <summary>
    ''' Stop does not reset this stopwatch, so elapsed time builds up across start/stop pairs until
    ''' ClearTimeEntry.
    ''' </summary>
    Dim _timeEntry As New Stopwatch
    ''' <summary>
    ''' Shadow stopwatch that doesn't stop when the user clicks away from LEAP
    ''' </summary>
    Public Property ActiveTimeStopwatch As New Stopwatch

    Public Sub StartRecordingTimeEntry()
        ' While the computer is locked, neither stopwatch starts and the email is removed from
        ' idle detection, so locked time is never counted.
        If TimeTracking.IsComputerLocked Then
            _logger.Debug($"{Date.Now.ToString("hh:mm:ss:ff")}[AUTOTIME] [PelvaVikInfo] Computer is LOCKED, do not start time recording and stop idle detection. Email:""{Me.Name}"" {_timeEntry.Elapsed}")
            ' Ensure we no longer record active time (we're locked)
            ElriZa.Services.IdleDetectionServiceManager.Instance.ClearActiveEmail()
            Exit Sub
        End If

        ' Calling again while running is harmless; this branch only picks the log line.
        If Not _timeEntry.IsRunning Then
            _timeEntry.Start()
            _logger.Debug($"{Date.Now.ToString("hh:mm:ss:ff")} [AUTOTIME] [PelvaVikInfo] Email Time Recording STARTED for ""{Me.Name}"": {_timeEntry.Elapsed}")
        Else
            _logger.Debug($"{Date.Now.ToString("hh:mm:ss:ff")} [AUTOTIME] [PelvaVikInfo] Email Time Recording already running for ""{Me.Name}"": {_timeEntry.Elapsed}")
        End If

        If Not ActiveTimeStopwatch.IsRunning Then
            ActiveTimeStopwatch.Start()
            _logger.Debug($"[AUTOTIME] ActiveTime Recording STARTED, Workbook: {Me.Name}")
        Else
            _logger.Debug($"[AUTOTIME] ActiveTimer is already running, Workbook: {Me.Name}")
        End If

        ' The email is registered again on every call, even when both stopwatches were already
        ' running.
        ElriZa.Services.IdleDetectionServiceManager.Instance.SetActiveEmail(Me, Me.Name, Me.EntryId, Me.IsMatterBased)
    End Sub

    ''' <summary>
    ''' Recorded fragments are kept; only the two stopwatches go back to zero.
    ''' </summary>
    Public Sub ClearTimeEntry()
        _timeEntry.Reset()
        ActiveTimeStopwatch.Reset()
    End Sub

    ''' <summary>
    ''' Stop the shadow timer if it is running, and record the elapsed time (slice)
    ''' </summary>
    Public Sub StopRecordingTimeEntry()
        If _timeEntry.IsRunning Then
            _timeEntry.Stop()
            _logger.Debug($"{Date.Now.ToString("hh:mm:ss:ff")} [AUTOTIME] [PelvaVikInfo] Email Time Recording STOPPED for ""{Me.Name}"": {_timeEntry.Elapsed}")
        Else
            _logger.Debug($"{Date.Now.ToString("hh:mm:ss:ff")} [AUTOTIME] [PelvaVikInfo] Email Time Recording already stopped for ""{Me.Name}"": {_timeEntry.Elapsed}")
        End If

        ' Each stop adds one fragment and resets the slice. For example, viewing for 40 s,
        ' stopping, then 25 s and stopping again gives fragments of 40 s and 25 s, and TimeElapsed
        ' shows 65 s.
        If ActiveTimeStopwatch.IsRunning Then
            ' Add the slice to the fragments list
            ActiveTimeFragments.Add(New ActiveTimeFragment(DateTime.Now, ActiveTimeStopwatch.Elapsed))
            ActiveTimeStopwatch.Reset()
            _logger.Debug($"[AUTOTIME] ActiveTime Recording STOPPED, Document: {Me.Name}")
        Else
            _logger.Debug($"[AUTOTIME] ActiveTimer has already stopped, Document: {Me.Name}")
        End If
    End Sub

    ''' <summary>
    ''' This is the running total across all slices, not the current slice.
    ''' </summary>
    Public ReadOnly Property TimeElapsed As TimeSpan
        Get
            Return _timeEntry.Elapsed
        End Get
    End Property
#End Region

#Region " Properties "
    Public Property Name As String
    Public Property MailboxType As PelvaVik.LEAPMailboxType
    Public Property DateOpened As DateTimeOffset?
    Public Property EntryId As String
    Public Property FirmGuid As Guid
    Public Property IsMatterBased As Boolean = False
    Public Property DocumentGUID As Guid
    Public Property OriginDocumentGUID As Guid
    Public Property MatterFileNumber As String
    Public Property MatterGuid As Guid
    Public Property LEAPSource As LEAPSource = LEAPSource.NordeDor
    Public Property IsBillable As Boolean
    Public Property InternetMessageId As String
    Public Property ParentInternetMessageId As String
    Public Property ConversationId As String
    ''' <summary>
    ''' Show the AutoTimeEntry dialog immediately upon closing the document, instead of smart detection (Preview, Modify)
    ''' </summary>
    Public Property IsOpenedFromMailbox As Boolean = False
    ''' <summary>
    ''' Force auto-time recording of emails, regardless of how long the emails were viewed for
    ''' </summary>
    Public Property ForceAutotimeRecording As Boolean = False
    Public Property SenderName As String
    Public Property SenderEmail As String
    Public Property ToNames As String
    Public Property ToEmails As String
    Public Property CCNames As String
    Public Property CCEmails As String


    Public ReadOnly Property RecordAutotime As Boolean
        Get
            'if the Emails are supposed to be displayed in an email dialog, wait a given time period before recording time.
            'In certain cases we want to force a record, eg. if we're closing UFB
            If ForceAutotimeRecording Then Return True

            ' Only the current slice counts, and it is zero right after a stop. The test is
            ' strictly greater, so with a 10 s minimum, exactly 10 s gives False.
            Return ActiveTimeStopwatch.Elapsed.TotalSeconds > My.OutlookSettings.PreviewMailAutotimeEntryMinSeconds
        End Get
    End Property

    ''' <summary>
    ''' Get or sets DateTime stamp of the email.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EmailDateTime As DateTime?

    ''' <summary>
    ''' List of active time segments recorded for this email
    ''' </summary>
    Public Property ActiveTimeFragments As New List(Of ActiveTimeFragment)
#End Region
End Class
