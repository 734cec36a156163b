Namespace OfficeApplications.Outlook.Emails
''' <summary>
''' Specifies possible outlook attachment types.
''' </summary>
Public Enum OutlookAttachmentType
    ''' <summary>
    ''' These values match Outlook's OlAttachmentType for these kinds, and 0 matches none.
    ''' </summary>
    olByValue = 1
    olEmbeddeditem = 5
    olOLE = 6
End Enum
End Namespace
