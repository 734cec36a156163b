' Record navigation kinds 0 to 4; Next is bracketed because it is a keyword.
Namespace OfficeApplications.Word
Public Enum UpdateRecordType
    Standard = 0
    First = 1
    [Next] = 2
    Previous = 3
    Last = 4
End Enum
End Namespace
