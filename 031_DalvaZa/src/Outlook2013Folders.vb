Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The LEAP sent items folder: each mail filed there goes to LEAPItemSent.
''' </summary>
Public Class LEAPSentItems

    Public Shared WithEvents Items As Outlook.Items

    Private Shared Sub Items_ItemAdd(ByVal Item As Object) Handles Items.ItemAdd
        BrilaTro.OfficeApplications.Outlook.Outlook.LEAPItemSent(Item)
    End Sub

End Class

''' <summary>
''' The LEAP task folder: added and changed tasks go to TaskItemsEvent.
''' </summary>
Public Class LEAPTaskItems

    Public Shared WithEvents Items As Outlook.Items

    Private Shared Sub Items_ItemAdd(ByVal Item As Object) Handles Items.ItemAdd
        BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.TaskItemsEvent(Item, BrilaTro.OfficeApplications.Outlook.Tasks.TaskItemsEvents.ItemAdd)
    End Sub

    Private Shared Sub Items_ItemChange(ByVal Item As Object) Handles Items.ItemChange
        BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.TaskItemsEvent(Item, BrilaTro.OfficeApplications.Outlook.Tasks.TaskItemsEvents.ItemChange)
    End Sub

End Class

''' <summary>
''' Outlook's Deleted Items folder: a deleted appointment or task leaves its matter.
''' </summary>
Public Class Outlook2013DeletedItems

    Public Shared WithEvents Items As Outlook.Items

    Private Shared Sub Items_ItemAdd(ByVal Item As Object) Handles Items.ItemAdd
        BrilaTro.OfficeApplications.Outlook.Outlook.OutlookDeletedItemsItemAdd(Item)
    End Sub

End Class

''' <summary>
''' Outlook's Sent Items folder: each sent mail goes to LEAPItemSent, which files a LEAP mail in the LEAP folder.
''' </summary>
Public Class Outlook2013SentItems

    Public Shared WithEvents Items As Outlook.Items

    Private Shared Sub Items_ItemAdd(ByVal Item As Object) Handles Items.ItemAdd
        BrilaTro.OfficeApplications.Outlook.Outlook.LEAPItemSent(Item)
    End Sub

End Class
