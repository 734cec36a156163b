' Keeps a shared list of attachments to be timed. CheckIfBillableAttachment and
' GetBillableAttachmentDataFromXML add records to the Outlook BillableAttachments list.
' CheckIfBillableAttachment reads its record from a file for the path and then deletes that file.
' GetBillableAttachmentDataFromXML builds its record from XML nodes. SendXMLIfBillableAttachment
' later matches a path against the list, writes a RecordAttachmentTime XML with the View action,
' and drops the record.
Imports ElriZa.Services
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Logging

Public Module AutotimeAttachment

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("AutotimeAttachment")

    Public Sub SendXMLIfBillableAttachment(fullPath As String)
        _logger.Info($"SendXMLIfBillableAttachment: checking if {fullPath} is a billable attachment")

        Try
            ' Paths must match exactly, and only the first of any duplicate entries is sent per
            ' call.
            Dim billableAttachment = OfficeApplications.Outlook.Outlook.BillableAttachments.Where(Function(attachment) attachment.FilePath = fullPath).FirstOrDefault()
            If billableAttachment IsNot Nothing Then
                _logger.Info($"SendXMLIfBillableAttachment: {fullPath} found on the list of billable attachments")
                Dim billableAttachmentsService As New BillableAttachmentsService()
                CommonXML.SendRecordAttachmentTimeXML(billableAttachment, AutoTimeActionType.View)
                ' Removal comes after the send, so if writing the XML throws, the record stays
                ' listed.
                OfficeApplications.Outlook.Outlook.BillableAttachments.Remove(billableAttachment)
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    Public Sub CheckIfBillableAttachment(fullPath As String)
        Try
            Dim billableAttachmentsService As New BillableAttachmentsService()
            Dim billableAttachment As BillableAttachment = billableAttachmentsService.ReadBillableAttachmentFile(fullPath)
            If billableAttachment IsNot Nothing Then
                _logger.Info($"CheckIfBillableAttachment: {fullPath} is a billable attachment")
                OfficeApplications.Outlook.Outlook.BillableAttachments.Add(billableAttachment)
                Call billableAttachmentsService.DeleteBillableAttachmentFile(fullPath)
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    Public Sub GetBillableAttachmentDataFromXML(xml As XElement)
        Dim billableAttachment As New BillableAttachment With {
            .EmailDocumentId = xml.<EmailDocumentId>.Value,
            .AttachmentDocumentId = xml.<AttachmentDocumentId>.Value,
            .MatterId = xml.<MatterId>.Value,
            .DateTimeOpen = DateTimeOffset.Now,
            .FilePath = xml.<Current_Path>.Value,
            .FileName = xml.<Name>.Value
        }
        OfficeApplications.Outlook.Outlook.BillableAttachments.Add(billableAttachment)
    End Sub

End Module
