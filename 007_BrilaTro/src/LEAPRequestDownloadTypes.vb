''' <summary>
''' Two Friend enums of download request kinds, each with Unknown as 0.
''' </summary>
Friend Enum LEAPRequestDownloadFileEntityTypes
    Unknown = 0
    WordTemplate = 1
End Enum

Friend Enum LEAPRequestDownloadRecordTypes
    Unknown = 0
    Document = 1
    Search = 2
    Table = 3
    WordTemplate = 4
End Enum
