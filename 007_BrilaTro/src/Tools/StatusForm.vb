Imports System.Threading
Imports ElriZa.Services.Logging

Namespace Tools.StatusForm

    ''' <summary>
    ''' The progress window (fStatus) shown while a long action runs. Messages stack: AddMessage puts
    ''' one on top, RemoveLastMessage takes it off and shows the one below, and the window closes when
    ''' none is left. The window runs on its own thread, so any thread can show, update or close it.
    ''' </summary>
    Public Module StatusForm

        Public Event StatusFormMessageUpdated()
        Public Event StatusFormClose()

        Private ReadOnly _messages As New List(Of String)
        Private ReadOnly _lock As New Object
        Private _formThread As Thread
        Private _formShown As Boolean
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("StatusForm")

        ''' <summary>The message on top of the stack, or "" when none is shown.</summary>
        Public ReadOnly Property StatusFormMessage As String
            Get
                SyncLock _lock
                    Return If(_messages.Count = 0, String.Empty, _messages(_messages.Count - 1))
                End SyncLock
            End Get
        End Property

        ''' <summary>Replaces every message with this one and shows the window.</summary>
        Public Sub StatusFormShow(ByVal sMessage As String)
            SyncLock _lock
                _messages.Clear()
                _messages.Add(sMessage)
            End SyncLock
            ShowOrUpdate()
        End Sub

        Public Sub StatusFormAddMessage(ByVal sMessage As String)
            SyncLock _lock
                _messages.Add(sMessage)
            End SyncLock
            ShowOrUpdate()
        End Sub

        Public Sub StatusFormRemoveLastMessage()
            Dim bEmpty As Boolean
            SyncLock _lock
                If _messages.Count > 0 Then _messages.RemoveAt(_messages.Count - 1)
                bEmpty = _messages.Count = 0
            End SyncLock
            If bEmpty Then StatusFormHide() Else ShowOrUpdate()
        End Sub

        Public Sub StatusFormHide()
            Dim bShown As Boolean
            SyncLock _lock
                _messages.Clear()
                bShown = _formShown
                _formShown = False
            End SyncLock
            ' A window not yet up closes itself once it is (FormShown).
            If bShown Then RaiseEvent StatusFormClose()
            ' The window's thread ends before the next message, which so starts a new window.
            Dim oThread As Thread = _formThread
            If oThread IsNot Nothing AndAlso oThread IsNot Thread.CurrentThread Then oThread.Join()
        End Sub

        Private Sub ShowOrUpdate()
            SyncLock _lock
                If _formThread Is Nothing OrElse Not _formThread.IsAlive Then
                    _formThread = New Thread(AddressOf RunForm) With {.IsBackground = True, .Name = "StatusForm"}
                    _formThread.SetApartmentState(ApartmentState.STA)
                    _formThread.Start()
                    Return
                End If
                ' Until the window is up it takes no message from another thread (under Mono its Invoke then runs on the
                ' caller's thread, over and over); once up it shows the newest one (FormShown).
                If Not _formShown Then Return
            End SyncLock
            ' Raised outside the lock: the window reads StatusFormMessage on its own thread.
            RaiseEvent StatusFormMessageUpdated()
        End Sub

        Private Sub RunForm()
            Try
                Dim oForm As New fStatus With {.TopMost = True}
                AddHandler oForm.Shown, Sub() oForm.BeginInvoke(New Action(AddressOf FormShown))
                System.Windows.Forms.Application.Run(oForm)
            Catch ex As Exception
                ' No desktop to show the window on: the action goes on without it.
                _logger.Debug(ex, Nothing)
            End Try
            ' The closed window's handlers go with it (fStatus adds them in its Load and never removes them).
            SyncLock _lock
                _formShown = False
                StatusFormMessageUpdatedEvent = Nothing
                StatusFormCloseEvent = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' The window is up, on its own thread: it shows the newest message (again while another came meanwhile) and
        ''' only then takes them and the close from other threads (a close handled inside fStatus' DoEvents never ends
        ''' Application.Run under Mono); with none left it closes.
        ''' </summary>
        Private Sub FormShown()
            Dim sMessage As String
            Do
                sMessage = StatusFormMessage
                RaiseEvent StatusFormMessageUpdated()
                SyncLock _lock
                    _formShown = StatusFormMessage = sMessage
                End SyncLock
            Loop Until _formShown
            If sMessage = String.Empty Then StatusFormHide()
        End Sub

    End Module

End Namespace
