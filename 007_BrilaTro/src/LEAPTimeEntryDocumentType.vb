''' <summary>
''' Time entry document kinds numbered 0 to 3, with Unknown as 0.
''' </summary>
Friend Enum LEAPTimeEntryDocumentType
    Unknown = 0
    Document = 1
    EmailReceived = 2
    EmailSent = 3
End Enum
