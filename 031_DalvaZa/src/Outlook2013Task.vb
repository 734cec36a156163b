' Wraps one Outlook task item and, optionally, its inspector, hooking both through WithEvents
' fields and forwarding task events with their event kind to shared task handling. Open is
' forwarded only the first time, and Write is forwarded only until the task has been sent or
' written once. When Close is not cancelled, the wrapper removes itself from the global task
' collection and disposes, which fully releases the task and inspector COM objects.
' ProcessTaskRequest creates instances this way and passes Nothing for the inspector.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class Outlook2013Task
    Implements IDisposable

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="oInspector"></param>
    ''' <param name="oTaskItem"></param>
    Public Sub New(ByVal oInspector As Outlook.Inspector, ByVal oTaskItem As Outlook.TaskItem)

        Me.m_oInspector = oInspector
        Me.m_oTaskItem = oTaskItem

    End Sub

    ''' <summary>
    ''' Once set, this guard is never reset, so every later Open event on this wrapper is ignored.
    ''' </summary>
    Private m_hasTaskOpenbeenCalled As Boolean = False

    Private WithEvents m_oInspector As Outlook.Inspector

    ''' <summary>
    ''' Setting Inspector or Task rebinds the handlers to the new object. The previous object is not
    ''' released.
    ''' </summary>
    Public Property Inspector() As Outlook.Inspector
        Get
            Return Me.m_oInspector
        End Get
        Set(value As Outlook.Inspector)
            Me.m_oInspector = value
        End Set
    End Property

    Private WithEvents m_oTaskItem As Outlook.TaskItem

    Public Property Task() As Outlook.TaskItem
        Get
            Return Me.m_oTaskItem
        End Get
        Set(value As Outlook.TaskItem)
            Me.m_oTaskItem = value
        End Set
    End Property


    Private Sub m_oTaskItem_BeforeDelete(ByVal Item As Object, ByRef Cancel As Boolean) Handles m_oTaskItem.BeforeDelete
        BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.OutlookTaskEvent(Me.m_oTaskItem, BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTaskEvents.TaskBeforeDelete, Cancel, "")
    End Sub

    Private Sub m_oTaskItem_Close(ByRef Cancel As Boolean) Handles m_oTaskItem.Close
        If Me.m_oTaskItem IsNot Nothing Then
            'Check to see if it is an unsaved new item out of Super Diary and delete it.
            BrilaTro.SuperDiary.SuperDiary.RemoveItemFromList(Me.m_oTaskItem)
            BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.TaskEvent(Me.m_oTaskItem, BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTaskEvents.TaskClose, Cancel)
            ' Cancel is read after TaskEvent returns, so the wrapper is removed and disposed only
            ' when nothing cancelled the close. A cancelled close leaves it tracked and alive.
            If Cancel = False Then
                g_oTaskCollection.Remove(Me)
                Me.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Custom and built-in property changes are both reported with the PropertyChange kind. The
    ''' property name goes in the last argument and Nothing is passed for Cancel.
    ''' </summary>
    Private Sub m_oTaskItem_CustomPropertyChange(ByVal Name As String) Handles m_oTaskItem.CustomPropertyChange
        BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.OutlookTaskEvent(Me.m_oTaskItem, BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTaskEvents.PropertyChange, Nothing, Name)
    End Sub

    Private Sub m_oTaskItem_Open(ByRef Cancel As Boolean) Handles m_oTaskItem.Open

        ' If a due-date change raises Open twice, the first call sets the flag and forwards
        ' TaskOpen, and the second finds the flag True and does nothing.
        If Me.m_oTaskItem IsNot Nothing AndAlso Not m_hasTaskOpenbeenCalled Then
            m_hasTaskOpenbeenCalled = True
            'Only allow open to be run once.  changing the task due date can cause it to open twice.
            BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.TaskEvent(Me.m_oTaskItem, BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTaskEvents.TaskOpen, Cancel)
        End If
    End Sub

    Private Sub m_oTaskItem_PropertyChange(ByVal Name As String) Handles m_oTaskItem.PropertyChange
        BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.OutlookTaskEvent(Me.m_oTaskItem, BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTaskEvents.PropertyChange, Nothing, Name)
    End Sub

    ''' <summary>
    ''' Send and Write share this flag, and it is never reset. After a Send or the first Write,
    ''' later Write events are not forwarded.
    ''' </summary>
    Private taskSaved As Boolean = False

    Private Sub m_oTaskItem_Send(ByRef Cancel As Boolean) Handles m_oTaskItem.Send
        BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.TaskEvent(Me.m_oTaskItem, BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTaskEvents.TaskSend, Cancel)
        ' The flag is set after forwarding. For example, with Send followed by Write, only
        ' TaskSend is reported.
        taskSaved = True
    End Sub

    Private Sub m_oTaskItem_Write(ByRef Cancel As Boolean) Handles m_oTaskItem.Write
        If Not taskSaved Then
            BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.TaskEvent(Me.m_oTaskItem, BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTaskEvents.TaskWrite, Cancel)
            taskSaved = True
        End If
    End Sub
#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If m_oInspector IsNot Nothing Then
                    ' The field is cleared before the release, so the WithEvents unhook runs while
                    ' the COM object is still usable and no handler fires on a released object.
                    Dim oInspector As Outlook.Inspector = m_oInspector
                    m_oInspector = Nothing
                    ' FinalReleaseComObject drops every reference count on the runtime wrapper.
                    ' Any other code holding the same item through it can no longer use it.
                    Runtime.InteropServices.Marshal.FinalReleaseComObject(oInspector)
                End If
                If m_oTaskItem IsNot Nothing Then
                    Dim oTaskItem As Outlook.TaskItem = m_oTaskItem
                    m_oTaskItem = Nothing
                    Runtime.InteropServices.Marshal.FinalReleaseComObject(oTaskItem)
                End If
                m_oInspector = Nothing
                m_oTaskItem = Nothing
            End If
        End If
        ' This is set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
