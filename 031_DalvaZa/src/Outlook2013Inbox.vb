' Forwards every item added to the shared Items collection to shared inbox handling, once Items
' has been assigned.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class Outlook2013Inbox

    Public Shared WithEvents Items As Outlook.Items

    Private Shared Sub m_oItems_ItemAdd(ByVal Item As Object) Handles Items.ItemAdd
        'Inbox item is being added
        BrilaTro.OfficeApplications.Outlook.Outlook.OutlookInboxItemAdd(Item)
    End Sub

End Class
