''' <summary>
''' Log entry severities; Unknown, listed first, is 0 and the default.
''' </summary>
Public Enum ElriZaLogType
    Unknown
    [Error]
    Information
    Warning
    SuccessAudit
End Enum
