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
            If bEmpty Then StatusFormHide() Else RaiseEvent StatusFormMessageUpdated()
        End Sub

        Public Sub StatusFormHide()
            SyncLock _lock
                _messages.Clear()
            End SyncLock
            RaiseEvent StatusFormClose()
        End Sub

        Private Sub ShowOrUpdate()
            SyncLock _lock
                If _formThread Is Nothing OrElse Not _formThread.IsAlive Then
                    _formThread = New Thread(AddressOf RunForm) With {.IsBackground = True, .Name = "StatusForm"}
                    _formThread.SetApartmentState(ApartmentState.STA)
                    _formThread.Start()
                    Return
                End If
            End SyncLock
            ' Raised outside the lock: the window reads StatusFormMessage on its own thread.
            RaiseEvent StatusFormMessageUpdated()
        End Sub

        Private Sub RunForm()
            Try
                Dim oForm As New fStatus With {.TopMost = True}
                System.Windows.Forms.Application.Run(oForm)
            Catch ex As Exception
                ' No desktop to show the window on: the action goes on without it.
                _logger.Debug(ex, Nothing)
            End Try
        End Sub

    End Module

End Namespace
