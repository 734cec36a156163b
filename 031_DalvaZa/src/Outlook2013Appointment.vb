Imports BrilaTro.OfficeApplications.Outlook.Appointments
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Wraps one appointment and its inspector (Nothing for a pasted appointment) and hands their events to
''' OutlookAppointment; held in g_oAppointmentCollection until the inspector closes.
''' </summary>
Public Class Outlook2013Appointment
    Implements IDisposable

    Private m_oAppointment As Outlook.AppointmentItem
    Private WithEvents m_oItemEvents As Outlook.ItemEvents_10_Event
    Private m_oInspector As Outlook.Inspector
    Private WithEvents m_oInspectorEvents As Outlook.InspectorEvents_10_Event

    Public Property Appointment() As Outlook.AppointmentItem
        Get
            Return m_oAppointment
        End Get
        Set(value As Outlook.AppointmentItem)
            m_oAppointment = value
            m_oItemEvents = value
        End Set
    End Property

    Public Property Inspector() As Outlook.Inspector
        Get
            Return m_oInspector
        End Get
        Set(value As Outlook.Inspector)
            m_oInspector = value
            m_oInspectorEvents = value
        End Set
    End Property

    Private Sub m_oItemEvents_Write(ByRef Cancel As Boolean) Handles m_oItemEvents.Write
        OutlookAppointment.AppointmentEvent(m_oAppointment, OutlookAppointment.AppointmentEvents.Write, Cancel)
    End Sub

    Private Sub m_oItemEvents_Send(ByRef Cancel As Boolean) Handles m_oItemEvents.Send
        OutlookAppointment.AppointmentEvent(m_oAppointment, OutlookAppointment.AppointmentEvents.Send, Cancel)
    End Sub

    Private Sub m_oInspectorEvents_Close() Handles m_oInspectorEvents.Close
        ' An unsaved matter-based appointment stays tracked by BrilaTro; the wrapper goes with its window.
        BrilaTro.OfficeApplications.Outlook.Outlook.InspectorCloseAppointment(m_oAppointment, True)
        g_oAppointmentCollection?.Remove(Me)
        Me.Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oItemEvents = Nothing
        m_oInspectorEvents = Nothing
        m_oAppointment = Nothing
        m_oInspector = Nothing
    End Sub

End Class
