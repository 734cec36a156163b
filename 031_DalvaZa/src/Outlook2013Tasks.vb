' Forwards every change to an item in the shared Items collection to shared task handling as
' ItemChange, once Items has been assigned.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class Outlook2013Tasks

    Public Shared WithEvents Items As Outlook.Items

    'An item has changed
    Private Shared Sub Items_ItemChange(ByVal Item As Object) Handles Items.ItemChange
        BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.TaskItemsEvent(Item, BrilaTro.OfficeApplications.Outlook.Tasks.TaskItemsEvents.ItemChange)
    End Sub

End Class
