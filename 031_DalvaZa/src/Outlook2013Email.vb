Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Wraps one mail item and its inspector and hands their events to OutlookEmail.EmailEvent; held in
''' g_oEmailCollection until the inspector closes.
''' </summary>
Public Class Outlook2013Email
    Implements IDisposable

    Private m_oMailItem As Outlook.MailItem
    Private WithEvents m_oItemEvents As Outlook.ItemEvents_10_Event
    Private m_oInspector As Outlook.Inspector
    Private WithEvents m_oInspectorEvents As Outlook.InspectorEvents_10_Event

    Public Property MailItem() As Outlook.MailItem
        Get
            Return m_oMailItem
        End Get
        Set(value As Outlook.MailItem)
            m_oMailItem = value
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

    Private Sub m_oItemEvents_Open(ByRef Cancel As Boolean) Handles m_oItemEvents.Open
        OutlookEmail.EmailEvent(m_oMailItem, EmailEvents.Open, Cancel)
    End Sub

    Private Sub m_oItemEvents_Send(ByRef Cancel As Boolean) Handles m_oItemEvents.Send
        OutlookEmail.EmailEvent(m_oMailItem, EmailEvents.Send, Cancel)
    End Sub

    Private Sub m_oItemEvents_Close(ByRef Cancel As Boolean) Handles m_oItemEvents.Close
        OutlookEmail.EmailEvent(m_oMailItem, EmailEvents.Close, Cancel)
    End Sub

    Private Sub m_oInspectorEvents_Close() Handles m_oInspectorEvents.Close
        OutlookEmail.EmailEvent(m_oMailItem, EmailEvents.InspectorClose, False)
        g_oEmailCollection?.Remove(Me)
        Me.Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the references are dropped, which also unhooks the events.
        m_oItemEvents = Nothing
        m_oInspectorEvents = Nothing
        m_oMailItem = Nothing
        m_oInspector = Nothing
    End Sub

End Class
