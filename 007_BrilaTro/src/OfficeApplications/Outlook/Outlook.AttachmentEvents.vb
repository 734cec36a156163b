Namespace OfficeApplications.Outlook

    Partial Public Module Outlook

        Private m_oAttachmentEventsMailItem As Microsoft.Office.Interop.Outlook.MailItem

        ''' <summary>Opening an attachment of this mail item goes through m_oMailItem_Before_Attachment_Read.</summary>
        Private Sub AddAttachmentEvents(ByVal oMailItem As Microsoft.Office.Interop.Outlook.MailItem)
            RemoveAttachmentEvents()
            m_oAttachmentEventsMailItem = oMailItem
            AddHandler oMailItem.BeforeAttachmentRead, AddressOf m_oMailItem_Before_Attachment_Read
        End Sub

        Private Sub RemoveAttachmentEvents()
            If m_oAttachmentEventsMailItem Is Nothing Then Return
            RemoveHandler m_oAttachmentEventsMailItem.BeforeAttachmentRead, AddressOf m_oMailItem_Before_Attachment_Read
            m_oAttachmentEventsMailItem = Nothing
        End Sub

    End Module

End Namespace
